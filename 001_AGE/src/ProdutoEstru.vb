' Maintains the structure of one product version: a component grid (fgProdutos) and a
' production-resource grid (fgRecursos) sit under the header fields, and costs and weights are
' recalculated as cells are filled. Load checks read access, then builds the controls and both
' grids from XML layouts. Confirming PVendaNr loads the saved rows through GetEstru, and CellEnter
' locks or unlocks each cell through the LiberaCelula functions. Code lookups, quantity edits, row
' moves and sub-structure explosion all lead into CalcLinhaProd, CalcEstrutura and CustoRecursos.
' F5 runs UPDateForm, which validates and then writes the product, its structure and its resources
' in one transaction before refreshing per-company cost prices.
Imports System.Text.RegularExpressions

Public Class ProdutoEstru
#Region "Declarações"
    'VARIAVEIS DO FORM-------------------------------------------------------------
    Private isMouseDown As Boolean = False
    ''' <summary>
    ''' Drag state for moving the borderless form by its caption label: the mouse-down handler sets
    ''' the flag and the negated click point, the move handler reads them, and mouse-up clears the
    ''' flag.
    ''' </summary>
    Private mouseOffset As Point
    ''' <summary>
    ''' Explosion marker read by fgProdutos_CellEnter to show the up/down arrows only while it is 0.
    ''' The double-click explosion sets it to 1, and deleting a row resets it to the number of "-"
    ''' rows still in the grid, so reordering stays off while any exploded sub-structure is shown.
    ''' </summary>
    Private nExplosao As Integer
    'Declaração de Acesso----------------------------------------------------------
    Private drAcesso As DataRow
    ''' <summary>
    ''' Access flags for this form and user, filled through FormAcessos: Ler gates opening, Gravar
    ''' gates F5 and the save menu button, Excluir gates F7 and the Delete key in both grids.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls
    'Declaração de Objetos---------------------------------------------------------
    Private clsCtrls As AGEForms.FormControls = New AGEForms.FormControls
    Private clsForm As AGEForms.AGEForm = New AGEForms.AGEForm
    Private clsKeyb As AGEForms.KeyBoard = New AGEForms.KeyBoard
    ''' <summary>
    ''' Grid helper that receives the cell events of both grids. FormClosed sets it to Nothing, so
    ''' the grid event handlers reach it with ?. and do nothing once the form is closing.
    ''' </summary>
    Private clsDGV As AGEGrid.DGV = New AGEGrid.DGV
    Private clsRotina As QSQL.UserApl = New QSQL.UserApl
    Private clsGetTable As AGETables.GetTables = New AGETables.GetTables
    Private clsValue As AGEForms.AGEValue = New AGEForms.AGEValue
    ''' <summary>
    ''' Balloon tooltip created in SetComps for the Capacidade and CicloProd fields, and released on
    ''' close.
    ''' </summary>
    Private TTipForm As ToolTip
#End Region
    ''' <summary>
    ''' Adds one extended window style bit to the parameters used to create the form's window; the
    ''' base parameters are kept and only that bit is ORed in.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
#Region "KeyPress"

    'Método para controle da tecla F5
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim curCtrl As Control
        Dim boPar As Boolean = True

        ' Only F1 to F9 are routed here. They are consumed and
        ' never reach the control.
        If CBool(boPar = (keyData >= Keys.F1 And keyData < Keys.F10)) Then
            TeclasAcao(keyData)
            Return True
        End If
        ' Backspace and Delete skip the per-control handling below, so text boxes and grids edit
        ' normally and the Delete key still reaches the grid KeyDown handlers that remove rows.
        If CBool(boPar = (keyData = Keys.Back)) Then Return MyBase.ProcessCmdKey(msg, keyData)
        If CBool(boPar = (keyData = Keys.Delete)) Then Return MyBase.ProcessCmdKey(msg, keyData)

        ' The control owning the message picks the branch: a plain text box, a grid cell editor,
        ' or the grid itself; any other control falls through to the default processing at the
        ' end.
        curCtrl = Control.FromHandle(msg.HWnd)
        Select Case curCtrl.GetType
            Case GetType(TextBox)
                With DirectCast(curCtrl, TextBox)
                    Select Case keyData
                        ' Tab and Enter both move focus to the next tab stop, wrapping at the end,
                        ' and Mula.key records Enter so shared code sees the same key whichever
                        ' one was pressed. Returning True keeps the text box from handling the key
                        ' itself.
                        Case Keys.Tab, Keys.Enter
                            Mula.key = Keys.Enter
                            curCtrl.Parent.SelectNextControl(curCtrl, True, True, False, True)
                            Return True
                        Case Keys.Down
                            ' Arrow-down opens the field's browse list only while Keyb.Num.Brw is
                            ' set; otherwise the arrow is handled normally.
                            If Keyb.Num.Brw Then
                                Me.clsCtrls.ClickBrowse(DirectCast(curCtrl, TextBox), New EventArgs)
                                Return True
                            End If
                            Return MyBase.ProcessCmdKey(msg, keyData)
                        Case Else
                            ' KeybTxtBox decides whether the key reaches the text box: True lets
                            ' default processing run, False swallows the key.
                            Dim bokey As Boolean = Me.clsKeyb.KeybTxtBox(DirectCast(curCtrl, TextBox), New KeyEventArgs(keyData))
                            Return If(bokey, MyBase.ProcessCmdKey(msg, keyData), True)
                    End Select
                End With

            Case GetType(DataGridViewTextBoxEditingControl)
                Select Case keyData
                    ' Inside a grid cell editor, Tab and Enter are handed to CellTabEnter, which
                    ' moves to the next cell; its result is kept in Mula.Sucesso and the key is
                    ' always consumed.
                    Case Keys.Tab, Keys.Enter
                        Mula.key = Keys.Enter
                        Dim GradeEstr As DataGridView = DirectCast(curCtrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        Mula.Sucesso = Me.clsDGV.CellTabEnter(GradeEstr.CurrentCell, New KeyEventArgs(keyData))
                        Return True
                    Case Keys.F10 And Keyb.Num.Brw
                        Dim obTbDGV As DataGridView = DirectCast(curCtrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        Me.clsDGV.CellBrowse(obTbDGV, New KeyEventArgs(keyData))
                        Return True
                    Case Else
                        ' Same rule as for text boxes but stored inverted: when KeybTxtBox returns
                        ' False, Mula.Sucesso is True and the key is swallowed; when it returns
                        ' True, default processing runs.
                        Mula.Sucesso = (Not Me.clsKeyb.KeybTxtBox(DirectCast(curCtrl, DataGridViewTextBoxEditingControl), New KeyEventArgs(keyData)))
                        Return If(Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))
                End Select

            Case GetType(DataGridView)
                Dim boPar1 As Boolean = True
                ' Enter on a checkbox cell commits it through ExitCell, but only for grids whose
                ' XML Tag has notifybw="1"; the header cell Tag of the column supplies the
                ' column's own settings.
                If CBool(boPar1 = (keyData = Keys.Enter)) Then
                    Dim ElemCol = XElement.Parse(curCtrl.Tag)
                    If ElemCol.@notifybw = "1" Then
                        If TypeOf DirectCast(curCtrl, DataGridView).CurrentCell Is DataGridViewCheckBoxCell Then
                            Dim coluna As String = DirectCast(curCtrl, DataGridView).CurrentCell.OwningColumn.Name
                            Dim ccElem As XElement = XElement.Parse(DirectCast(curCtrl, DataGridView).Columns(coluna).HeaderCell.Tag)
                            clsDGV.ExitCell(ccElem, DirectCast(curCtrl, DataGridView).CurrentCell, False)
                            Return True
                        End If
                    End If
                ElseIf CBool(boPar1 = (Mula.key = -Keys.Escape)) Then
                    ' Mula.key holding -Escape is the marker left by fgBrowse_PreviewKeyDown after
                    ' Tab returned focus to a cell editor. The next key reaching the grid is
                    ' swallowed once and the marker is reset to 0.
                    Mula.key = 0
                    Return True
                ElseIf CBool(boPar1 = (keyData = (Keys.Control Or Keys.C))) Then
                    Return True
                End If
        End Select
        ' Keys that no branch above returned for, including every key on other control types, get
        ' the standard form processing.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        ' Only F1, F3, F5 and F7 do anything; the other keys in F1..F9 are swallowed by
        ' ProcessCmdKey with no action.
        Select Case Tecla
            Case Keys.F1
                ' Opens a help search in the default browser, with the form caption as the search
                ' term and spaces turned into "+".
                System.Diagnostics.Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
            Case Keys.F3 'Aborta entrada de dados
                Me.CancelInput()
            Case Keys.F7 'delHeader
                ' Deletion and saving both require the matching access flag to be exactly 1.
                If clsAcesso.Excluir = 1 Then DeleteForm()
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then Me.UPDateForm()  'gravaHeader
        End Select
    End Sub
    Private Sub ProdutoEstru_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Each activation publishes this form's window handle and refreshes the main menu buttons.
        ' Math.Abs turns a -1 flag into 1, so the buttons get 0 or 1 from the save and delete
        ' rights.
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(Math.Abs(clsAcesso.Gravar), 1, 1, Math.Abs(clsAcesso.Excluir), False, Math.Abs(clsAcesso.Gravar))
        SetCurDecimal(0)
    End Sub
#End Region
#Region "Declares"
    Private Sub ProdutoEstru_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If Debugger.IsAttached Then Programador.DDE.Text = Name & "," & Name & ","
    End Sub
    Private Sub ProdutoEstru_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Clears the clipboard, which the Ctrl+C handlers fill with grid rows, then releases every
        ' helper reference before disposing and telling the shell that the form has left.
        My.Computer.Clipboard.Clear()
        OForm.Funcs.DelFormquery(Name.ToString)
        Me.fgBrowse.DataSource = Nothing
        Me.drAcesso = Nothing
        Me.TTipForm = Nothing
        Me.clsCtrls = Nothing
        Me.clsForm = Nothing
        Me.clsDGV = Nothing
        Me.clsKeyb = Nothing
        Me.clsAcesso = Nothing
        Me.clsRotina = Nothing
        Me.clsGetTable = Nothing
        Me.clsValue = Nothing
        Me.BackgroundImage = Nothing
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    Private Function FormAcessos() As Boolean
        Dim clsRotina As QSQL.UserApl = New QSQL.UserApl
        ' GetAcesso looks up the rights of the current user for this form; a missing row or a read
        ' level of 0 or less denies access.
        Me.drAcesso = clsRotina.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, EPC.UserNr, Me.clsAcesso)
        Return Not (Me.drAcesso Is Nothing) And Me.clsAcesso.Ler > 0
    End Function
    Private Sub ProdutoEstru_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' No read access closes the form with a warning; a failed SetComps (no database or no
        ' background image) closes it silently.
        If Me.FormAcessos = False Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
        Else
            If Me.SetComps = False Then
                Me.Close()
            Else
                ' After a successful setup the caption label goes behind the other controls and
                ' fgRecursos is brought to the front; emptying PVendaNr clears the cost-structure
                ' warning through ClearMsgs.
                Me.lbCaption.SendToBack()
                Me.fgRecursos.BringToFront()
                AddHandler Controls("PVendaNr").TextChanged, AddressOf Me.ClearMsgs
            End If
        End If
    End Sub
    Private Sub VisualFind_Click(sender As Object, e As EventArgs) Handles VisualFind.Click
        ' The find button only makes sense while a grid cell editor is active; it sends F10 to
        ' CellBrowse, the same path as the F10 key inside a cell editor.
        Dim obTbDGV As DataGridView = DirectCast(ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
        Me.clsDGV.CellBrowse(obTbDGV, New KeyEventArgs(Keys.F10))
    End Sub
    Private Sub CancelInput()
        ' Dirty cell edits are cancelled first, so the pending text is dropped before the rows are
        ' rebuilt.
        If Me.fgProdutos.IsCurrentCellDirty Then Me.fgProdutos.CancelEdit()
        If Me.fgRecursos.IsCurrentCellDirty Then Me.fgRecursos.CancelEdit()
        ' Clears every control from Codigo's tab position to the end that SelectControls keeps for
        ' the "notify" / "9" filter, resets both grids to 300 blank rows, restores visibility and
        ' enabled state from the "mcve" tag, and returns focus to Codigo.
        Dim Ctrls As IEnumerable(Of Control) = Me.clsForm.SelectControls(Me.Controls, Me.Controls("Codigo").TabIndex, Me.Controls.Count - 1, "notify", "9")
        Me.clsCtrls.ClearCtrls(Ctrls)
        InitGradeRows(Me.fgProdutos, 300, "codigoe")
        InitGradeRows(Me.fgRecursos, 300, "Recurso")
        Me.clsCtrls.VisibleControls(Me.clsForm.SelectCtrls(Me.Controls, "mcve", {"V"}), True)
        Me.clsCtrls.EnabledControls(Me.clsForm.SelectCtrls(Me.Controls, "mcve", {"E"}), True)
        Me.Controls("Codigo").Focus()
    End Sub
    Private Function PosHCodigo(sender As Object, elem As XElement) As Boolean
        ' Clears the header fields from PVendaNr up to just before the component grid, then
        ' empties both grids through ClearEstru; it always returns True.
        Dim Ctrls As IEnumerable(Of Control) = Me.clsForm.SelectControls(Me.Controls, Me.Controls("PVendaNr").TabIndex, Me.fgProdutos.TabIndex - 1, "notify", "9")
        Me.clsCtrls.ClearCtrls(Ctrls)
        Me.ClearEstru(sender, elem)
        Return True
    End Function
    Private Function EscHCodigo(sender As Object, elem As XElement) As Boolean
        ' Same clearing as PosHCodigo: header fields from PVendaNr to the grid, then both grids,
        ' returning True.
        Dim Ctrls As IEnumerable(Of Control) = Me.clsForm.SelectControls(Me.Controls, Me.Controls("PVendaNr").TabIndex, Me.fgProdutos.TabIndex - 1, "notify", "9")
        Me.clsCtrls.ClearCtrls(Ctrls)
        Me.ClearEstru(sender, elem)
        Return True
    End Function
    Private Function ClearHCodigo(sender As Object, elem As XElement) As Boolean
        ' Starts one field earlier than the PVendaNr variants, at Codigo, so the product code
        ' itself is cleared along with everything after it.
        Dim CTRLS As IEnumerable(Of Control) = Me.clsForm.SelectControls(Me.Controls, Me.Controls("Codigo").TabIndex, Me.fgProdutos.TabIndex - 1, "notify", "9")
        Me.clsCtrls.ClearCtrls(CTRLS)
        Me.ClearEstru(sender, elem)
        Return True
    End Function
    Private Function EscVersao(ByVal sender As Object, elem As XElement) As Boolean
        ' Clears from the field after the sender up to the grid, so only what depends on the field
        ' left with Escape is reset.
        Dim Ctrls As IEnumerable(Of Control) = Me.clsForm.SelectControls(Me.Controls, CType(sender, Control).TabIndex + 1, Me.fgProdutos.TabIndex - 1, "notify", "9")
        Me.clsCtrls.ClearCtrls(Ctrls)
        Me.ClearEstru(sender, elem)
        Return True
    End Function
    Private Function ClearHPVendaNr(sender As Object, elem As XElement) As Boolean
        ' Same range as PosHCodigo, starting at PVendaNr.
        Dim Ctrls As IEnumerable(Of Control) = Me.clsForm.SelectControls(Me.Controls, Me.Controls("PVendaNr").TabIndex, Me.fgProdutos.TabIndex - 1, "notify", "9")
        Me.clsCtrls.ClearCtrls(Ctrls)
        Me.ClearEstru(sender, elem)
        Return True
    End Function
    Private Function ClearEstru(ByVal sender As Object, elem As XElement) As Boolean
        Dim boPar As Boolean = True
        ' Clears the controls from the component grid's tab position onward, such as the totals,
        ' before the grids are reset.
        Dim Ctrls As IEnumerable(Of Control) = Me.clsForm.SelectControls(Me.Controls, Me.fgProdutos.TabIndex, Me.Controls.Count - 1, "notify", "9")
        Me.clsCtrls.ClearCtrls(Ctrls)
        ' CellEnter is detached while the rows are rebuilt, because clearing and adding rows moves
        ' the current cell and would run the lock logic and find-button placement against
        ' half-built rows; both handlers are attached again at the end.
        RemoveHandler Me.fgProdutos.CellEnter, AddressOf Me.fgProdutos_CellEnter
        RemoveHandler Me.fgRecursos.CellEnter, AddressOf Me.fgRecursos_CellEnter
        Me.InitGradeRows(Me.fgProdutos, 300, "codigoe")
        Me.InitGradeRows(Me.fgRecursos, 300, "Recurso")
        AddHandler Me.fgProdutos.CellEnter, AddressOf Me.fgProdutos_CellEnter
        AddHandler Me.fgRecursos.CellEnter, AddressOf Me.fgRecursos_CellEnter
        Return boPar
    End Function
#End Region
#Region "Grades"
    Private Sub VDVisualFind(CellRect As Rectangle, nLeft As Integer, nTop As Integer, boReadOnly As Boolean, Node As System.Xml.XmlNode)
        ' The find button shows only for editable cells whose column defines a non-empty "browse"
        ' attribute. It is placed inside the cell's right edge, moved by the given offset into
        ' form coordinates.
        VisualFind.Visible = Not boReadOnly And Not (Node.Attributes("browse").InnerText = "")
        If VisualFind.Visible Then
            CellRect.X += nLeft + CellRect.Width - VisualFind.Width - 1
            CellRect.Y += nTop + 1
            VisualFind.Location = New Point(CellRect.X, CellRect.Y)
            VisualFind.BringToFront()
        End If
    End Sub
    Private Function SelectControls(CTIni As String, CTFim As String) As IEnumerable(Of Control)
        Dim nIni As Integer = Me.Controls(CTIni).TabIndex
        Dim nFim As Integer = Me.Controls(CTFim).TabIndex
        ' Controls whose TabIndex falls in the inclusive range from the first named control to the
        ' second, ordered by TabIndex.
        Dim children = From Ctr As Control In Me.Controls.OfType(Of Control)().ToList Where Ctr.TabIndex >= nIni And Ctr.TabIndex <= nFim And Ctr.Name <> "fgbrowse"
        Return children.OrderBy(Function(Ctr As Control) Ctr.TabIndex)
    End Function
    Private Function InitGrade() As Boolean
        Dim boPar As Boolean = True
        Dim xGrade As AGEGrid.DGV = New AGEGrid.DGV

        ' Builds the resource grid first and the component grid second from their XML layouts; if
        ' either layout fails the function returns False at once, so a resource failure leaves the
        ' component grid unbuilt. Each grid then gets 300 blank rows.
        With Me.fgRecursos
            .Rows.Clear()
            ' CellEnter locks or unlocks each cell as it is entered. Rows do not start read-only:
            ' Mono keeps every cell of a read-only row read-only whatever the cell says.
            'Construção da grade para dgv
            boPar = xGrade.XmlDGV(Me.fgRecursos, "GRPERec", 0, DataGridViewColumnSortMode.NotSortable, 0)
            If CBool(boPar = False) Then
                Return boPar
            Else
                Me.InitGradeRows(Me.fgRecursos, 300, "recurso")
            End If
        End With

        With Me.fgProdutos
            .Rows.Clear()
            'Construção da grade para dgv
            boPar = xGrade.XmlDGV(Me.fgProdutos, "GRPEProd", 0, DataGridViewColumnSortMode.NotSortable, 0)
            If CBool(boPar = False) Then
                Return boPar
            Else
                Me.InitGradeRows(Me.fgProdutos, 300, "codigoe")
            End If
        End With

        Return boPar
    End Function
    Private Sub InitGradeRows(obGrade As DataGridView, nRows As Integer, SCol As String)
        With obGrade
            ' Grids work on a fixed set of blank rows instead of growing: the code elsewhere
            ' treats the first row with an empty key cell as the end of the data.
            .Rows.Clear()
            .Rows.Add(nRows)
            ' Freezing SCol also freezes every column to its left, so the code column stays
            ' visible while scrolling sideways.
            .Rows(0).Cells(SCol).OwningColumn.Frozen = True
            Dim xCol As Integer = .CurrentCell.ColumnIndex
            ' Runs the shared leave logic on row 0 of the current column, putting the new grid in
            ' the same state as after leaving a cell.
            Aplicacao.GradeCellLeave(obGrade, New DataGridViewCellEventArgs(xCol, 0))
        End With
    End Sub
#End Region
#Region "Busca"
    Private Function UPDateForm() As Boolean
        Dim SResult As Boolean = False
        Dim boPar1 = True
        Dim SFones As String = ""

        ' Saving needs the active control to pass validation and both grids to pass VDUPDate; Exit
        ' Function then returns False, which cmdVersao_Click relies on to restore the old version
        ' number.
        If CBool(boPar1 = (Not Me.clsCtrls.VDActiveCtrl(Me.ActiveControl))) Then
            Exit Function
        ElseIf CBool(boPar1 = (Not Me.VDUPDate)) Then
            Exit Function
        End If

        SResult = Me.InsertForm("PK")

        If CBool(SResult) Then
            ' After a successful save, alert e-mail addresses registered for process 7 and this
            ' PVendaNr are read; an empty result sends nothing. The form is cleared only when the
            ' save succeeded.
            SFones = AUTIOSQL.EXECSQL("select email from alerta where processonr=7 and pvendanr=" & Aplicacao.DBNumber(Me.Controls("PvendaNr").Text), Nothing, "")
            If CBool(SFones <> "") Then
                Infra.EmailAlerta("Estrutura de Produto", "Produto " & Me.Controls("Codigo").Text & " - " & Me.Controls("Produto").Text, "Inserção/Edição Estrutura de Produto", Me.Controls("PvendaNr").Text, SFones)
            End If
            Me.CancelInput()
        End If
        Return SResult
    End Function
    Private Function VDUPDate() As Boolean
        Dim boPar As Boolean = True

        ' The Do While loops run at most once and work as guarded Ifs: a dirty text cell blocks
        ' saving and focus returns to its editor, while a dirty checkbox cell exits the loop and
        ' does not block.
        Do While Me.fgProdutos.IsCurrentCellDirty
            If Me.fgProdutos.CurrentCell.GetType = GetType(DataGridViewCheckBoxCell) Then
                Exit Do
            End If
            MessageBox.Show("Termine a edição da célula atual e solicite gravação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            If Me.fgProdutos.EditingControl IsNot Nothing Then
                Me.fgProdutos.EditingControl.Focus()
            Else
                Me.fgProdutos.Focus()
            End If
            Return False
        Loop

        Do While Me.fgRecursos.IsCurrentCellDirty
            If Me.fgRecursos.CurrentCell.GetType = GetType(DataGridViewCheckBoxCell) Then
                Exit Do
            End If
            MessageBox.Show("Termine a edição da célula atual e solicite gravação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            If Me.fgRecursos.EditingControl IsNot Nothing Then
                Me.fgRecursos.EditingControl.Focus()
            Else
                Me.fgRecursos.Focus()
            End If
            Return False
        Loop

        If CBool(boPar) Then
            With Me.fgProdutos
                ' The first component row must have ProdutoNre, so an empty structure cannot be
                ' saved. Then any code cell colored red, meaning the lookup flagged it, blocks
                ' saving: its tooltip is shown and it becomes the current cell.
                If .Rows(0).Cells("ProdutoNre").FormattedValue = "" Then
                    MessageBox.Show("Nenhum Item informado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    .Focus()
                    boPar = False
                Else
                    Dim obCell = DGCodes.DGFindColColor(Me.fgProdutos, .Columns("Codigoe").Index, Color.Red)
                    If Not (obCell Is Nothing) Then
                        MessageBox.Show(obCell.ToolTipText, "Código.: " & obCell.FormattedValue, MessageBoxButtons.OK, MessageBoxIcon.None)
                        .Focus()
                        .CurrentCell = obCell
                        obCell = Nothing
                        boPar = False
                    End If
                End If
            End With
        End If
        Return boPar
    End Function
    Private Function VDNullValue(nAcao As Integer) As Boolean
        Dim boPar As Boolean = True
        Dim NullCtrl As Control
        Dim Elem As XElement
        ' Takes the text controls whose "nullvalue" tag is "0" and focuses the one TextNullValue
        ' returns. If that control is hidden or disabled, focus goes to the control named by its
        ' Tag's focusfound attribute instead. Returns False when such a control exists.
        Dim Ctrls As IEnumerable(Of Control) = Me.clsForm.SelectTexts(Me.Controls, "nullvalue", {"0"})

        NullCtrl = Me.clsCtrls.TextNullValue(Ctrls)
        If Not (NullCtrl Is Nothing) Then
            If Not NullCtrl.Visible Or Not NullCtrl.Enabled Then
                Elem = XElement.Parse(NullCtrl.Tag)
                Me.Controls(Elem.@focusfound).Focus()
            Else
                NullCtrl.Focus()
            End If
            boPar = False
        End If

        Return boPar
    End Function
    Private Function InsertForm(ArgKey As String) As Boolean
        Dim boPar As Boolean = True
        Dim ColsEKey, ColsEDif, ColsEIns As IEnumerable(Of DataGridViewColumn)
        Dim SqlStr As String

        ' Three column sets are chosen by the "insert" attribute of each column: "PE." for the
        ' UPDATE SET list, "PEK" for the WHERE keys and "PE" for the INSERT list.
        ColsEDif = Me.clsDGV.SelectCols(Me.fgProdutos, "insert", {"PE."})
        ColsEKey = Me.clsDGV.SelectCols(Me.fgProdutos, "insert", {"PEK"})
        ColsEIns = Me.clsDGV.SelectCols(Me.fgProdutos, "insert", {"PE"})

        ' TemEstrutura is set to "1" before EditProduto reads the header controls to build the
        ' Produto update.
        Me.Controls("TemEstrutura").Text = "1"
        Dim Upd As String = EditProduto(ArgKey)

        Dim ncod As Integer = 0
        Dim xProdutoNr As Decimal
        Dim xVersaoNr As Integer

        ' Every statement runs in one transaction on the shared connection: Produto first, then
        ' the structure rows, then the resource rows. A zero nResult at the end rolls back all of
        ' it.
        Using SQLTr1 As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Dim nResult As Integer
            'Atualiza Produto
            nResult = DGCodes.moInsertSql(Upd, SQLTr1, Nothing)
            If nResult > 0 Then
                nResult = 0
                ' Stops at the first row with no ProdutoNre. Rows marked "-" come from exploding a
                ' sub-structure and are display only, so they are neither saved nor counted in
                ' ncod.
                For Each row As DataGridViewRow In Me.fgProdutos.Rows
                    If row.Cells("ProdutoNre").FormattedValue = "" Then Exit For
                    If CBool(Not (row.Cells("Subestrutura").FormattedValue = "-")) Then
                        ncod += 1
                        ' The row keeps its own ProdutoNr and VersaoNr in display cells. They are
                        ' swapped for the header's values while the SQL is built, so the statement
                        ' targets the product being edited, and restored once it runs.
                        xProdutoNr = row.Cells("ProdutoNr").FormattedValue
                        xVersaoNr = row.Cells("VersaoNr").FormattedValue
                        row.Cells("ProdutoNr").Value = Me.Controls("ProdutoNr").Text
                        row.Cells("VersaoNr").Value = Me.Controls("VersaoNr").Text
                        ' Item is renumbered from 1 in grid order, so moving rows up or down
                        ' changes their saved Item.
                        row.Cells("Item").Value = ncod
                        SqlStr = "UPDate ProdutoEstru Set " & Me.clsDGV.CellsSqlUpd(row, ColsEDif, 1)
                        Upd = SqlStr & " Where " & Me.clsDGV.CellsSqlWhere(row, ColsEKey)
                        'Atualiza Produto Estrutura
                        nResult = DGCodes.moInsertSql(Upd, SQLTr1, Nothing)
                        ' UPDATE first; when no row matched and no message is pending in Mula.var,
                        ' the row is new and is inserted. A failed insert records a message naming
                        ' the component and stops the loop.
                        Select Case True
                            Case nResult > 0
                                row.Cells("ProdutoNr").Value = xProdutoNr
                                row.Cells("VersaoNr").Value = xVersaoNr
                            Case Mula.var = ""
                                SqlStr = "Insert Into ProdutoEstru " & Me.clsDGV.CellSqlIns(row, ColsEIns, 1)
                                nResult = DGCodes.moInsertSql(SqlStr, SQLTr1, Nothing)
                                row.Cells("ProdutoNr").Value = xProdutoNr
                                row.Cells("VersaoNr").Value = xVersaoNr
                                Select Case True
                                    Case nResult > 0
                                        'Sucesso
                                    Case Mula.var = ""
                                        Mula.var = "Não foi possível Inserir Produto.: " & row.Cells("Produtoe").FormattedValue
                                        Exit For
                                    Case Else
                                        Exit For
                                End Select
                            Case Else
                                Exit For
                        End Select
                    End If
                Next
                ' nResult holds the outcome of the last statement in the loop. It was reset to 0
                ' before the loop, so if no row was saved the whole save rolls back.
                If nResult > 0 Then
                    Dim Upd1 As String
                    ' Removes saved structure items numbered past the new count: five items saved
                    ' before and three now leaves ncod = 3, so items 4 and 5 are deleted.
                    Upd1 = "Delete From ProdutoEstru Where ProdutoNr=" & Aplicacao.DBNumber(Me.Controls("ProdutoNr").Text) _
                         & " And VersaoNr=" & Aplicacao.DBNumber(Me.Controls("VersaoNr").Text) _
                         & " And Item>" & ncod
                    DGCodes.moInsertSql(Upd1, SQLTr1, Nothing)
                    If CBool(Mula.var = "") Then
                        Dim ncodR As Integer = 0
                        ColsEDif = Me.clsDGV.SelectCols(Me.fgRecursos, "insert", {"RE."})
                        ColsEKey = Me.clsDGV.SelectCols(Me.fgRecursos, "insert", {"REK"})
                        ColsEIns = Me.clsDGV.SelectCols(Me.fgRecursos, "insert", {"RE"})
                        ncod = 0
                        ' Resource rows are saved the same way up to the first empty Recurso:
                        ' renumbered Item, UPDATE and then INSERT when nothing matched. A failed
                        ' insert forces nResult to 0 so the transaction rolls back.
                        For Each row As DataGridViewRow In Me.fgRecursos.Rows
                            If row.Cells("recurso").FormattedValue = "" Then Exit For
                            ncod += 1
                            row.Cells("ProdutoNr").Value = Me.Controls("ProdutoNr").Text
                            row.Cells("VersaoNr").Value = Me.Controls("VersaoNr").Text
                            row.Cells("Item").Value = ncod
                            SqlStr = "UPDate ProdutoCusto Set " & Me.clsDGV.CellsSqlUpd(row, ColsEDif, 0)
                            Upd = SqlStr & " Where " & Me.clsDGV.CellsSqlWhere(row, ColsEKey)
                            'Atualiza Produto Estrutura
                            ncodR = DGCodes.moInsertSql(Upd, SQLTr1, Nothing)
                            If CBool(ncodR = 0) Then
                                SqlStr = "Insert Into ProdutoCusto " & Me.clsDGV.CellSqlIns(row, ColsEIns, 0)
                                ncodR = DGCodes.moInsertSql(SqlStr, SQLTr1, Nothing)
                                If CBool(ncodR = 0) Then
                                    nResult = 0
                                    Exit For
                                End If
                            End If
                        Next

                        ' Trims saved resources numbered past the new count, as for the structure
                        ' items above.
                        Upd1 = "Delete From ProdutoCusto Where ProdutoNr=" & Aplicacao.DBNumber(Me.Controls("ProdutoNr").Text) _
                         & " And VersaoNr=" & Aplicacao.DBNumber(Me.Controls("VersaoNr").Text) _
                         & " And Item>" & ncod
                        DGCodes.moInsertSql(Upd1, SQLTr1, Nothing)
                    Else
                        nResult = 0
                    End If
                End If
                ' Commit first, then refresh company cost prices; EditProdEmpresa runs on the
                ' connection outside the committed transaction. On rollback, any message in
                ' Mula.var replaces the default text.
                If nResult > 0 Then
                    SQLTr1.Commit()
                    Me.EditProdEmpresa()
                Else
                    SQLTr1.Rollback()
                    MessageBox.Show(IIf(CBool(Mula.var <> ""), Mula.var, "Não foi possível atualizar dados do produto na empresa."), Me.Text, MessageBoxButtons.OK)
                End If
            Else
                SQLTr1.Rollback()
                MessageBox.Show(IIf(CBool(Mula.var <> ""), Mula.var, "Não foi possível atualizar Produto."), Me.Text, MessageBoxButtons.OK)
            End If
            boPar = nResult > 0
        End Using
        Return boPar
    End Function
    Private Function AgrupaNivel() As String
        ' Builds the description used when DescrEstru is 1: the first component's code, quantity
        ' and unit, then every other code up to the first blank row, joined with "/". Rows A (2,
        ' KG), B and C give "A 2 KG/B/C". Exploded "-" rows are not skipped.
        If CBool(Me.fgProdutos.Rows(0).Cells("Codigoe").FormattedValue = "") Then
            Return ""
        End If
        Dim sPastaN1 As String = Me.fgProdutos.Rows(0).Cells("Codigoe").FormattedValue & " " & Me.fgProdutos.Rows(0).Cells("QtdeIT").EditedFormattedValue & " " & Me.fgProdutos.Rows(0).Cells("Unidade").FormattedValue & "/"
        For I As Integer = 1 To Me.fgProdutos.Rows.Count - 1
            If CBool(Me.fgProdutos.Rows(I).Cells("Codigoe").FormattedValue = "") Then Exit For
            sPastaN1 = sPastaN1 & Me.fgProdutos.Rows(I).Cells("Codigoe").FormattedValue & "/"
        Next
        Return sPastaN1.TrimEnd("/")
    End Function
    Private Function EditProduto(ArgKey As String) As String
        Dim SEdit() As String = {"", ""}
        Dim Ctrls, CtrlKey As IEnumerable(Of Control)

        ' The SET list comes from header controls tagged "P." and the WHERE from controls tagged
        ' with ArgKey: "PK" when saving and "DK" when duplicating.
        Ctrls = Me.clsForm.SelectCtrls(Me.Controls, "insert", {"P."})
        CtrlKey = Me.clsForm.SelectCtrls(Me.Controls, "insert", {ArgKey})
        SEdit(0) = Me.clsForm.ControlsUpdate(Ctrls, 1)
        SEdit(1) = Me.clsForm.ControlsWhere(CtrlKey, 0)

        Return "UPDate Produto Set " & SEdit(0) & " where " & SEdit(1)
    End Function
    Private Sub EditProdEmpresa()
        ' Only companies where the product has CustoEstrutura=1 get their cost price refreshed.
        Dim sSql As String = "Select PVendaNr from ProdutoEmpresa where CustoEstrutura=1 And ProdutoNr=" & Aplicacao.DBNumber(Me.Controls("ProdutoNr").Text)
        Dim dtbElem As DataTable = New DataTable
        Using adaptador As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sSql, ETL.Global.SQLConnect)
            adaptador.Fill(dtbElem)
        End Using
        Dim SAux As String = ""
        For Each dtbrow As DataRow In dtbElem.Rows
            ' The new PrecoCusto is the sum of two parts for the product's current version in
            ' Produto: each component's quantity times that component's cost price in the same
            ' company, and each resource's value, either quantity times value when not fixed or
            ' value divided by the company's capacity when fixed. A component (2 × 5), a resource
            ' (3 × 4) and a fixed resource (100 / capacity 50) give 10 + 12 + 2 = 24.
            Dim sqlstr As String = "Update ProdutoEmpresa set PrecoCusto=(select sum(Estrutura+Recurso) PrecoCusto from (
	        select 0 Tipo,PE.ProdutoNre,PD.Codigo,PE.Qtde*PEP.PrecoCusto Estrutura,0.0 Recurso 
		        from produtoestru PE Inner Join Produto PD on PD.ProdutoNr=PE.ProdutoNre
		        Inner join Produto PO on PO.ProdutoNr=PE.ProdutoNr
		        Inner Join ProdutoEmpresa PEP on PEP.ProdutoNr=PD.ProdutoNr and PEP.PVendaNr=" & dtbrow("PVendaNr") & "
		        where PE.ProdutoNr=" & Aplicacao.DBNumber(Me.Controls("ProdutoNr").Text) & " and PE.VersaoNr=PO.VersaoNr
	        Union All
	        select 1 tipo,PC.RecursoNr,'',0.0 Estrutura,iif(PC.Fixo=0,PC.Qtde*RC.Valor,RC.Valor/PE.Capacidade) Recurso
		        from ProdutoCusto PC Inner Join Recursos RC on RC.RecursoNr=PC.RecursoNr 
		        Inner Join Produto PO on PO.ProdutoNr=PC.ProdutoNr
		        Inner Join ProdutoEmpresa PE on PE.ProdutoNr=PC.ProdutoNr and PE.PVendaNr=" & dtbrow("PVendaNr") & "
		        where PC.ProdutoNr=" & Aplicacao.DBNumber(Me.Controls("ProdutoNr").Text) & " and PC.VersaoNr=PO.VersaoNr
            )X) where PVendaNr=" & dtbrow("PVendaNr") & " and ProdutoNr=" & Aplicacao.DBNumber(Me.Controls("ProdutoNr").Text)
            Dim cmd As New SqlClient.SqlCommand
            cmd.CommandText = sqlstr
            cmd.Connection = ETL.Global.SQLConnect
            Using cmd
                ' A company whose row was not updated is added to one message shown after the
                ' loop, so the other companies are still processed.
                Dim result As Integer = cmd.ExecuteNonQuery()
                If result = 0 Then SAux = SAux & "Não foi possível atualizar empresa.: " & dtbrow("PVendaNr").ToString
            End Using
        Next
        If CBool(SAux <> "") Then
            MessageBox.Show(SAux, Me.Text)
        End If
    End Sub
    Private Sub TFVisualFind(R As Rectangle, P As Point, TF As Boolean, BKColor As Color)
        ' Fits the find button inside the right edge of the cell: height one pixel less than the
        ' cell, color matching the row, and visible only on an editable cell while Keyb.Num.Brw is
        ' set.
        With Me.VisualFind
            .BackColor = BKColor
            .Height = R.Height - 1
            .Location = New Point(R.X + P.X + R.Width - .Width - 1, R.Y + P.Y)
            .Visible = Not TF And Keyb.Num.Brw
            .BringToFront()
        End With
    End Sub
#End Region
#Region "fgRecursos"
    Private Sub fgRecursos_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgRecursos.CellEnter
        With Me.fgRecursos
            ' Header cells (row -1) are ignored. The lock for the cell is recomputed on each
            ' entry, so a cell's read-only state follows what its row and the row above contain.
            If e.RowIndex < 0 Then Exit Sub
            Me.clsDGV?.CellEnter(sender, e)
            .CurrentCell.ReadOnly = LiberaCelulaRec(e.RowIndex, e.ColumnIndex)
            Me.TFVisualFind(.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False), .Location, .CurrentCell.ReadOnly, .CurrentRow.DefaultCellStyle.BackColor)
            Call Aplicacao.ElemColTag(.Columns(e.ColumnIndex))
            ' The move arrows show only on a read-only cell of a row that already has RecursoNr.
            upRec.Visible = Me.fgRecursos.Rows(e.RowIndex).Cells(e.ColumnIndex).ReadOnly And CBool(Not (Me.fgRecursos.Rows(e.RowIndex).Cells("RecursoNr").FormattedValue = ""))
            dwRec.Visible = upRec.Visible
        End With
    End Sub
    Private Sub fgRecursos_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgRecursos.CellLeave
        Me.clsDGV?.CellLeave(sender, e)
        Me.VisualFind.Visible = False
    End Sub
    Private Sub fgRecursos_KeyDown(sender As Object, e As KeyEventArgs) Handles fgRecursos.KeyDown
        With Me.fgRecursos
            Dim nLinhaAtual As Integer = .CurrentRow.Index
            Select Case e.KeyData
                Case Keys.Delete And Math.Abs(Me.clsAcesso.Excluir) = 1
                    ' Delete removes the row unless RecursoNr shows "-", then recomputes the
                    ' production cost from the remaining rows.
                    If Not (.Rows(nLinhaAtual).Cells("RecursoNr").FormattedValue = "-") Then
                        .Rows.Remove(.CurrentRow)
                        Me.CustoRecursos()
                    Else
                        Exit Sub
                    End If
            End Select
        End With
    End Sub
    Private Sub fgRecursos_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles fgRecursos.CellMouseClick
        ' Clicking the cell that is already current raises no CellEnter, so the click repeats its
        ' logic.
        Me.fgRecursos_CellEnter(sender, New DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))
    End Sub
    Private Sub fgRecursos_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles fgRecursos.DataError
        ' Handling DataError at all keeps the grid from showing its default error dialog for
        ' values that fail to format or parse.
        e.Cancel = False
    End Sub
    Private Sub fgRecursos_Scroll(sender As Object, e As ScrollEventArgs) Handles fgRecursos.Scroll
        ' Scrolling would leave the find button floating over another cell, so it is hidden until
        ' the next CellEnter places it.
        Me.VisualFind.Visible = False
    End Sub
    Private Function LiberaCelulaRec(nRow As Integer, nCol As Integer) As Boolean
        Dim boPar As Boolean = False
        Dim Elem As XElement

        ' Returns True for read-only. The first Case that holds decides, in this order: no row, no
        ' product loaded, column locked in its header XML, previous row empty (only the first
        ' blank row after the filled ones can take input), then the column rules for blank and
        ' filled rows.
        Elem = XElement.Parse(Me.fgRecursos.Columns(nCol).HeaderCell.Tag)

        With Me.fgRecursos

            Select Case True

                'Linha Inexistente
                Case CBool(nRow < 0)
                    boPar = True
                    'Não existe Código Composto para preenchimento.
                Case CBool(Me.Controls("ProdutoNr").Text = "")
                    boPar = True
                    'Lock
                Case CBool(Elem.@lock = "1")
                    boPar = True
                    'Não libera qtde e fixo para sub-estrutura
                Case CBool(nRow > 0 AndAlso .Rows(nRow - 1).Cells("RecursoNr").FormattedValue = "")
                    boPar = True
                ' On a blank row, Qtde and Fixo stay locked until a resource is chosen; on a
                ' filled row they are the only editable columns. Adding "," to the name matches
                ' whole list entries, so "Qtde" matches "qtde,".
                Case CBool(.Rows(nRow).Cells("RecursoNr").FormattedValue = "")
                    boPar = "qtde,fixo,".IndexOf(.Columns(nCol).Name.ToLower & ",") >= 0
                Case CBool(Not (.Rows(nRow).Cells("RecursoNr").FormattedValue = ""))
                    boPar = "qtde,fixo,".IndexOf(.Columns(nCol).Name.ToLower & ",") < 0
            End Select
        End With
        Return boPar
    End Function
#End Region
#Region "fgProdutos"
    Private Sub fgProdutos_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgProdutos.CellEnter
        With Me.fgProdutos
            If e.RowIndex < 0 Then Exit Sub
            Me.clsDGV?.CellEnter(sender, e)
            ' Same entry logic as the resource grid, plus up/down arrows that show only while no
            ' sub-structure is exploded (nExplosao = 0).
            .CurrentCell.ReadOnly = LiberaCelulaProd(e.RowIndex, e.ColumnIndex)
            Me.TFVisualFind(.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False), .Location, .CurrentCell.ReadOnly, .CurrentRow.DefaultCellStyle.BackColor)
            Call Aplicacao.ElemColTag(.Columns(e.ColumnIndex))
            upProd.Visible = CBool(nExplosao = 0) And Me.fgProdutos.Rows(e.RowIndex).Cells(e.ColumnIndex).ReadOnly And CBool(Not (Me.fgProdutos.Rows(e.RowIndex).Cells("ProdutoNre").FormattedValue = ""))
            dwProd.Visible = upProd.Visible
        End With
    End Sub
    Private Sub fgProdutos_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgProdutos.CellLeave
        Me.clsDGV?.CellLeave(sender, e)
        Me.VisualFind.Visible = False
    End Sub
    Private Sub fgProdutos_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles fgProdutos.CellMouseClick
        Me.fgProdutos_CellEnter(sender, New DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))
    End Sub
    Private Sub fgProdutos_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles fgProdutos.DataError
        e.Cancel = False
    End Sub
    Private Sub fgProdutos_KeyDown(sender As Object, e As KeyEventArgs) Handles fgProdutos.KeyDown
        With Me.fgProdutos
            Dim nLinhaAtual As Integer = .CurrentRow.Index
            Select Case e.KeyData
                Case Keys.Delete And Math.Abs(Me.clsAcesso.Excluir) = 1
                    ' Deleting a component also removes the exploded "-" rows that carry its
                    ' ProdutoNr. Totals are then recomputed and nExplosao is reset to the count of
                    ' "-" rows left, which turns the move arrows back on once none remain. Rows
                    ' marked "-" themselves cannot be deleted.
                    If CBool(Not (.Rows(nLinhaAtual).Cells("subestrutura").FormattedValue = "-")) Then
                        Dim nCodigoe1 As Decimal = .CurrentRow.Cells("ProdutoNr").FormattedValue
                        .Rows.Remove(.CurrentRow)
                        Dim SubE = From rowSub As DataGridViewRow In .Rows.OfType(Of DataGridViewRow)().ToList _
                                   Where rowSub.Cells("ProdutoNr").Value = nCodigoe1 And rowSub.Cells("subestrutura").FormattedValue = "-"
                        For Each rowSub In SubE
                            .Rows.Remove(rowSub)
                        Next
                        Me.CalcEstrutura()
                        Dim Subexp = From row As DataGridViewRow In Me.fgProdutos.Rows.OfType(Of DataGridViewRow)().ToList Where row.Cells("Subestrutura").FormattedValue = "-"
                        Dim nSub As Integer = Subexp.Count
                        nExplosao = nSub
                        upProd.Visible = CBool(nExplosao = 0)
                        dwProd.Visible = CBool(nExplosao = 0)
                    Else
                        Exit Sub
                    End If
            End Select
        End With
    End Sub
    Private Sub fgProdutos_Scroll(sender As Object, e As ScrollEventArgs) Handles fgProdutos.Scroll
        Me.VisualFind.Visible = False
    End Sub
    Private Function LiberaCelulaProd(nRow As Integer, nCol As Integer) As Boolean
        Dim boPar As Boolean = False
        Dim Elem As XElement

        ' Read-only logic for components, as in LiberaCelulaRec, with one more rule before the
        ' column lock: exploded "-" rows are always read-only. On a blank row QtdeIT and Reutiliza
        ' stay locked; on a filled row they are the only editable columns.
        Elem = XElement.Parse(Me.fgProdutos.Columns(nCol).HeaderCell.Tag)

        With Me.fgProdutos

            Select Case True

                'Linha Inexistente
                Case CBool(nRow < 0)
                    boPar = True
                    'Não existe Código Composto para preenchimento.
                Case CBool(Me.Controls("ProdutoNr").Text = "")
                    boPar = True
                Case .Rows(nRow).Cells("Subestrutura").FormattedValue = "-"
                    boPar = True
                    'Lock
                Case CBool(Elem.@lock = "1")
                    boPar = True
                    'Não libera qtde e fixo para sub-estrutura
                Case CBool(nRow > 0 AndAlso (.Rows(nRow - 1).Cells("ProdutoNre").FormattedValue = ""))
                    boPar = True
                Case CBool(.Rows(nRow).Cells("ProdutoNre").FormattedValue = "")
                    boPar = "qtdeit,reutiliza,".IndexOf(.Columns(nCol).Name.ToLower & ",") >= 0
                Case CBool(Not (.Rows(nRow).Cells("ProdutoNre").FormattedValue = ""))
                    boPar = "qtdeit,reutiliza,".IndexOf(.Columns(nCol).Name.ToLower & ",") < 0
            End Select
        End With
        Return boPar
    End Function
    Private Sub CalcLinhaProd(nRow As Integer)
        Dim dConteudoU, dQtdeIT, dFator, dQtdRefer, dPrecoCompra, dPesoL, dPesoB As Decimal

        With Me.fgProdutos.Rows(nRow)
            ' Qtde is QtdeIT divided by FatorConsumo, and cost and weights scale by that Qtde.
            ' With QtdeIT 10, factor 2 and PrecoCompra 3.20, Qtde is 5 and Custo 16.00. Custo is
            ' rounded to EDec.Unitario places, half away from zero; the weights are not rounded
            ' here. Text that does not parse counts as 0.
            Decimal.TryParse(.Cells("QtdeIT").EditedFormattedValue, dQtdeIT)
            Decimal.TryParse(.Cells("ConteudoU").FormattedValue, dConteudoU)
            Decimal.TryParse(.Cells("FatorConsumo").FormattedValue, dFator)
            Decimal.TryParse(.Cells("PrecoCompra").FormattedValue, dPrecoCompra)
            Decimal.TryParse(.Cells("PesoLiquido").FormattedValue, dPesoL)
            Decimal.TryParse(.Cells("PesoBruto").FormattedValue, dPesoB)
            dQtdRefer = (dQtdeIT / dFator)
            .Cells("Qtde").Value = dQtdRefer
            .Cells("Custo").Value = Decimal.Round((dPrecoCompra * dQtdRefer), EDec.Unitario, MidpointRounding.AwayFromZero)
            .Cells("PesoLiquidoIT").Value = (dPesoL * dQtdRefer)
            .Cells("PesoBrutoIT").Value = (dPesoB * dQtdRefer)
        End With
    End Sub
    Private Sub CalcLinhaSub(nRow As Integer)
        Dim dConteudoU, dQtdeIT, dFator, dQtdRefer, dPrecoCompra, dPesoL, dPesoB As Decimal
        With Me.fgProdutos.Rows(nRow)
            ' Exploded rows already carry their Qtde, so only cost and weights are derived. Here
            ' the weights are rounded to EDec.Peso places. Qtde must parse with only a decimal
            ' point and exponent allowed, so a thousands separator or a sign raises an exception.
            dQtdRefer = Decimal.Parse(.Cells("Qtde").FormattedValue, Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowExponent)
            Decimal.TryParse(.Cells("ConteudoU").FormattedValue, dConteudoU)
            Decimal.TryParse(.Cells("FatorConsumo").FormattedValue, dFator)
            Decimal.TryParse(.Cells("PrecoCompra").FormattedValue, dPrecoCompra)
            Decimal.TryParse(.Cells("PesoLiquido").FormattedValue, dPesoL)
            Decimal.TryParse(.Cells("PesoBruto").FormattedValue, dPesoB)
            .Cells("Custo").Value = Decimal.Round((dPrecoCompra * dQtdRefer), EDec.Unitario, MidpointRounding.AwayFromZero)
            .Cells("PesoLiquidoIT").Value = Decimal.Round((dPesoL * dQtdRefer), EDec.Peso, MidpointRounding.AwayFromZero)
            .Cells("PesoBrutoIT").Value = Decimal.Round((dPesoB * dQtdRefer), EDec.Peso, MidpointRounding.AwayFromZero)
        End With
    End Sub
    Private Sub CalcEstrutura()
        Dim dPesoL, dPesoB, dCusto, dCustoP, dCustoTotal, dPesoEmbalagem, dPesoBruto, dPesoLiquido, dVariacao, dPesoLX As Decimal
        ' CustoProducao, the resource total, is added only into PrecoCusto; VariacaoPeso adjusts
        ' the net and gross weights but not PesoLiquidoX.
        Decimal.TryParse(Controls("CustoProducao").Text, dCustoP)
        Decimal.TryParse(Controls("VariacaoPeso").Text, dVariacao)
        Dim nItem As Integer = 1
        ' Sums the components up to the first blank row, skipping "-" rows. Group 3 adds its net
        ' weight to PesoEmbalagem and to gross weight. Example: items with net/gross 1.2/1.3 and
        ' 0.8/0.9, a group 3 item with net 0.1, variation 0.05 give PesoLiquidoX 2.00,
        ' PesoLiquidoP 2.05, PesoEmbalagem 0.10 and PesoBrutoP 2.35.
        For Each row As DataGridViewRow In fgProdutos.Rows
            If CBool(row.Cells("ProdutoNre").FormattedValue = "") Then
                Exit For
            ElseIf CBool(Not (row.Cells("Subestrutura").FormattedValue = "-")) Then
                Decimal.TryParse(row.Cells("PesoLiquidoIT").FormattedValue, dPesoL)
                Decimal.TryParse(row.Cells("PesoBrutoIT").FormattedValue, dPesoB)
                Decimal.TryParse(row.Cells("Custo").FormattedValue, dCusto)
                Select Case CInt(row.Cells("GrupoNr").FormattedValue)
                    Case Is <> 3
                        dCustoTotal = dCustoTotal + dCusto
                        dPesoLiquido = dPesoLiquido + dPesoL
                        dPesoBruto = dPesoBruto + dPesoB
                        dPesoLX = dPesoLX + dPesoL
                    Case 3
                        dCustoTotal = dCustoTotal + dCusto
                        dPesoEmbalagem = dPesoEmbalagem + dPesoL
                        dPesoBruto = dPesoBruto + dPesoL
                End Select
            End If
        Next
        dPesoLiquido = dPesoLiquido + dVariacao
        dPesoBruto = dPesoBruto + dVariacao
        Me.Controls("CustoMP").Text = FormatNumber(dCustoTotal, EDec.Unitario, , TriState.False)
        Me.Controls("PesoLiquidoX").Text = FormatNumber(dPesoLX, EDec.Peso, , TriState.False)
        Me.Controls("PesoLiquidoP").Text = FormatNumber(dPesoLiquido, EDec.Peso, , TriState.False)
        Me.Controls("PesoEmbalagem").Text = FormatNumber(dPesoEmbalagem, EDec.Peso, , TriState.False)
        Me.Controls("PesoBrutoP").Text = FormatNumber(dPesoBruto, EDec.Peso, , TriState.False)
        ' PrecoCusto is material plus production cost and is the only total formatted with digit
        ' grouping.
        Me.Controls("PrecoCusto").Text = FormatNumber(dCustoTotal + dCustoP, EDec.Unitario, , TriState.True)
        If Val(Me.Controls("DescrEstru").Text) = 1 Then 'se Descrição por Estrutura e nível 1 troca descrição
            Me.Controls("Produto").Text = AgrupaNivel()
        End If
    End Sub
    Private Function PosVariacao(sender As TextBox, elem As XElement) As Boolean
        Dim boPar As Boolean = True
        Dim dVariacaoP, dVariacao As Decimal
        Dim nPesoL, nPesoB As Decimal

        Decimal.TryParse(Me.Controls("VariacaoPeso").Text, dVariacao)
        Decimal.TryParse(Me.Controls("VariacaoPeso").Text, dVariacao)
        'Peso Líquido
        nPesoL = Aggregate row As DataGridViewRow In Me.fgProdutos.Rows.OfType(Of DataGridViewRow)().ToList _
                     Where CBool(Not (row.Cells("produtoNr").FormattedValue = "")) And CBool((Not (row.Cells("gruponr").FormattedValue = "3"))) And CBool(Not (row.Cells("Subestrutura").FormattedValue = "-")) _
                     Into Sum(CDec(row.Cells("PesoLiquidoIT").Value))
        'Peso Bruto
        nPesoB = Aggregate row As DataGridViewRow In Me.fgProdutos.Rows.OfType(Of DataGridViewRow)().ToList _
                     Where CBool(Not (row.Cells("ProdutoNr").FormattedValue = "")) And CBool(Not (row.Cells("Subestrutura").FormattedValue = "-")) _
                     Into Sum(CDec(row.Cells("PesoBrutoIT").Value))
        'Verificação de Variação de peso menor que zero.
        If nPesoL + dVariacao < 0 Then
            MessageBox.Show("Variação não pode resultar em peso líquido negativo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            boPar = False
        Else
            Me.Controls("PesoLiquidoP").Text = FormatNumber(nPesoL + dVariacao, EDec.Peso, , TriState.False)
            Me.Controls("PesoBrutoP").Text = FormatNumber(nPesoB + dVariacao, EDec.Peso, , TriState.False)
        End If
        Return boPar
    End Function
    Private Function EscHProduto(sender As Control, Elem As XElement) As Boolean
        Dim boRetNext As Boolean
        ' After a choice in the browse list, the code is read from the browse grid's current row
        ' and checked with the Codigoe column's own header XML, not the Elem passed in.
        Dim ColElem As XElement = XElement.Parse(Me.fgProdutos.Columns("Codigoe").HeaderCell.Tag)

        boRetNext = Me.GetCodigoE(Me.fgBrowse.CurrentRow.Cells("Codigoe").EditedFormattedValue, ColElem)
        Return boRetNext
    End Function
    Private Function EscProduto(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim boRetNext As Boolean
        ' Same as EscHProduto, for the cell-level escape path.
        Dim ColElem As XElement = XElement.Parse(Me.fgProdutos.Columns("Codigoe").HeaderCell.Tag)

        boRetNext = Me.GetCodigoE(Me.fgBrowse.CurrentRow.Cells("Codigoe").EditedFormattedValue, ColElem)
        Return boRetNext
    End Function
    Private Function PosCodigoe(ByVal CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim boRetNext As Boolean
        ' Looks up the code typed into the cell, using the column XML it was given.
        boRetNext = Me.GetCodigoE(CurCell.EditedFormattedValue, Elem)
        Return boRetNext
    End Function
    Private Function GetCodigoE(ByVal SCodigo As String, elem As XElement) As Boolean
        Dim boPar As Boolean = True
        Dim SqlF As String
        Dim SVetor() As String

        ' The query comes from the form's query table by the column's get and getcodigo
        ' attributes. A column with no query accepts any code without looking it up.
        SVetor = Me.clsGetTable.GetFormQuery(Me.Name, elem.@<get>, elem.@getcodigo)

        If CBool(SVetor(0) = "") Then
            Return boPar
        End If

        Dim nLin As Integer = Me.fgProdutos.CurrentRow.Index
        ' A code already present in another row is refused, with letters compared without case.
        If CBool(Me.FindRowCodigo(SCodigo, nLin) <> -1) Then
            Return Not (boPar)
        End If

        ' Placeholders are filled in three passes: header controls, then :codigoe: with the code
        ' in single quotes (embedded quotes doubled), then the cells of the current row.
        SqlF = Me.clsValue.ReplaceCtrlString(Me.Controls, SVetor(0), SVetor(1), 1, ":")
        SqlF = System.Text.RegularExpressions.Regex.Replace(SqlF, ":codigoe:", "'" & Replace(SCodigo, "'", "''") & "'", RegexOptions.IgnoreCase)
        SqlF = Me.clsDGV.ReplaceCellsString(Me.fgProdutos.CurrentRow, SqlF, SVetor(1), 1, ":")

        Dim objTable As DataTable = AUTIOSQL.RetDataTable(SqlF, Nothing, Nothing, 0, False, False)
        boPar = Not (objTable Is Nothing)

        If CBool(boPar) Then
            boPar = objTable.Rows.Count > 0
            If CBool(boPar) Then
                ' The first result row is copied into the grid row, then the line and the whole
                ' structure are recalculated. Controls tagged notify "DV" are disabled once the
                ' structure has been edited.
                Aplicacao.dtrowTodgrow(objTable.Rows(0), Me.fgProdutos.Rows(nLin))
                Me.CalcLinhaProd(nLin)
                Me.CalcEstrutura()
                boPar = True
                Me.clsCtrls.EnabledControls(Me.clsForm.SelectCtrls(Me.Controls, "notify", {"DV"}), False)
                objTable.Clear()
                objTable = Nothing
            End If
        End If

        Return boPar
    End Function
    Private Function FindRowCodigo(ByVal pCodigo As String, pRow As Integer) As Integer
        Dim nresult As Integer = -1
        ' Returns the index of the first row whose code matches, ignoring case, or -1 when there
        ' is none or when that first match is pRow itself. With "AB" in row 0 and typed again in
        ' row 4, it returns 0.
        Dim children = From row As DataGridViewRow In Me.fgProdutos.Rows _
                        .Cast(Of DataGridViewRow) _
                        .Distinct Where row.Cells("Codigoe").FormattedValue.ToString.ToLower = pCodigo.ToLower

        If children.Count > 0 Then
            nresult = children.First.Index
            If CBool(nresult = pRow) Then
                nresult = -1
            End If
        End If

        Return nresult
    End Function
    Private Function PosxCodigoe(ByVal CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim boPar As Boolean = True

        With Me.fgProdutos.CurrentRow
            ' Returns True only while the row has no ProdutoNr yet. An empty edit redirects the
            ' focusfound target in the passed XML to the Produtoe column.
            boPar = CBool(.Cells("ProdutoNre").FormattedValue = "")
            If CBool(CurCell.EditedFormattedValue = "") Then
                Elem.@focusfound = "Produtoe"
            End If
        End With
        Return boPar
    End Function
    Private Function PosQtde(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        ' A quantity of zero or less is refused. Otherwise the row is recalculated, and each "-"
        ' row right below gets QtdeIT equal to its own Qtde times the new quantity until the first
        ' non "-" row, after which the totals are redone.
        Dim nqtdeIT As Decimal = CurCell.EditedFormattedValue
        Dim boPar As Boolean = CBool(nqtdeIT > 0)
        If CBool(boPar) Then
            Me.CalcLinhaProd(CurCell.RowIndex)

            With Me.fgProdutos
                For nRow As Integer = CurCell.RowIndex + 1 To .Rows.Count - 1
                    If CBool(Not (.Rows(nRow).Cells("Subestrutura").FormattedValue = "-")) Then Exit For
                    .Rows(nRow).Cells("QtdeIT").Value = .Rows(nRow).Cells("Qtde").Value * nqtdeIT
                    Me.CalcLinhaSub(nRow)
                Next
                Me.CalcEstrutura()
            End With
            Me.clsCtrls.EnabledControls(Me.clsForm.SelectCtrls(Me.Controls, "notify", {"DV"}), False)
        End If
        Return boPar
    End Function
#End Region
#Region "RECURSOS"
    Private Function EscRecurso(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim boRetNext As Boolean
        ' Takes the code chosen in the browse list and, when the lookup accepts it, writes it into
        ' the cell as well.
        Dim ColElem As XElement = XElement.Parse(Me.fgRecursos.Columns("Recurso").HeaderCell.Tag)

        boRetNext = Me.GetRecurso(Me.fgBrowse.CurrentRow.Cells("Recurso").EditedFormattedValue, ColElem)

        If CBool(boRetNext) Then
            CurCell.Value = Me.fgBrowse.CurrentRow.Cells("Recurso").EditedFormattedValue
        End If

        Return boRetNext
    End Function
    Private Function PosRecurso(ByVal CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim boRetNext As Boolean
        boRetNext = Me.GetRecurso(CurCell.EditedFormattedValue, Elem)
        Return boRetNext
    End Function
    Private Function GetRecurso(ByVal SCodigo As String, elem As XElement) As Boolean
        Dim boPar As Boolean = True
        Dim SqlF As String
        Dim SVetor() As String

        ' Same lookup rules as GetCodigoE: no query accepts the code, a duplicate resource in
        ' another row is refused, and the :Recurso: placeholder takes the quoted code. Only the
        ' first result row is copied, and nothing is recalculated here.
        SVetor = Me.clsGetTable.GetFormQuery(Me.Name, elem.@<get>, elem.@getcodigo)

        If CBool(SVetor(0) = "") Then
            Return boPar
        End If

        Dim nLin As Integer = Me.fgRecursos.CurrentRow.Index
        If CBool(Me.FindRowRecurso(SCodigo, nLin) <> -1) Then
            Return Not (boPar)
        End If

        SqlF = Me.clsValue.ReplaceCtrlString(Me.Controls, SVetor(0), SVetor(1), 1, ":")
        SqlF = Regex.Replace(SqlF, ":Recurso:", "'" & Replace(SCodigo, "'", "''") & "'", RegexOptions.IgnoreCase)
        SqlF = Me.clsDGV.ReplaceCellsString(Me.fgRecursos.CurrentRow, SqlF, SVetor(1), 1, ":")
        Dim objTable As DataTable = AUTIOSQL.RetDataTable(SqlF, Nothing, Nothing, 1, False, False)
        boPar = Not (objTable Is Nothing)

        If CBool(boPar) Then
            boPar = objTable.Rows.Count > 0
            If CBool(boPar) Then
                Aplicacao.dtrowTodgrow(objTable.Rows(0), Me.fgRecursos.Rows(nLin))
                Me.clsCtrls.EnabledControls(Me.clsForm.SelectCtrls(Me.Controls, "notify", {"DV"}), False)
            End If
        End If

        Return boPar
    End Function
    Private Function PosxRecurso(ByVal CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim boPar As Boolean = True

        With Me.fgRecursos.CurrentRow
            ' Returns True only while the row has no RecursoNr.
            boPar = CBool(.Cells("RecursoNr").FormattedValue = "")
        End With

        Return boPar
    End Function
    Private Function FindRowRecurso(ByVal pCodigo As String, pRow As Integer) As Integer
        Dim nresult As Integer = -1
        ' Same duplicate search as FindRowCodigo, on the Recurso column.
        Dim children = From row As DataGridViewRow In Me.fgRecursos.Rows _
                        .Cast(Of DataGridViewRow) _
                        .Distinct Where row.Cells("Recurso").FormattedValue.ToString.ToLower = pCodigo.ToLower

        If children.Count > 0 Then
            nresult = children.First.Index
            If CBool(nresult = pRow) Then
                nresult = -1
            End If
        End If

        Return nresult
    End Function
    Private Function PosQtdeR(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim nqtdeR As Decimal
        Decimal.TryParse(CurCell.EditedFormattedValue, nqtdeR)
        Dim dCusto, nCustoT As Decimal
        Dim boPar As Boolean = CBool(nqtdeR > 0)
        Dim Capa As Decimal = 1

        ' Capacidade falls back to 1 when it does not parse. A fixed resource costs quantity times
        ' value divided by capacity, otherwise quantity times value: quantity 2 and value 30 give
        ' 1.00 with capacity 60 when fixed and 60.00 when not. RTotal is rounded to EDec.Unitario
        ' places.
        If Not Double.TryParse(Me.Controls("capacidade").Text.ToString(), Capa) Then Capa = 1

        If CBool(boPar) Then
            dCusto = Me.fgRecursos.CurrentRow.Cells("Valor").FormattedValue
            If Convert.ToBoolean(Me.fgRecursos.CurrentRow.Cells("Fixo").Value) Then
                nCustoT = nqtdeR * (dCusto / Capa)
            Else
                nCustoT = nqtdeR * dCusto
            End If

            Me.fgRecursos.Rows(CurCell.RowIndex).Cells("RTotal").Value = Decimal.Round(nCustoT, EDec.Unitario, MidpointRounding.AwayFromZero)
            Me.CustoRecursos()
            Me.clsCtrls.EnabledControls(Me.clsForm.SelectCtrls(Me.Controls, "notify", {"DV"}), False)
        End If
        Return boPar
    End Function
    Private Sub CustoRecursos()
        Dim nCustoR, nCustoM As Decimal
        ' Production cost is the sum of RTotal over rows with a Recurso code, and PrecoCusto
        ' becomes that sum plus the material cost already in CustoMP.
        Dim children = From row As DataGridViewRow In Me.fgRecursos.Rows _
                        .OfType(Of DataGridViewRow)().ToList Where CBool(Not (row.Cells("Recurso").FormattedValue = ""))

        nCustoR = Aggregate row As DataGridViewRow In children Into Sum(CDec(row.Cells("RTotal").Value))
        Decimal.TryParse(Me.Controls("CustoMP").Text, nCustoM)
        Me.Controls("CustoProducao").Text = FormatNumber(nCustoR, EDec.Unitario)
        Me.Controls("PrecoCusto").Text = FormatNumber(nCustoR + nCustoM, EDec.Unitario)
    End Sub
#End Region
#Region "MOVEFORM"
    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If Me.isMouseDown Then
            Dim mousePos As Point = MousePosition
            ' The stored offset is the negated click point inside the label, so the form follows
            ' the pointer: pressing at (30, 5) with the pointer at screen (500, 300) puts the form
            ' at (470, 295).
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Location = mousePos
        End If
    End Sub
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        Me.mouseOffset = New Point(-e.X, -e.Y)
        Me.isMouseDown = True
    End Sub
    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        Me.isMouseDown = False
    End Sub
#End Region
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' Validation handlers are detached first, so Leave and Validating on the field being
        ' abandoned, or on the grids, do not run while the form closes.
        If TypeOf ActiveControl Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf Me.clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf Me.clsCtrls.TextValidating
        End If
        RemoveHandler Me.fgProdutos.CellValidating, AddressOf Me.clsDGV.CellValidating
        RemoveHandler Me.fgRecursos.CellValidating, AddressOf Me.clsDGV.CellValidating
        Me.Close()
    End Sub
    Private Function SetComps() As Boolean
        Dim boPar As Boolean = False
        ' Setup fails unless the database is reachable and a background image named after the form
        ' exists. The image size fixes the form size: with a 1200×800 client area and an 800×600
        ' image the form is placed at (200, 100), with the close label at the top right and the
        ' caption label filling the space to its left.
        If CheckBDConect() Then
            Dim sSize As Size
            Me.BackgroundImage = Me.clsForm.FormImage(Me.Name & ".png", sSize)
            If CBool(sSize.Width = 0) Then
                Return boPar
            End If
            Me.Location = New Point((mdiRect.Width - sSize.Width) / 2, (mdiRect.Height - sSize.Height) / 2)
            Me.lbClose.Location = New Point(sSize.Width - Me.lbClose.Width - 2, 2)
            Me.lbCaption.Location = New Point(2, 2)
            Me.lbCaption.Size = New Point(Me.lbClose.Left - 2, Me.lbClose.Height)
            Me.Size = sSize
            SetDecimais()

            ' Controls are configured from the form's XML. The browse grid is styled with the
            ' form's font by swapping the shared style font and restoring it afterwards, so other
            ' grids keep the default.
            boPar = Me.clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
            If boPar Then
                Aplicacao.GradeStyle(Me.fgProdutos, "Green")
                Aplicacao.GradeStyle(Me.fgRecursos, "Green")
                Dim FontDefault As Font = AGEClass.DGVBlue.Font
                AGEClass.DGVBlue.Font = Me.Font
                Aplicacao.GradeStyle(Me.fgBrowse, "Green")
                AGEClass.DGVBlue.Font = FontDefault
                Me.InitGrade()
                Me.TTipForm = New ToolTip()
                With Me.TTipForm
                    .AutoPopDelay = 5000
                    .InitialDelay = 1000
                    .ReshowDelay = 500
                    .ShowAlways = True
                    .IsBalloon = True
                End With
                Me.TTipForm.SetToolTip(Me.Controls("Capacidade"), "Capacidade Produtiva por OP")
                Me.TTipForm.SetToolTip(Me.Controls("CicloProd"), "Unidades produzidas por hora (ciclo)")
            End If
        End If

        Return boPar
    End Function
    Private Function PosPVenda(sender As TextBox, elem As XElement) As Boolean
        Dim boPar As Boolean = True

        ' Loads the structure, then warns when this product is set not to have its cost updated
        ' from the structure; a value of 0 shows the warning, anything else clears it.
        boPar = Me.GetEstru()

        If Val(Me.Controls("CustoEstrutura").Text) = 0 Then
            Me.Controls("MSGCustoEstrutura").Text = "ATENÇÃO: Produto configurado para não atualizar custo baseado na estrutura nesta empresa!"
        Else
            Me.Controls("MSGCustoEstrutura").Text = ""
        End If

        Return boPar
    End Function
    Private Function GetEstru() As Boolean
        Dim boExit As Boolean = True

        ' Returns True in every path. Without a configured query nothing is loaded and the grids
        ' are left as they were.
        Dim Elem As XElement = XElement.Parse(Me.fgProdutos.Tag)
        Dim SVetor() As String = Me.clsGetTable.GetFormQuery(Me.Name, Elem.@<get>, Elem.@getcodigo)

        If CBool(SVetor(0) = "") Then
            Return boExit
        End If

        RemoveHandler Me.fgProdutos.CellEnter, AddressOf Me.fgProdutos_CellEnter
        RemoveHandler Me.fgRecursos.CellEnter, AddressOf Me.fgRecursos_CellEnter
        Me.InitGradeRows(Me.fgProdutos, 300, "codigoe")
        Me.InitGradeRows(Me.fgRecursos, 300, "recurso")

        Dim nProduto, nProdutoS As Integer
        nProduto = 0
        nProdutoS = 0

        Dim sqlstr As String = Me.clsValue.ReplaceCtrlString(Me.Controls, SVetor(0), SVetor(1), 1, ":")
        Dim ebDtable As DataTable = AUTIOSQL.RetDataTable(sqlstr, Nothing, Nothing, 1, True, True)

        'Inicializa relação
        With Me.fgProdutos
            ' Saved component rows fill the blank rows from the top. nProdutoS becomes 1 once any
            ' component row exists.
            For Each row As DataRow In ebDtable.Rows
                .Rows(nProduto).Selected = True
                Aplicacao.dtrowTodgrow(row, .Rows(nProduto))
                .Rows(nProduto).Selected = False
                nProduto += 1
                nProdutoS = 1
            Next
        End With
        Me.fgProdutos.Rows(0).Selected = True

        Dim nRec As Integer = 0
        Elem = XElement.Parse(Me.fgRecursos.Tag)
        SVetor = Me.clsGetTable.GetFormQuery(Me.Name, Elem.@<get>, Elem.@getcodigo)

        If CBool(SVetor(0) <> "") Then
            sqlstr = Me.clsValue.ReplaceCtrlString(Me.Controls, SVetor(0), SVetor(1), 1, ":")
            Dim ebDRec As DataTable = AUTIOSQL.RetDataTable(sqlstr, Nothing, Nothing, 1, True, True)

            Dim nRqtde, nRValor, dRTotal, dCustoT As Decimal

            With Me.fgRecursos
                ' Resource totals are recomputed as in PosQtdeR, with capacity defaulting to 1,
                ' and their sum goes into CustoProducao. nProdutoS is always raised when the
                ' resource query runs, so the "DV" controls are enabled even for a product without
                ' components.
                Dim nCap As Decimal = 1
                If Not Double.TryParse(Me.Controls("capacidade").Text.ToString(), nCap) Then nCap = 1
                For Each row As DataRow In ebDRec.Rows
                    .Rows(nRec).Selected = True
                    Aplicacao.dtrowTodgrow(row, .Rows(nRec))
                    nRqtde = row.Item("Qtde")
                    nRValor = row.Item("Valor")
                    Dim bofixo As Boolean = CBool(row.Item("Fixo"))
                    If CBool(bofixo) Then
                        dRTotal = Decimal.Round(nRqtde * (nRValor / nCap), EDec.Unitario, MidpointRounding.AwayFromZero)
                    Else
                        dRTotal = Decimal.Round(nRqtde * nRValor, EDec.Unitario, MidpointRounding.AwayFromZero)
                    End If
                    .Rows(nRec).Cells("RTotal").Value = dRTotal
                    .Rows(nRec).Selected = False
                    nRec += 1
                    nProdutoS = 1
                Next
            End With
            Me.fgRecursos.Rows(0).Selected = True

            'Recalcula custos 
            Dim children = From row As DataGridViewRow In Me.fgRecursos.Rows _
                            .OfType(Of DataGridViewRow)().ToList Where CBool(Not (row.Cells("Recurso").FormattedValue = ""))

            dCustoT = Aggregate row As DataGridViewRow In children Into Sum(CDec(row.Cells("RTotal").Value))
            Me.Controls("CustoProducao").Text = FormatNumber(dCustoT, EDec.Unitario)
            nProdutoS += 1
        End If

        ' Enables the notify "DV" controls and shows CodigoD only when something was loaded; the
        ' totals are then rebuilt from the grid.
        If CBool(nProdutoS > 0) Then
            Me.clsCtrls.EnabledControls(Me.clsForm.SelectCtrls(Me.Controls, "notify", {"DV"}), True)
            Me.Controls("CodigoD").Visible = True
            Me.CalcEstrutura()
        Else
            Me.clsCtrls.EnabledControls(Me.clsForm.SelectCtrls(Me.Controls, "notify", {"DV"}), False)
        End If

        AddHandler Me.fgProdutos.CellEnter, AddressOf Me.fgProdutos_CellEnter
        AddHandler Me.fgRecursos.CellEnter, AddressOf Me.fgRecursos_CellEnter
        Return boExit
    End Function
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' Double-click on the browse list acts like pressing Enter in it.
        Me.clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub
    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus
        ' The browse grid's Tag names the field it serves. When that field is a text box, TxtLost
        ' is attached to its Leave event each time the list gets focus.
        Dim elem As XElement = XElement.Parse(sender.tag)
        If TypeOf Controls(elem.@datafield) Is TextBox Then
            AddHandler Controls(elem.@datafield).Leave, AddressOf Me.clsCtrls.TxtLost
        End If
    End Sub
    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Double-click on the caption centers the form again in the main window's client area.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub
    Private Sub XBrowse()
        Me.clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
    End Sub
    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim boTab As Boolean = False

        ' Tab and Shift+Tab leave the browse list. When the served field is a grid, its editor
        ' gets back the cell's stored value and Mula.key is set to Escape. A plain Tab also
        ' refocuses the editor and sets the -Escape marker that ProcessCmdKey swallows once.
        Select Case e.KeyData
            Case Keys.Tab
                boTab = True
            Case Keys.Tab + Keys.Shift
                boTab = True
        End Select

        If boTab Then
            Dim elemgrid As XElement = XElement.Parse(Me.fgBrowse.Tag)
            If TypeOf Me.Controls(elemgrid.@datafield) Is DataGridView Then
                Dim DGV As DataGridView
                DGV = DirectCast(Me.Controls(elemgrid.@datafield), DataGridView)
                DGV.EditingControl.Text = DGV.CurrentCell.Value
                Mula.key = Keys.Escape
                If CBool(e.KeyData = Keys.Tab) Then
                    DGV.EditingControl.Focus()
                    Mula.key = -Keys.Escape
                End If
            End If
        End If
    End Sub
    Private Sub fgProdutos_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles fgProdutos.CellDoubleClick
        Dim nRow As Integer
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
        With Me.fgProdutos
            ' Double-click on a "+" sub-structure cell. If the next row is already "-", the rows
            ' below are shown or hidden as a group; otherwise the component's own structure is
            ' fetched and inserted below it.
            If CBool(.Columns(e.ColumnIndex).Name.ToLower = "subestrutura") And CBool(.Rows(e.RowIndex).Cells("subestrutura").FormattedValue = "+") Then
                If .Rows.Count - 1 > e.RowIndex + 1 Then
                    If .Rows(e.RowIndex + 1).Cells("SubEstrutura").FormattedValue = "-" Then
                        For nRow = e.RowIndex + 1 To .Rows.Count - 1
                            If CBool(Not (.Rows(nRow).Cells("SubEstrutura").FormattedValue = "-")) Then
                                Exit For
                            Else
                                .Rows(nRow).Visible = Not .Rows(nRow).Visible
                            End If
                        Next
                        Exit Sub
                    End If
                End If
                Dim Elem As XElement = XElement.Parse(Me.fgProdutos.Tag)
                Dim SVetor As String() = Me.clsGetTable.GetFormQuery(Me.Name, Elem.@<get>, Elem.@getcodigo)

                If CBool(SVetor(0) = "") Then
                    Exit Sub
                End If

                RemoveHandler Me.fgProdutos.CellEnter, AddressOf Me.fgProdutos_CellEnter

                ' Fetched rows are tagged "-", carry the clicked row's ProdutoNr so that deleting
                ' the parent also removes them, and have Qtde and QtdeIT multiplied by the
                ' parent's Qtde: parent Qtde 2 and a sub-row Qtde 0.5 give 1. CellEnter stays
                ' detached while rows are inserted.
                Dim sqlstr As String = Me.clsDGV.ReplaceCellsString(.CurrentRow, SVetor(0), SVetor(1), 1, ":")
                Dim ebDtable As DataTable = AUTIOSQL.RetDataTable(sqlstr, Nothing, Nothing, 1, True, True)
                Dim nQtde As Decimal = .Rows(e.RowIndex).Cells("Qtde").FormattedValue
                Dim nItem As Integer = e.RowIndex + 1
                Dim nproduto As Decimal = .CurrentRow.Cells("ProdutoNr").FormattedValue
                For Each row As DataRow In ebDtable.Rows
                    row("ProdutoNr") = nproduto
                    row("SubEstrutura") = "-"
                    row("Qtde") = row("Qtde") * nQtde
                    row("QtdeIT") = row("QtdeIT") * nQtde
                    .Rows.Insert(nItem, 1)
                    Aplicacao.dtrowTodgrow(row, .Rows(nItem))
                    Me.CalcLinhaSub(nItem)
                    nItem += 1
                    nExplosao = 1
                Next
                upProd.Visible = CBool(nExplosao = 0)
                dwProd.Visible = CBool(nExplosao = 0)
                AddHandler Me.fgProdutos.CellEnter, AddressOf Me.fgProdutos_CellEnter
            End If
        End With
    End Sub
    Private Function DeleteForm() As Integer
        Return 0
    End Function
    Private Sub cmdVersao_Click(sender As Object, e As EventArgs) Handles cmdVersao.Click
        If MsgBox("Confirma a geração de Nova Versão.", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.Yes Then
            ' The next version is one above the version stored in Produto. The field takes it and
            ' a save runs; if UPDateForm returns False, the field goes back to the old number, so
            ' 3 becomes 4 on success and stays 3 otherwise.
            Dim SqlStr As String = "Select VersaoNr+1 VersaoNr From Produto Where ProdutoNr=" & Aplicacao.DBNumber(Me.Controls("ProdutoNr").Text)
            Dim objTable As DataTable = AUTIOSQL.RetDataTable(SqlStr, Nothing, Nothing, 0, False, False)
            If Not (objTable Is Nothing) Then
                Dim VersaoAtual As Integer = Val(Me.Controls("VersaoNr").Text)
                Me.Controls("VersaoNr").Text = objTable.Rows(0)("VersaoNr")
                If CBool(Me.UPDateForm = False) Then Me.Controls("VersaoNr").Text = VersaoAtual
            End If
        End If
    End Sub
    Private Sub dwProd_Click(sender As Object, e As EventArgs) Handles dwProd.Click
        With Me.fgProdutos
            Dim nItem As Integer
            Dim nComprim As Integer
            nItem = .CurrentRow.Index
            ' Moving down needs a following row that already has a product. The swap copies the
            ' current row into a temporary row appended at the end, copies the next row into the
            ' current one, copies the temporary row into the next one, then removes the temporary
            ' row.
            If CBool(.Rows.Count - 1 < nItem + 1) Then
                Exit Sub
            End If
            If CBool(.Rows(nItem + 1).Cells("ProdutoNre").FormattedValue = "") Then
                Exit Sub
            End If
            nComprim = .Rows.Count - 1
            Dim Linha, LinhaTemp As DataGridViewRow
            Linha = .Rows(nItem + 1)
            .Rows.Add()
            For Each cell As DataGridViewCell In .CurrentRow.Cells
                .Rows(nComprim + 1).Cells(cell.ColumnIndex).Value = cell.Value
            Next
            For Each cell As DataGridViewCell In .CurrentRow.Cells
                cell.Value = Linha.Cells(cell.ColumnIndex).Value
            Next
            LinhaTemp = .Rows(nComprim + 1)
            For Each cell As DataGridViewCell In Linha.Cells
                cell.Value = LinhaTemp.Cells(cell.ColumnIndex).Value
            Next
            .Rows.Remove(.Rows(nComprim + 1))
            ' The code cell of the row's new position becomes current, and the description is
            ' rebuilt when DescrEstru is 1, because AgrupaNivel depends on row order.
            Me.clsDGV.ActiveCell(Me.fgProdutos, nItem + 1, "codigoe")
            If Val(Me.Controls("DescrEstru").Text) = 1 Then 'se Descrição por Estrutura e nível 1 troca descrição
                Me.Controls("Produto").Text = AgrupaNivel()
            End If
        End With
    End Sub
    Private Sub upProd_Click(sender As Object, e As EventArgs) Handles upProd.Click
        With Me.fgProdutos
            Dim nItem As Integer
            Dim nComprim As Integer
            nItem = .CurrentRow.Index
            ' Same three-copy swap as dwProd_Click, with the previous row; the first row cannot
            ' move up.
            If CBool(nItem = 0) Then
                Exit Sub
            End If

            nComprim = .Rows.Count - 1
            Dim Linha, LinhaTemp As DataGridViewRow
            Linha = .Rows(nItem - 1)
            .Rows.Add()
            For Each cell As DataGridViewCell In .CurrentRow.Cells
                .Rows(nComprim + 1).Cells(cell.ColumnIndex).Value = cell.Value
            Next
            For Each cell As DataGridViewCell In .CurrentRow.Cells
                cell.Value = Linha.Cells(cell.ColumnIndex).Value
            Next
            LinhaTemp = .Rows(nComprim + 1)
            For Each cell As DataGridViewCell In Linha.Cells
                cell.Value = LinhaTemp.Cells(cell.ColumnIndex).Value
            Next
            .Rows.Remove(.Rows(nComprim + 1))
            Me.clsDGV.ActiveCell(Me.fgProdutos, nItem - 1, "codigoe")
            If Val(Me.Controls("DescrEstru").Text) = 1 Then 'se Descrição por Estrutura e nível 1 troca descrição
                Me.Controls("Produto").Text = AgrupaNivel()
            End If
        End With
    End Sub
    Private Sub upRec_Click(sender As Object, e As EventArgs) Handles upRec.Click
        With Me.fgRecursos
            Dim nItem As Integer
            Dim nComprim As Integer
            nItem = .CurrentRow.Index
            ' Same swap for resources. Because Item is renumbered by position on save, the new
            ' order is what gets stored.
            If CBool(nItem = 0) Then
                Exit Sub
            End If
            nComprim = .Rows.Count - 1
            Dim Linha, LinhaTemp As DataGridViewRow
            Linha = .Rows(nItem - 1)
            .Rows.Add()
            For Each cell As DataGridViewCell In .CurrentRow.Cells
                .Rows(nComprim + 1).Cells(cell.ColumnIndex).Value = cell.Value
            Next
            For Each cell As DataGridViewCell In .CurrentRow.Cells
                cell.Value = Linha.Cells(cell.ColumnIndex).Value
            Next
            LinhaTemp = .Rows(nComprim + 1)
            For Each cell As DataGridViewCell In Linha.Cells
                cell.Value = LinhaTemp.Cells(cell.ColumnIndex).Value
            Next
            .Rows.Remove(.Rows(nComprim + 1))
            Me.clsDGV.ActiveCell(Me.fgRecursos, nItem - 1, "recurso")
        End With
    End Sub
    Private Sub dwRec_Click(sender As Object, e As EventArgs) Handles dwRec.Click
        With Me.fgRecursos
            Dim nItem As Integer
            Dim nComprim As Integer
            nItem = .CurrentRow.Index
            ' Moves a resource down only when the next row has RecursoNr, using the same swap.
            If CBool(.Rows.Count - 1 < nItem + 1) Then
                Exit Sub
            End If
            If CBool(.Rows(nItem + 1).Cells("RecursoNr").FormattedValue = "") Then
                Exit Sub
            End If
            nComprim = .Rows.Count - 1
            Dim Linha, LinhaTemp As DataGridViewRow
            Linha = .Rows(nItem + 1)
            .Rows.Add()
            For Each cell As DataGridViewCell In .CurrentRow.Cells
                .Rows(nComprim + 1).Cells(cell.ColumnIndex).Value = cell.Value
            Next
            For Each cell As DataGridViewCell In .CurrentRow.Cells
                cell.Value = Linha.Cells(cell.ColumnIndex).Value
            Next
            LinhaTemp = .Rows(nComprim + 1)
            For Each cell As DataGridViewCell In Linha.Cells
                cell.Value = LinhaTemp.Cells(cell.ColumnIndex).Value
            Next
            .Rows.Remove(.Rows(nComprim + 1))
            Me.clsDGV.ActiveCell(Me.fgRecursos, nItem + 1, "Recurso")
        End With
    End Sub
    Private Sub cmdDuplicar_Click(sender As Object, e As EventArgs) Handles cmdDuplicar.Click
        Dim bopar As Boolean = True
        ' Duplication needs the active control to validate and a target in CodigoD. Version 0 and
        ' ProdutoNr taken from ProdutoNrd make InsertForm write the structure under the target
        ' product, with the Produto update keyed by the controls tagged "DK". The form is cleared
        ' whatever the save returned.
        Dim boNotTable As Boolean = bopar = Not (Me.clsCtrls.VDActiveCtrl(Me.ActiveControl))
        If CBool(boNotTable) Then
            Exit Sub
        End If
        Dim boProdutoD = bopar = (Me.Controls("CodigoD").Text = "")
        If CBool(boProdutoD) Then
            Exit Sub
        End If
        Me.Controls("VersaoNr").Text = 0
        Me.Controls("ProdutoNr").Text = Me.Controls("ProdutoNrd").Text
        Me.InsertForm("DK")
        Me.CancelInput()
    End Sub
    Private Sub fgRecursos_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles fgRecursos.CellContentClick
        With Me.fgRecursos
            Select Case True
                ' A click on the Fixo checkbox copies the shown check state into the cell value,
                ' then reruns PosQtdeR on the row's Qtde cell so RTotal and the production cost
                ' follow the new state.
                Case CBool(e.RowIndex < 0)
                    Exit Sub
                Case CBool(.CurrentCell Is Nothing)
                Case CBool(.CurrentCell.OwningColumn.Name.ToLower = "fixo")
                    Dim dgvrow As DataGridViewRow = .Rows(e.RowIndex)
                    dgvrow.Cells("Fixo").Value = Convert.ToBoolean(dgvrow.Cells("Fixo").EditedFormattedValue)
                    Me.PosQtdeR(dgvrow.Cells("Qtde"), XElement.Parse(Me.fgRecursos.Columns("Qtde").HeaderCell.Tag))
            End Select
        End With
    End Sub
    Private Sub fgRecursos_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgRecursos.PreviewKeyDown
        Select Case e.KeyData
            Case Keys.Space
                ' Space on Fixo runs the same path as a click on the checkbox.
                If CBool(Me.fgRecursos.CurrentCell.OwningColumn.Name.ToLower = "fixo") Then
                    Dim nrow, nCol As Integer
                    nrow = Me.fgRecursos.CurrentRow.Index
                    nCol = Me.fgRecursos.CurrentCell.ColumnIndex
                    Me.fgRecursos_CellContentClick(sender, New DataGridViewCellEventArgs(nCol, nrow))
                End If
            Case Keys.Control + Keys.C 'Atalho que copia
                ' Ctrl+C selects rows from 0 up to the number of filled rows and copies them to
                ' the clipboard, which assumes filled rows sit together at the top; with 3 filled
                ' rows, rows 0 to 2 are copied. The previous current cell and single selection are
                ' then restored.
                If CBool(Not (Me.fgRecursos.Rows(0).Cells("RecursoNr").FormattedValue = "")) Then
                    Dim oldCell As DataGridViewCell
                    oldCell = Me.fgRecursos.CurrentCell
                    Me.fgRecursos.MultiSelect = True
                    Dim children = From row As DataGridViewRow In Me.fgRecursos.Rows _
                       .Cast(Of DataGridViewRow) Where CBool(Not (row.Cells("RecursoNr").FormattedValue = ""))
                    Dim nSelect As Integer = children.Count
                    For iCnt As Integer = 0 To nSelect - 1
                        Me.fgRecursos.Rows(iCnt).Selected = True
                    Next
                    Dim dataObj As DataObject = Me.fgRecursos.GetClipboardContent()
                    Clipboard.SetDataObject(dataObj)
                    Me.fgRecursos.MultiSelect = False
                    Me.fgRecursos.CurrentCell = oldCell
                    Me.fgRecursos.Rows(oldCell.RowIndex).Selected = True
                End If
        End Select
    End Sub
    Private Sub fgProdutos_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgProdutos.PreviewKeyDown
        Select Case e.KeyData
            Case Keys.Control + Keys.C 'Atalho que copia
                ' Same copy as for resources, counting rows by Codigoe.
                If CBool(Not (Me.fgProdutos.Rows(0).Cells("Codigoe").FormattedValue = "")) Then
                    Dim oldCell As DataGridViewCell
                    oldCell = Me.fgProdutos.CurrentCell
                    Me.fgProdutos.MultiSelect = True
                    Dim children = From row As DataGridViewRow In Me.fgProdutos.Rows _
                       .Cast(Of DataGridViewRow) Where CBool(Not (row.Cells("Codigoe").FormattedValue = ""))
                    Dim nSelect As Integer = children.Count
                    For iCnt As Integer = 0 To nSelect - 1
                        Me.fgProdutos.Rows(iCnt).Selected = True
                    Next
                    Dim dataObj As DataObject = Me.fgProdutos.GetClipboardContent()
                    Clipboard.SetDataObject(dataObj)
                    Me.fgProdutos.MultiSelect = False
                    Me.fgProdutos.CurrentCell = oldCell
                    Me.fgProdutos.Rows(Me.fgProdutos.CurrentCell.RowIndex).Selected = True
                End If
        End Select
    End Sub
    Private Sub ClearMsgs(sender As Object, e As EventArgs)
        ' Clears the cost-structure warning only when PVendaNr becomes empty; PosPVenda sets it
        ' again when a number is confirmed.
        If CBool(Me.Controls("PVendaNr").Text = "") Then
            Me.Controls("MSGCustoEstrutura").Text = ""
        End If
    End Sub
End Class
