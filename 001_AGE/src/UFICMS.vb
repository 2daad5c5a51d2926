' Edits the ICMSUF table for one sender value typed into UFR: the grid FGrade lists every UFA code
' from table UFS, and for each UFA holds AICMSC and AICMSN cells, with one AICMSIP value taken
' from a text box. On load the form checks access, reads XML definitions for its controls
' (xmlForm) and grid columns (xmlGrade), fills the grid, and wires focus and validation handlers.
' ProcessCmdKey routes keys: function keys go to TeclasAcao (F3 clears, F5 saves), and Enter or
' Tab inside a grid cell goes to FGrade_KeyDown, which validates through DGVCellValidating and
' moves on through DGVExitCell. Those steps pass results through the shared mula.key and
' mula.Sucesso values. A text box's TabIndex minus one, and a grid column's header-cell Tag, are
' used as indexes into the XML node lists.
Imports System.ComponentModel,System.Data.SqlClient,System.Drawing,System.Reflection,System.Windows.Forms
Imports System.Xml.Linq
Imports System.Xml

Public Class UFICMS

    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    ''' <summary>
    ''' Three-slot string array, initialised to empty strings.
    ''' </summary>
    Private vtControlCall As String() = {"", "", ""}
    ''' <summary>
    ''' Grid row that DGVExitCell and ActiveCell move to; FGrade_CellEnter sets it to the entered
    ''' row, and DGVExitCell advances it by one when focus stays in the same column.
    ''' </summary>
    Private nRowChange As Int32 = 0
    ' Set while DGVCellValidating ends the edit: Mono's EndEdit raises CellValidating again.
    Private EndEditing As Boolean = False

    ''' <summary>
    ''' Node lists from the XML dictionary: xmlForm has one child per form control, in TabIndex
    ''' order; xmlGrade has one child per grid column, indexed by the header-cell Tag.
    ''' </summary>
    Private xmlForm As XmlElement
    Private xmlGrade As XmlElement

    Private drAcesso As DataRow
    ''' <summary>
    ''' Permission object filled by GetAcesso: Ler gates opening the form, Gravar gates F5 saving,
    ''' and Excluir feeds the Delete case in FGrade_KeyDown.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls
    Private clsForm As New AGEForms.AGEForm
    Private clsCtrls As New AGEForms.FormControls
    Private clsKeyb As New AGEForms.KeyBoard
    Private clsCellType As New Keyb.DGCellType

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or 33554432
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean

        ' mula.key starts at 0 for each key; the cases below set it to 9 or 13, and DGVExitCell
        ' moves focus only when it is greater than 0.
        mula.key = 0
        Dim senController As Control
        Select Case True

            ' Key data includes modifier bits, so only unmodified F1 to F9 fall in this range. All
            ' of them are consumed, even those TeclasAcao ignores.
            Case keyData >= Keys.F1 And keyData < Keys.F10

                TeclasAcao(keyData)
                Return True

            Case keyData = Keys.Delete Or keyData = Keys.Back

                Return MyBase.ProcessCmdKey(msg, keyData)

            Case keyData = (Keys.Shift Or Keys.Tab) 'Reserved Shift+tab

                ' Shift+Tab keeps its normal backward navigation but records a nonzero key so grid
                ' logic treats it as a move.
                mula.key = 9
                Return MyBase.ProcessCmdKey(msg, keyData)

            Case Else

                senController = Control.FromHandle(msg.HWnd)
                Select Case senController.GetType

                    Case GetType(TextBox)

                        Dim txtBox As TextBox = DirectCast(senController, TextBox)

                        Select Case keyData

                            Case Keys.Tab, Keys.Enter

                                ' A multiline box keeps Enter and Tab: the key falls through to
                                ' the base call at the end, so it is inserted as text.
                                If Not txtBox.Multiline Then

                                    mula.key = 13
                                    senController.Parent.SelectNextControl(txtBox, True, True, False, True)

                                    Return True


                                End If


                            Case Else

                                ' KeybTxtBox returning True lets the key through to normal
                                ' processing; False swallows it.
                                Return If(clsKeyb.KeybTxtBox(txtBox, New KeyEventArgs(keyData)), MyBase.ProcessCmdKey(msg, keyData), True)

                        End Select

                    Case GetType(DataGridViewTextBoxEditingControl) ' Acesso ao Datagridview quando em Textbox Controls

                        ' Preset to True so the key is consumed unless the grid handler clears it.
                        ' FGrade_KeyDown resets it to False and only DGVExitCell sets it back.
                        mula.Sucesso = True

                        ' The editing control's own grid: it sits in a panel of the grid on .NET and
                        ' directly in the grid on Mono.
                        Select Case DirectCast(senController, DataGridViewTextBoxEditingControl).EditingControlDataGridView.Name.ToLower

                            Case "fgrade"

                                FGrade_KeyDown(FGrade, New KeyEventArgs(keyData))

                            Case Else

                                Return MyBase.ProcessCmdKey(msg, keyData)

                        End Select

                        ' The grid handler's outcome decides: consumed when mula.Sucesso is True,
                        ' otherwise the grid gets its default Enter or Tab behaviour.
                        Return If(mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))

                    Case GetType(CheckBox)

                        ' Enter on a check box moves to the next control instead of toggling it.
                        If keyData = Keys.Enter Then

                            senController.Parent.SelectNextControl(senController, True, True, False, True)

                            Return True
                        End If

                End Select

        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function


    Private Sub TeclasAcao(ByVal Tecla As Keys)


        Select Case Tecla

            Case Keys.F1

                ' F1 opens a help search page with the form caption as the search term, spaces
                ' replaced by plus signs.
                Diagnostics.Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))

            Case Keys.F3

                Call CancelInput()

            Case Keys.F5

                ' Saving runs only when the user's Gravar permission is exactly 1.
                If clsAcesso.Gravar = 1 Then

                    Call UPDateForm()

                End If

        End Select

    End Sub

    ''' <summary>
    ''' Draws the one-pixel LineFocus strip just under the focused control, as wide as that control.
    ''' The strip is hidden for grids, which are styled by their own cell handlers. sender is used
    ''' late-bound.
    ''' </summary>
    Private Sub FocusGot(ByVal sender As System.Object, ByVal e As System.EventArgs)

        LineFocus.Location = New System.Drawing.Point(sender.Location.X + 0, sender.Location.Y + sender.Size.Height + 1)
        LineFocus.Size = New Point(sender.Size.Width - 0, 1)
        LineFocus.Visible = If(TypeOf sender Is DataGridView, False, True)

    End Sub

    Private Sub TextFocusGot(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim txtBox As TextBox = CType(sender, TextBox)
        ' The control's TabIndex must match its 1-based position in xmlForm, since TabIndex - 1
        ' selects its definition node.
        Call Aplicacao.CtrlFocusGot(txtBox, e, LineFocus, Me.xmlForm.ChildNodes(txtBox.TabIndex - 1))

    End Sub

    Private Sub TextFocusLost(ByVal Sender As Object, ByVal e As System.EventArgs)

        LineFocus.Visible = False
        Dim txtBox As TextBox = CType(Sender, TextBox)
        Call Aplicacao.CtrlFocusLost(txtBox, Me.xmlForm.ChildNodes(txtBox.TabIndex - 1))

    End Sub

    ''' <summary>
    ''' Focuses the named control and, for a text box, puts the caret at the end of its text. Any
    ''' exception, such as a name that matches no control, is swallowed so focus just stays where it
    ''' was.
    ''' </summary>
    Private Sub FocoControls(ByVal sFoco As String)

        Try
            Dim Ctr As Control = Me.Controls(sFoco)

            Ctr.Focus()
            If TypeOf Ctr Is System.Windows.Forms.TextBox Then

                Dim Ed As System.Windows.Forms.TextBox = CType(Ctr, System.Windows.Forms.TextBox)
                Ed.SelectionStart = Ed.TextLength
                Ed.SelectionLength = Ed.TextLength

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub ValidControl(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)

        ' Cancelling Validating keeps focus in the text box until its value passes the XML-driven
        ' check.
        e.Cancel = Not Aplicacao.TextBoxValidating(CType(sender, TextBox), Me.xmlForm.ChildNodes(CType(sender, TextBox).TabIndex - 1), "get", "getcodigo")

    End Sub


    Private Sub UFICMS_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        ' The first row of tbForms holds a window handle. This form's own handle, as decimal text,
        ' is written as that window's title each time the form activates.
        Dim handle As IntPtr = tbForms.Rows.Item(0).Item(0)
        Call AGEDeclares.SetWindowText(handle, CStr(CInt(Me.Handle)))
        ' The first button-state argument is the absolute value of Gravar, so a negative
        ' permission value still counts as 1.
        Call Aplicacao.MenuBotoes(Math.Abs(clsAcesso.Gravar), 0, 1, 0, 0, 0)

    End Sub

    Private Sub UFICMS_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        Me.BackgroundImage = Nothing
        ' ExitForm receives the handle that Load registered in tbForms.
        Call Aplicacao.ExitForm(Me.Handle.ToInt32)
        clsAcesso = Nothing
        clsForm = Nothing
        clsCtrls = Nothing
        clsKeyb = Nothing
        clsCellType = Nothing
        xmlForm = Nothing
        xmlGrade = Nothing
    End Sub

    Private Sub UFICMS_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyClass.KeyDown

    End Sub

    Private Sub UFICMS_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The handle is registered before the access check, so ExitForm also runs when the form
        ' closes straight away.
        tbForms.Rows.Add(Me.Handle)

        If Not FormAcessos() Then

            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub

        ElseIf Not SetComps() Then

            Me.Close()
            Exit Sub

        End If

        ' Centres the form inside mdiRect; integer division of odd differences rounds per VB's
        ' conversion.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
        Me.lbClose.Location = New System.Drawing.Point(Me.Width - lbClose.Width - 1, 3)
        Me.lbCaption.Location = New System.Drawing.Point(2, 3)
        Me.lbCaption.Size = New Point(Me.lbClose.Left - 2, lbClose.Height - 1)

        ' Each xmlForm node's datafield must name a control on the form; the control's type
        ' decides which handlers it gets.
        For Each oRow As XmlNode In Me.xmlForm.ChildNodes

            Dim Ctrl As Control = Me.Controls(oRow.Attributes("datafield").Value)

            Select Case Ctrl.GetType

                Case GetType(TextBox)

                    AddHandler Ctrl.Enter, AddressOf TextFocusGot
                    AddHandler Ctrl.Leave, AddressOf TextFocusLost
                    AddHandler Ctrl.Validating, AddressOf ValidControl

                Case GetType(DataGridView)

                    ' Grid cells get DGVCellValidating, which runs the XML-driven cell rules
                    ' before an edit is committed.
                    AddHandler CType(Ctrl, DataGridView).CellValidating, AddressOf DGVCellValidating
                    AddHandler Ctrl.Enter, AddressOf FocusGot

                Case Else

                    AddHandler Ctrl.Enter, AddressOf FocusGot

            End Select

        Next

        ' Builds one label per element of the BorderBlue XML definition, with a fixed tag, and
        ' applies the element's properties to it. The caption is then sent behind them.
        Dim ElementoX As XElement = OForm.Controls.OpenXElement("BorderBlue", ETL.Global.PathXML)
        For Each elem As XElement In ElementoX.Elements

            Dim objLabel = New Label With {.Name = elem.@Name,
                                           .Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"}
            With objLabel
                .Parent = Me
                .BringToFront()

            End With
            Call OForm.Funcs.XEControlsProp(objLabel, elem, True)

        Next
        Me.lbCaption.SendToBack()

    End Sub

    Private Function FormAcessos() As Boolean

        Dim clsApl As AGE.QSQL.UserApl = New AGE.QSQL.UserApl
        drAcesso = clsApl.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)

        ' Access needs both a returned row and a Ler permission above zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0

    End Function

    ''' <summary>
    ''' F3 resets the screen: UFR takes focus and the controls from UFR to AICMSIP in tab order are
    ''' cleared. The grid is cleared and AICMSC and AICMSN are locked again until Tributacao unlocks
    ''' them. Finally the view scrolls to the top and the first row is selected.
    ''' </summary>
    Private Sub CancelInput()

        Me.Controls("UFR").Focus()
        Call ClearForm(Me.Controls("UFR"), Me.Controls("AICMSIP"))
        Call DGCodes.ClearDGV(FGrade, 0, 2, 0, -1, -1)

        With Me.FGrade
            .Columns("AICMSC").ReadOnly = True
            .Columns("AICMSN").ReadOnly = True
            .FirstDisplayedScrollingRowIndex = 0
            FGrade.CurrentCell = FGrade(1, 0)
            Call Aplicacao.GradeCellLeave(FGrade, New DataGridViewCellEventArgs(1, 0))
        End With

    End Sub

    ''' <summary>
    ''' Clears every non-grid control whose TabIndex lies between the two controls' TabIndex values,
    ''' inclusive, in tab order. For example, if UFR is 1 and AICMSIP is 3, controls with TabIndex
    ''' 1, 2 and 3 are cleared.
    ''' </summary>
    Private Sub ClearForm(sender As Control, senderx As Control)

        ' Limpar controles
        Dim nIniTab As Integer = sender.TabIndex
        Dim nEndTab As Integer = senderx.TabIndex
        Dim cControls = (From Ctr As Control In Controls.OfType(Of Control)().ToList _
                   Where Ctr.TabIndex >= nIniTab And Ctr.TabIndex <= nEndTab And Not TypeOf (Ctr) Is DataGridView) _
                   .OrderBy(Function(Ctr) Ctr.TabIndex)

        Call clsCtrls.ClearControls(cControls)

    End Sub

    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter

        With FGrade

            Call Aplicacao.GradeCellEnter(sender, e)

            Dim inTabIndex As Integer
            ' The column's header-cell Tag is its index into xmlGrade. The node's vbtype, tamanho
            ' and decimal values set the numeric keyboard rules used while editing that column.
            inTabIndex = .Columns(e.ColumnIndex).HeaderCell.Tag
            With Me.xmlGrade.ChildNodes(inTabIndex)

                Keyb.Num.Tipo = .Attributes("vbtype").InnerText.ToLower
                Keyb.Num.Tam = .Attributes("tamanho").Value
                Keyb.Num.Dec = .Attributes("decimal").Value

            End With
            nRowChange = e.RowIndex

        End With

    End Sub

    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave

        Call Aplicacao.GradeCellLeave(sender, e)

    End Sub

    Private Sub FGrade_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles FGrade.CellPainting

        Call Aplicacao.GradeCellPainting(sender, e)

    End Sub

    Private Sub FGrade_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles FGrade.DataError

        ' Handling DataError keeps the grid from showing its default error dialog for a bad cell
        ' value.
        e.Cancel = False

    End Sub

    Private Sub FGrade_EditingControlShowing(sender As Object, e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles FGrade.EditingControlShowing

        With FGrade

            ' Configures the editing control with the current column's XML node, which has to
            ' happen each time an editor is shown.
            Dim inTabIndex As Integer = .Columns(.CurrentCell.ColumnIndex).HeaderCell.Tag
            Call DGCodes.DGEditControlShow(e.Control, Me.xmlGrade.ChildNodes(inTabIndex))

        End With

    End Sub

    Private Sub FGrade_KeyDown(sender As Object, e As KeyEventArgs) Handles FGrade.KeyDown

        With FGrade

            Dim inCol As Integer = .CurrentCell.ColumnIndex
            Dim inTabIndex As Integer = .Columns(inCol).HeaderCell.Tag
            Dim Node As XmlNode = Me.xmlGrade.ChildNodes(inTabIndex)
            mula.Sucesso = False
            Select Case e.KeyData

                Case Keys.Enter, Keys.Tab

                    ' Enter or Tab on a read-only cell leaves mula.Sucesso False, so ProcessCmdKey
                    ' lets the grid apply its own navigation.
                    If .CurrentCell.ReadOnly = True Then Exit Sub

                    ' Custom validation and movement run only when the column defines focusfound;
                    ' otherwise the key also falls back to the grid's default handling.
                    If Not Node.Attributes("focusfound").InnerText = "" Then
                        mula.key = e.KeyCode
                        ' DataGridViewCellValidatingEventArgs has no public constructor, so the
                        ' non-public one is invoked with column, row and current value to run the
                        ' same validation as the CellValidating event.
                        Dim ctor = GetType(DataGridViewCellValidatingEventArgs).GetConstructors(BindingFlags.Instance Or BindingFlags.NonPublic)(0)
                        Dim ee As DataGridViewCellValidatingEventArgs = ctor.Invoke(New Object() {inCol, .CurrentRow.Index, .CurrentCell.Value})
                        Call DGVCellValidating(.CurrentCell, ee)
                        ' The cancel flag from validation decides whether DGVExitCell moves focus
                        ' or keeps it in the cell.
                        Call DGVExitCell(Node, .CurrentCell, ee.Cancel)
                    End If

                ' VB's True is -1, so this case value is 46 And -1 = 46 (Delete) when Excluir is 1
                ' or -1, and 0 otherwise. A matching Delete therefore does nothing here.
                Case 46 And (Math.Abs(clsAcesso.Excluir) = 1)


                Case Else

                    If FGrade.IsCurrentCellInEditMode Then
                        ' In edit mode KeybTextBox filters the key using the column's node; a
                        ' False result sets mula.Sucesso so ProcessCmdKey consumes the key.
                        mula.Sucesso = Not Aplicacao.KeybTextBox(.EditingControl, New KeyEventArgs(e.KeyCode), Me.xmlGrade.ChildNodes(inTabIndex))

                    End If

            End Select

        End With

    End Sub

    ''' <summary>
    ''' Called both by the grid's CellValidating event, with the grid as sender, and by
    ''' FGrade_KeyDown, with the current cell as sender. That is why both sender types are accepted.
    ''' </summary>
    Private Sub DGVCellValidating(sender As System.Object, e As DataGridViewCellValidatingEventArgs)

        If EndEditing Then Exit Sub
        Dim oDG As DataGridView = Nothing
        Select Case True

            Case TypeOf sender Is DataGridViewTextBoxCell

                oDG = CType(sender, DataGridViewTextBoxCell).DataGridView

            Case TypeOf sender Is DataGridView

                oDG = CType(sender, DataGridView)

            Case Else

                Exit Sub

        End Select

        With oDG

            ' Without an active editor nothing was typed, so there is nothing to validate.
            If IsNothing(.EditingControl) Then Exit Sub

            Dim iRow As Int32 = e.RowIndex
            Dim inTabIndex As Integer = .Columns(e.ColumnIndex).HeaderCell.Tag
            Dim Node As XmlNode = Me.xmlGrade.ChildNodes(inTabIndex)
            ' strOld is the cell's committed value with the column's format characters stripped.
            ' It is compared with the editor text and restored on rejection.
            Dim strOld As String = Aplicacao.ClearString(.CurrentCell.FormattedValue, Node.Attributes("unformat").InnerText)

            Select Case True

                Case .EditingControl.Text = "" 'Empty

                    If Not Node.Attributes("callfunctionx").InnerText.ToString = "" Then 'Se Existir CallFunction em Empty

                        Try

                            Dim pvKey As Integer = mula.key
                            ' The callfunctionx name is resolved on this form case-insensitively,
                            ' including private methods. It receives (text, row, column, node) and
                            ' must return a Boolean, where True accepts the empty value.
                            e.Cancel = Not Me.GetType().InvokeMember(Node.Attributes("callfunctionx").InnerText,
                                                                Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or
                                                                Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod,
                                                                Nothing, Me, New Object() {.EditingControl.Text, iRow, e.ColumnIndex, Node})
                            If e.Cancel = False Then

                                ' A callee that sets mula.key to -1 asks for the key in effect
                                ' before the call to be restored; otherwise the key is cleared.
                                ' The early return skips callfunction and EndEdit for an accepted
                                ' empty cell.
                                mula.key = IIf(mula.key = -1, pvKey, 0)
                                Return

                            End If

                        Catch ex As Exception

                            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                            e.Cancel = True

                        End Try

                    Else

                        ' Without a custom handler, CellNullEmpty decides from the node whether an
                        ' empty cell is allowed.
                        e.Cancel = Not clsCellType.CellNullEmpty(.EditingControl.Text, Node)

                    End If

                ' Unchanged text is accepted without running rules, so re-entering a formatted
                ' value does not trigger callfunction again.
                Case .EditingControl.Text = strOld  ' Acresentado por causa do Autoformat

                    mula.key = IIf(.EditingControl.Text = "", 0, mula.key)
                    Exit Sub

                Case Else

                    ' CellType returns 1 to accept, 0 to reject, or 2 to leave validation at once
                    ' without callfunction, commit or reset.
                    Select Case clsCellType.CellType(.EditingControl.Text, strOld, Node)

                        Case 1

                            e.Cancel = False

                        Case 0

                            e.Cancel = True

                        Case 2

                            Exit Sub

                    End Select

            End Select

            If Not e.Cancel Then 'Se Existir CallFunction

                If Not Node.Attributes("callfunction").InnerText.ToString = "" Then

                    Try

                        ' callfunction runs only after the value itself passed, using the same
                        ' lookup and arguments as callfunctionx. Its False result or an exception
                        ' rejects the edit.
                        e.Cancel = Not Me.GetType().InvokeMember(Node.Attributes("callfunction").InnerText,
                                                                Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or
                                                                Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod,
                                                                Nothing, Me, New Object() {.EditingControl.Text, iRow, e.ColumnIndex, Node})

                    Catch ex As Exception

                        MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                        e.Cancel = True

                    End Try

                End If

            End If

            If Not e.Cancel Then

                ' EndEditing is raised around EndEdit so the re-entrant CellValidating call
                ' returns at once instead of validating twice.
                EndEditing = True : .EndEdit() : EndEditing = False

            Else

                ' A rejected value is replaced in the editor by the previous unformatted value.
                Call clsCtrls.ResetTextValue(.EditingControl, strOld)

            End If

        End With

    End Sub

    ''' <summary>
    ''' Moves focus after a validated Enter or Tab. The column named in focusfound is the target, or
    ''' the next visible column when that is empty. It sets mula.Sucesso True when the key is
    ''' consumed.
    ''' </summary>
    Private Sub DGVExitCell(Node As XmlNode, curcell As DataGridViewCell, ecancel As Boolean)


        Dim ColFoco As String = Node.Attributes("focusfound").InnerText.ToLower
        Dim colCtrl As String = Node.Attributes("datafield").InnerText.ToLower

        Select Case True

            Case Not ecancel And mula.key > 0

                Dim ColNext As DataGridViewColumn = curcell.DataGridView.Columns.GetNextColumn(
                                                curcell.DataGridView.Columns(curcell.ColumnIndex),
                                                DataGridViewElementStates.Visible, DataGridViewElementStates.None)

                If ColFoco = "" Then

                    ColFoco = ColNext.Name.ToLower

                End If

                ' When the target is the current column, the cursor moves down a row. For example,
                ' focusfound "aicmsc" on column AICMSC at row 4 sets row 5 and keeps the column.
                If ColFoco = colCtrl Then

                    nRowChange = curcell.RowIndex + 1

                End If

                Call ActiveCell(ColFoco)


            ' A valid edit with no recorded key leaves mula.Sucesso False, so the grid handles the
            ' key itself.
            Case Not ecancel And mula.key = 0

                mula.Sucesso = False
                Exit Sub

        End Select

        ' Reached after a move or a cancelled edit: the key is consumed, and a rejected value
        ' keeps focus in the cell.
        mula.Sucesso = True
        mula.key = 0

    End Sub


    Private Sub ActiveCell(Optional ByVal ColFoco As String = "Codigo")

        Call clsCtrls.DGVActiveCell(FGrade, nRowChange, ColFoco)

    End Sub

    ''' <summary>
    ''' Returns the count from the last SQL call, or 0 when UFR is empty. A positive result means
    ''' the transaction was committed and the screen was reset.
    ''' </summary>
    Private Function UPDateForm() As Integer

        Dim iError As Integer = 0

        If String.IsNullOrEmpty(Me.Controls("UFR").Text) Then

            MessageBox.Show("Necessário informar UF remetente.", "Validação", MessageBoxButtons.OK)

            Me.Controls("UFR").Focus()
            Exit Function

        End If

        ' Variaveis para controle das linhas do Grid
        Dim nLinhas As XmlNodeList = Me.xmlGrade.SelectNodes("//row[@insert='icmsuf' or @insert='icmsuf.key']")
        Dim nUpLinhas As XmlNodeList = Me.xmlGrade.SelectNodes("//row[@insert='icmsuf']")
        Dim strNSQL As String = "UFR"
        Dim strVSQL As String = "'" & Replace(Me.Controls("UFR").Text, "'", "''") & "'"
        Dim strWSQL As String = "UFR='" & Replace(Me.Controls("UFR").Text, "'", "''") & "' And UFA='"

        Using Tran As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction

            With FGrade

                Dim nCol As Integer = .Columns.Count - 1
                Dim nFirstCol As Integer = 0

                For Each Row As DataGridViewRow In .Rows

                    ' Every row gets the form's AICMSIP text before the empty check, so that value
                    ' is saved with each row.
                    Row.Cells("AICMSIP").Value = Me.Controls("AICMSIP").Text

                    ' A row whose cells from column 2 onward all show empty text leaves nFirstCol
                    ' past the last column and is skipped.
                    For nFirstCol = 2 To nCol

                        If Not String.IsNullOrEmpty(Row.Cells(nFirstCol).FormattedValue) Then Exit For

                    Next

                    If nFirstCol > nCol Then Continue For

                    Dim strSQL As String = "UPDate ICMSUF Set " & clsForm.DGVSQLUpdate(Row, nUpLinhas, 1) & " Where " & strWSQL & Replace(CStr(Row.Cells("UFA").FormattedValue), "'", "''") & "'"
                    ' The update is tried first. A result of 0 leads to an insert when mula.var
                    ' holds no message.
                    iError = DGCodes.moInsertSql(strSQL, Tran, Nothing)

                    If iError = 0 Then

                        If mula.var = "" Then

                            strSQL = "Insert Into ICMSUF " & clsForm.DGVSQLInsert(Row, nLinhas, strNSQL, strVSQL, 1)
                            iError = DGCodes.moInsertSql(strSQL, Tran, Nothing)

                            If iError = 0 Then

                                ' A failed insert, or an error message in mula.var, stops the loop
                                ' with iError 0, so the whole batch is rolled back.
                                Exit For

                            End If

                        Else

                            iError = 0
                            Exit For

                        End If

                    End If

                Next

            End With

            ' The decision rests on the last result only. If every row was skipped, iError stays 0
            ' and the rollback path with its message runs.
            If iError > 0 Then

                Tran.Commit()
                Call CancelInput()

            Else

                Tran.Rollback()
                MessageBox.Show(IIf(Not mula.var = "", mula.var, "Não foi possível inserir ICMS."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Me.FGrade.Focus()

            End If

            Tran.Dispose()

        End Using

        Return iError

    End Function

    ''' <summary>
    ''' Loads the ICMSUF rows stored for the current UFR, matching each UFA to its grid row. Values
    ''' are converted to Decimal(5,2), so 12 shows as 12.00. AICMSIP is taken from the rows read, so
    ''' the last row read wins.
    ''' </summary>
    Private Sub Tributacao(sender As TextBox)

        Dim strSQL As String = ""
        Dim Row As Integer = 0

        strSQL = "SELECT UFA,Convert(Decimal(5,2),AICMSC) AICMSC,Convert(Decimal(5,2),AICMSN) AICMSN,Convert(Decimal(5,2),AICMSIP) AICMSIP" &
                 " FROM ICMSUF Where UFR='" & Replace(Me.Controls("UFR").Text, "'", "''") & "' Order By UFA"

        ' rsreader is the shared reader that GETSQLX opens; it has to be closed before the next
        ' query on the connection.
        If AUTIOSQL.GETSQLX(Me, strSQL, 1, 1, 2, Nothing) <> 0 Then

            While rsreader.Read()

                Row = DGGetUF(rsreader("UFA").ToString)
                If Row > -1 Then

                    Me.FGrade.Rows(Row).Cells("AICMSC").Value = rsreader("AICMSC").ToString
                    Me.FGrade.Rows(Row).Cells("AICMSN").Value = rsreader("AICMSN").ToString
                    Me.Controls("AICMSIP").Text = rsreader("AICMSIP").ToString

                End If

            End While
            rsreader.Close()

        Else

            ' With no stored rows, both value columns are blanked, so a new UFR starts empty.
            For Each dgRow As DataGridViewRow In Me.FGrade.Rows

                dgRow.Cells("AICMSC").Value = DBNull.Value
                dgRow.Cells("AICMSN").Value = DBNull.Value

            Next

        End If

        ' The value columns become editable only after a UFR has been loaded.
        FGrade.Columns("AICMSC").ReadOnly = False
        FGrade.Columns("AICMSN").ReadOnly = False
        strSQL = ""

    End Sub

    ''' <summary>
    ''' Same reset as CancelInput without moving focus or scrolling. It leaves mula.Sucesso False so
    ''' the triggering key is not consumed.
    ''' </summary>
    Private Sub XTributacao(sender As TextBox)

        Call ClearForm(Me.Controls("UFR"), Me.Controls("AICMSIP"))
        Call DGCodes.ClearDGV(FGrade, 0, 2, 0, -1, -1)

        With Me.FGrade
            .Columns("AICMSC").ReadOnly = True
            .Columns("AICMSN").ReadOnly = True
        End With

        FGrade.CurrentCell = FGrade(1, 0)
        Call Aplicacao.GradeCellLeave(FGrade, New DataGridViewCellEventArgs(1, 0))

        mula.Sucesso = False

    End Sub

    ''' <summary>
    ''' Finds the first grid row whose UFA text matches case-insensitively and returns its index, or
    ''' -1 when none matches.
    ''' </summary>
    Private Function DGGetUF(ByVal sValue As String) As Integer

        Dim Cell As DataGridViewCell
        Dim Row As Integer = -1

        Dim lscells = (From r As DataGridViewRow In Me.FGrade.Rows.Cast(Of Object) _
                      Where r.Cells("UFA").FormattedValue.ToString.ToLower = sValue.ToLower).ToList

        If lscells.Count > 0 Then

            Cell = lscells.First.Cells("UFA")
            Row = Cell.RowIndex

        End If

        lscells.Clear()
        lscells = Nothing

        Return Row

    End Function

    Private Sub InitUFS()

        Dim strSQL As String
        Dim nLinha As Integer = 0

        Dim incount As Integer = 0
        strSQL = "Select count(*) nRows From UFS where Pais = 'Brasil'"
        ' The count sizes the grid before the second query fills it.
        If AUTIOSQL.GETSQLX(Me, strSQL, 1, 0, 0, Nothing) <> 0 Then

            incount = rsreader(0).ToString

        End If

        ' With no UFS rows the grid stays empty. Leaving here also avoids selecting row 0, which
        ' would not exist.
        If incount = 0 Then

            Exit Sub

        End If

        strSQL = "Select UF UFA,Descricao,Isnull(AICMS,0) AICMS From UFS where Pais = 'Brasil' Order By UF"
        If AUTIOSQL.GETSQLX(Me, strSQL, 1, 1, 2, Nothing) <> 0 Then

            With Me.FGrade

                ' Rows are added in one call, then filled in reader order by a running index. UFA
                ' and Descricao are the only cells filled here.
                .Rows.Add(incount)

                While rsreader.Read()

                    .Rows(nLinha).Cells("UFA").Value = rsreader("UFA").ToString
                    .Rows(nLinha).Cells("Descricao").Value = rsreader("Descricao").ToString
                    nLinha += 1

                End While
                rsreader.Close()

            End With

        End If

        strSQL = ""
        FGrade.CurrentCell = FGrade(1, 0)
        Call Aplicacao.GradeCellLeave(FGrade, New DataGridViewCellEventArgs(1, 0))

    End Sub

    Private Function SetComps() As Boolean

        ' Setup fails without a database connection, and Load then closes the form.
        If AUTIOSQL.CheckBDConect() = False Then
            Return False
        End If

        Call AUTIOSQL.SetDecimais()

        ' The form's definition is found by the form's Name and the grid's by the fixed key
        ' GRUFICMS. Both are required.
        Me.xmlForm = DGCodes.OpenXMLElement(Me.Name)
        Me.xmlGrade = DGCodes.OpenXMLElement("GRUFICMS")

        If xmlForm Is Nothing Or xmlGrade Is Nothing Then

            MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False

        End If

        Call Aplicacao.XmlInitControls(Me, Me.xmlForm.ChildNodes, 1, 0, 0)
        Call Aplicacao.GradeStyle(FGrade, "Green")

        Call DGCodes.XDGChangeFormatSource(FGrade, Me.xmlGrade.ChildNodes, 0, 1, 0, 1, 0, 0, 0)

        With FGrade

            ' The first four columns start read-only; Tributacao later unlocks AICMSC and AICMSN
            ' once a UFR is loaded.
            .Columns(0).ReadOnly = True
            .Columns(1).ReadOnly = True
            .Columns(2).ReadOnly = True
            .Columns(3).ReadOnly = True

        End With

        Call Me.InitUFS()

        Return True

    End Function

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click

        ' The validation handlers are removed first so closing does not run field or cell
        ' validation, whose cancel could hold focus and stop the close.
        If TypeOf Me.ActiveControl Is TextBox Then

            RemoveHandler Me.ActiveControl.Leave, AddressOf TextFocusLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf ValidControl

        End If
        RemoveHandler FGrade.CellValidating, AddressOf DGVCellValidating

        Me.Close()

    End Sub

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick

        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)

    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown

        ' The offset is the negated click point inside the caption, so moving keeps the grabbed
        ' point under the pointer.
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True

    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove

        If isMouseDown Then

            ' Control.MousePosition is in screen coordinates; adding the offset gives the form's
            ' new location.
            Dim mousePos As Point = Control.MousePosition

            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos

        End If

    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp

        isMouseDown = False

    End Sub

End Class
