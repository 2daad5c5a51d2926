' Records a material requisition or return against a production order: header fields and an item
' grid are filled from configured queries, edited with per-cell locking, then written to stock in
' one SQL transaction. Load runs SetComps (form size from the background image, XML-built
' controls, exactly two operation rows, counter series, grid layout), then FormAcessos,
' GetParametros and InitDefault, and any failure in the first two closes the form. The text of the
' Mov control ("-1" or anything else) steers behaviour throughout: visible columns, lot locking,
' the balance basis, decimal places and the lot-duplication button. F5 runs UPDateForm, then
' VDUPDate, then InsertForm, while F3 and a successful save reset everything through CancelInput.
' Mula.key is shared as a flag between ProcessCmdKey, Deactivate and the browse-grid handlers, so
' focus moves by Enter, Tab or F5 skip the deactivation validation.
Imports System.Text.RegularExpressions
Partial Public Class ReqMaterial

    ' Codigo para mover sem border no formulario
    Dim isMouseDown As Boolean = False
    ''' <summary>
    ''' mouseOffset holds the negated click position inside lbCaption. Adding it to the screen mouse
    ''' position while dragging gives the new form location.
    ''' </summary>
    Dim mouseOffset As Point

    ''' <summary>
    ''' First grid row that may hold items. LiberaCelula locks every row above it, VDUPDate tests it
    ''' for the first item, and PosOPNr loads from it. It stays 0 throughout this class.
    ''' </summary>
    Dim nRowItens As Integer = 0
    ''' <summary>
    ''' Row last entered in the grid, set by CellEnter, RowEnter and InitDefault.
    ''' </summary>
    Dim nRowChange As Integer

    Dim ColQtde As Integer

    ''' <summary>
    ''' Colour used to paint the Codigo and Saldo cells of a row whose computed balance goes
    ''' negative in CalcLinha.
    ''' </summary>
    Dim ColorTip As Color = Color.Red
    Dim ColorText As Color = Keyb.BoxText.ColorFore

    ''' <summary>
    ''' Two-slot caches indexed by the defaultvalue attribute in cmdApoio. Each image and XML
    ''' element is loaded at most once per form instance.
    ''' </summary>
    Dim imgApoio(1) As Image
    Dim xeleApoio(1) As XElement

    ''' <summary>
    ''' Counter series read in SetComps. InsertForm uses SerieEstoque to draw the stock occurrence
    ''' number and SerieDoc for the document number.
    ''' </summary>
    Dim SerieEstoque As String = ""
    Dim SerieDoc As String = ""
    ''' <summary>
    ''' Holds the first error message of a save. Each later assignment is guarded by an emptiness
    ''' check, so the earliest failure is the one shown.
    ''' </summary>
    Dim StrErrSql As String = ""

    Dim drAcesso As DataRow
    Dim dtInsumos As DataTable

    Dim clsTables As New AGETables.PopTables
    Dim clsImage As New AGEFileIO.ControlFile
    Dim clsForm As New AGEForms.AGEForm
    Dim clsCtrls As New AGEForms.FormControls
    Dim clsKeyb As New AGEForms.KeyBoard
    Dim clsCellType As New Keyb.DGCellType
    ''' <summary>
    ''' No instance is created here. FormAcessos passes it to GetAcesso and then reads its Ler, and
    ''' the Gravar and Excluir rights are read from it later.
    ''' </summary>
    Dim clsAcesso As Acessocls
    Dim clsRotina As New AGE.QSQL.UserApl
    Dim clsDGV As New AGEGrid.DGV
    Dim clsGetTable As New AGE.AGETables.GetTables
    Dim clsValue As New AGEForms.AGEValue

    ''' <summary>
    ''' Created only in SetComps after the operations query passes, and released in FormClosed.
    ''' </summary>
    Dim TTipForm As ToolTip

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim myCp As System.Windows.Forms.CreateParams = MyBase.CreateParams
            ' With composited painting all child controls are drawn double-buffered together. This
            ' reduces flicker when the grid, VisualFind and labels are moved or brought to front.
            myCp.ExStyle = myCp.ExStyle Or &H2000000  '// turn on WS_EX_COMPOSITED
            Return myCp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' F1 through F9 are consecutive Keys values. A modified key such as Shift+F5 carries high
        ' modifier bits and exceeds F9, so only plain function keys land here. Those TeclasAcao
        ' ignores (F2, F4, F6 to F9) are still swallowed.
        Select Case Not keyData < Keys.F1 AndAlso Not keyData > Keys.F9
            Case True
                TeclasAcao(keyData)
                Return True
        End Select

        ' Back and Delete go straight to the base handling, bypassing the keyboard class, so
        ' editing keys behave normally in every control.
        Select Case keyData
            Case Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select

        Select Case keyData
            Case Keys.Delete
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select

        ' The control is taken from the window handle of the message, and GetType is compared
        ' exactly, so only these concrete control types get special handling.
        Dim Ctrl As Control = Control.FromHandle(msg.HWnd)
        Select Case Ctrl.GetType
            Case GetType(TextBox)
                Dim TBCtrl As TextBox = DirectCast(Ctrl, TextBox)
                Select Case keyData
                    Case Keys.Tab, Keys.Enter
                        ' Multiline text boxes keep Enter and Tab as text. Otherwise focus moves
                        ' forward among tab stops with wrap-around, and the key is consumed.
                        If Not TBCtrl.Multiline Then
                            ' key = Keys.Enter tells ReqMaterial_Deactivate to skip validation while focus
                            ' moves by Enter or Tab.
                            Mula.key = Keys.Enter
                            Ctrl.Parent.SelectNextControl(TBCtrl, True, True, False, True)
                            Return True
                        End If

                    Case Keys.Down
                        ' When browsing is enabled, Down on a text box opens its browse list
                        ' instead of moving the caret.
                        If Keyb.Num.Brw Then
                            clsCtrls.ClickBrowse(TBCtrl, New System.EventArgs)
                            Return True
                        Else
                            Return MyBase.ProcessCmdKey(msg, keyData)
                        End If

                    Case Else
                        ' KeybTxtBox returning True lets the key through to the base handling.
                        ' False swallows it.
                        Return If(clsKeyb.KeybTxtBox(TBCtrl, New KeyEventArgs(keyData)),
                            MyBase.ProcessCmdKey(msg, keyData), True)
                End Select

            Case GetType(DataGridViewTextBoxEditingControl)
                Select Case keyData
                    Case Keys.Enter, Keys.Tab
                        Mula.key = Keys.Enter
                        Dim FG As DataGridView = DirectCast(Ctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        ' Enter and Tab inside a cell editor are routed to CellTabEnter, which
                        ' moves to the next cell. Its result is left in Mula.Sucesso.
                        Mula.Sucesso = clsDGV.CellTabEnter(FG.CurrentCell, New KeyEventArgs(keyData))
                        Return True

                    ' The And is bitwise. Brw True converts to -1 and leaves the F10 value, so
                    ' this case matches F10. Brw False gives 0, and F10 then falls to Case Else.
                    Case CInt(Keys.F10) And Keyb.Num.Brw
                        Dim FG As DataGridView = DirectCast(Ctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        clsDGV.CellBrowse(FG, New KeyEventArgs(keyData))
                        Return True

                    Case Else
                        ' Same rule as for text boxes: KeybTxtBox True means pass the key on.
                        ' Mula.Sucesso keeps the inverted value and decides whether the key is
                        ' consumed.
                        Mula.Sucesso = Not clsKeyb.KeybTxtBox(DirectCast(Ctrl, Windows.Forms.TextBox), New KeyEventArgs(keyData))
                        Return If(Mula.Sucesso = True, True, MyBase.ProcessCmdKey(msg, keyData))
                End Select

            Case GetType(DataGridView)
                Select Case True
                    Case keyData = Keys.Return '13
                        Dim XEle As XElement = XElement.Parse(Ctrl.Tag)
                        ' Only grids tagged notifybw="1" react to Enter on a check-box cell. The
                        ' column's header XML is handed to ExitCell so the cell's exit logic runs
                        ' without leaving it.
                        If XEle.@notifybw = "1" Then
                            If TypeOf (DirectCast(Ctrl, DataGridView).CurrentCell) Is DataGridViewCheckBoxCell Then
                                Dim ColName As String = (DirectCast(Ctrl, DataGridView).CurrentCell).OwningColumn.Name
                                Dim XEleCol As XElement = XElement.Parse(DirectCast(Ctrl, DataGridView).Columns(ColName).HeaderCell.Tag)
                                clsDGV.ExitCell(XEleCol, DirectCast(Ctrl, DataGridView).CurrentCell, False)
                                Return True
                            End If
                        End If

                    ' -27 is set by fgBrowse_PreviewKeyDown when Tab returns focus to the grid
                    ' editor. The next key reaching the grid clears the flag and is swallowed.
                    Case Mula.key = -27
                        Mula.key = 0
                        Return True
                End Select

            Case GetType(CheckBox)
                Select Case keyData
                    Case Keys.Return
                        ' Enter on a check box advances focus like Tab instead of toggling it.
                        Ctrl.Parent.SelectNextControl(Ctrl, True, True, False, True)
                        Return True
                End Select
        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens the default browser on a help search for the form caption, with spaces
                ' turned into plus signs as a query string needs.
                Process.Start("https://help.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))

            Case Keys.F3 'Cancelar Inputação
                CancelInput()

            Case Keys.F5 'Gravar
                ' Saving needs a write right of exactly 1. Mula.key = F5 during validation and
                ' save keeps ReqMaterial_Deactivate from validating again if a message box takes
                ' activation. The flag is reset afterwards either way.
                If clsAcesso.Gravar = 1 Then
                    Mula.key = Tecla
                    If clsCtrls.VDActiveCtrl(ActiveControl) Then
                        UPDateForm()
                    End If
                    Mula.key = 0
                End If

        End Select
    End Sub

    Private Sub ReqMaterial_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetWindowText(tbForms.Rows(0).Item(0), CInt(Handle))
        ' Toolbar buttons are enabled from the user's write and delete rights each time the form
        ' becomes active.
        MenuBotoes(clsAcesso.Gravar, 0, 1, clsAcesso.Excluir, 0, 0)

        SetCurDecimal(1)
    End Sub

    Private Sub ReqMaterial_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If Debugger.IsAttached Then
            ' Developer aid: only under a debugger and for user number -1000 does a double click
            ' write the form name pair into Programador.DDE.
            If EPC.UserNr = -1000 Then
                Programador.DDE.Text = Name & "," & Name & ","
            End If
        End If
    End Sub

    Private Sub ReqMaterial_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Drops the cached queries for this form name before fields are released. The grid event
        ' handlers test clsDGV for Nothing because events can still arrive after this point.
        clsGetTable.DelFormQuery(Name)

        TTipForm = Nothing
        fgBrowse.DataSource = Nothing
        BackgroundImage = Nothing

        drAcesso = Nothing
        clsRotina = Nothing
        clsDGV = Nothing
        dtInsumos = Nothing
        clsTables = Nothing
        clsAcesso = Nothing
        clsImage = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing

        ' The registered window handle is released before the form is disposed.
        ExitForm(Handle.ToInt32)
        MyBase.Dispose()
    End Sub

    Private Sub ReqMaterial_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The form's handle is registered first, so FormClosed can release it even when SetComps
        ' or FormAcessos fail and Close is called.
        tbForms.Rows.Add(Handle)

        If Not SetComps() Then
            Close()
            Exit Sub
        End If

        If Not FormAcessos() Then
            Close()
            Exit Sub
        End If

        ' GetParametros stores the OPSerie default in that control's tag before InitDefault, whose
        ' PreSerie call copies the default into the empty field.
        GetParametros()

        FGrade.BringToFront()
        VisualFind.BringToFront()
        lbCaption.SendToBack()
        cmdDupRow.BringToFront()
        cmdDupRow.BackColor = ColorTranslator.FromHtml("#DFE8EE")

        InitDefault()

        ' One label is created per element of the BorderBlue XML. Their tags carry nullvalue='1',
        ' not the '0' that VDNullValue selects, so required-field checks ignore them.
        Dim XEle As XElement = OForm.Controls.OpenXElement("BorderBlue", PathXML)
        For Each e1 As XElement In XEle.Elements
            Dim LB As New Label
            LB.Name = e1.@Name
            LB.tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"
            With LB
                .Parent = Me
                .BringToFront()
                OForm.Funcs.XEControlsProp(LB, e1, True)
            End With
        Next

        ' Applies the Mov-dependent column settings and, through CancelInput, leaves the form in
        ' its initial empty state.
        EscOperacao(Controls("lbOperacao"), XElement.Parse(Controls("lbOperacao").Tag))
    End Sub

    Private Function FormAcessos() As Boolean
        Dim Acesso As New QSQL.UserApl

        drAcesso = Acesso.GetAcesso(APLcls.APLNr, Name, EPC.UserNr, clsAcesso)

        ' Access needs an access row and a read right above zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    'Retorna True = Celula bloqueada
    Private Function LiberaCelula(nRow As Integer, nCol As Integer) As Boolean
        Dim TF As Boolean = True
        Dim XEle As XElement = XElement.Parse(FGrade.Columns(nCol).HeaderCell.Tag)

        ' The balance label is hidden on every cell entry and shown again only for an unlocked
        ' QtdeMov cell. Example: in an empty row, Codigo is unlocked, but QtdeMov is locked
        ' because ProdutoNr is empty. In a filled row with Mov "-1", nLote carries lock="1" and
        ' stays locked while QtdeMov opens.
        Controls("lSaldo").Visible = False

        ' Returns True for a locked cell. Rows above nRowItens stay locked; an empty row opens only
        ' its Codigo cell, and a row holding a product its columns not tagged lock="1".
        Select Case nRow < nRowItens
            Case True
                'Nada

            Case Else
                Select Case FGrade.Columns(nCol).Name.ToLower = "codigo" And FGrade.Rows(nRow).Cells("Codigo").FormattedValue = ""
                    Case True 'Qdo coluna Codigo é liberada, libera celulas Tag == 1.
                        TF = False

                    Case Else
                        Select Case Not FGrade.Rows(nRow).Cells("ProdutoNr").FormattedValue = "" 'verificacao
                            Case True
                                Select Case XEle.@lock
                                    Case "1"
                                        'Nada

                                    Case Else
                                        TF = False
                                End Select

                            Case Else
                                'Nada
                        End Select
                End Select
        End Select

        'Codigo para frisar contador de saldo para grade
        If Not TF And FGrade.Columns(nCol).Name.ToLower = "qtdemov" Then
            Controls("lSaldo").BringToFront()
            Controls("lSaldo").Visible = True
        End If

        Return TF
    End Function

    Private Sub TFVisualFind(ByVal R As Rectangle, ByVal P As Point, TF As Boolean, ByVal BKColor As Color)
        With VisualFind
            .BackColor = BKColor
            .Height = R.Height - 1
            ' Places the find button flush with the right edge of the cell in form coordinates.
            ' Example: a cell at (100,40) with width 80 in a grid at (10,120), with a 16-wide
            ' button, puts it at (173,160).
            .Location = New Point(R.X + P.X + R.Width - .Width - 1, R.Y + P.Y)
            ' Shown only on unlocked cells and only while browsing is enabled.
            .Visible = Not TF And Keyb.Num.Brw
            .BringToFront()
        End With
    End Sub

    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter
        ' Mono's grid still moves its current cell while FormClosed disposes the form.
        If clsDGV Is Nothing Then Exit Sub
        With FGrade
            clsDGV.CellEnter(sender, e)
            nRowChange = e.RowIndex
            ' Lock state is decided afresh on every entry, because rows are not made read-only as
            ' a whole and the lock rules depend on the row's current contents.
            .CurrentCell.ReadOnly = LiberaCelula(e.RowIndex, e.ColumnIndex)
            TFVisualFind(.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False), .Location, .CurrentCell.ReadOnly, .CurrentRow.DefaultCellStyle.BackColor)
            ElemColTag(.Columns(e.ColumnIndex))
        End With
    End Sub

    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        If clsDGV Is Nothing Then Exit Sub
        clsDGV.CellLeave(sender, e)
        VisualFind.Visible = False
    End Sub

    Private Sub FGrade_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles FGrade.CellMouseClick
        ' Clicking the cell that is already current raises no CellEnter, so the click replays it
        ' to refresh the lock, balance label and find button.
        FGrade_CellEnter(sender, New DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))
    End Sub

    Private Sub FGrade_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles FGrade.DataError
        ' Handling DataError keeps the grid's default error dialog from appearing for values that
        ' do not fit a cell.
        e.Cancel = False
    End Sub

    Private Sub FGrade_KeyDown(sender As Object, e As KeyEventArgs) Handles FGrade.KeyDown
        With FGrade
            Select Case e.KeyCode
                Case Keys.Delete
                    ' Only rows created by FDupRow (RowDup "1") can be deleted. A blank row is
                    ' appended so the grid keeps its row count.
                    If .CurrentRow.Cells("RowDup").FormattedValue = "1" Then
                        .Rows.Remove(.CurrentRow)
                        .Rows.Add()
                    End If
            End Select
        End With
    End Sub

    Private Sub VisualFind_Click(sender As Object, e As EventArgs) Handles VisualFind.Click
        ' Assumes a cell editor is the active control, as it is when the button is visible. It
        ' then runs the same browse as F10.
        Dim FG As DataGridView = DirectCast(ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
        clsDGV.CellBrowse(FG, New KeyEventArgs(Keys.F10))
    End Sub

    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' A double click on the browse list acts as Enter, picking the highlighted row.
        clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Return))
    End Sub

    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus
        Dim XEle As XElement = XElement.Parse(sender.tag)
        ' The datafield attribute names the control the browse list serves. The handler is removed
        ' before being added, so TxtLost is attached exactly once however often the list gains
        ' focus.
        If Controls(XEle.@datafield).GetType Is GetType(TextBox) Then
            RemoveHandler Controls(XEle.@datafield).Leave, AddressOf clsCtrls.TxtLost
            AddHandler Controls(XEle.@datafield).Leave, AddressOf clsCtrls.TxtLost
        End If
    End Sub

    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim clsBlock As Boolean = False
        Select Case e.KeyData
            Case Keys.Tab
                clsBlock = True

            Case Keys.Shift Or Keys.Tab
                clsBlock = True

        End Select
        ' Leaving the list by Tab or Shift+Tab discards the text typed in the grid editor by
        ' restoring the cell value, and marks Escape. Tab also returns focus to the editor and
        ' sets -27, which the next grid key consumes in ProcessCmdKey.
        If clsBlock Then
            Dim XEle As XElement = XElement.Parse(fgBrowse.Tag)
            If Controls(XEle.@datafield).GetType Is GetType(DataGridView) Then
                Dim FGrid As DataGridView = DirectCast(Controls(XEle.@datafield), DataGridView)
                With FGrid
                    .EditingControl.Text = .CurrentCell.Value
                    Mula.key = Keys.Escape
                    If e.KeyData = Keys.Tab Then
                        .EditingControl.Focus()
                        Mula.key = -27
                    End If
                End With
            End If
        End If
    End Sub

    'Return True = Sucesso
    Private Function VDUPDate() As Boolean

        With FGrade
            Select Case True
                ' Select Case True takes the first true case, so checks run in this order:
                ' requisitioner required, unfinished cell edit, no item in the first item row, no
                ' database connection. Only when all pass are OPSerie and the required fields
                ' checked.
                Case DirectCast(Controls("ExRequisitante"), CheckBox).Checked And Controls("ResponsavelNr").Text = ""
                    MessageBox.Show("Ordem de produção exige apontamento do requisitante.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Controls("ResponsavelNr").Focus()
                    Return False

                Case .IsCurrentCellDirty
                    MessageBox.Show("Termine a edição da célula atual e solicite gravação.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    FGrade.EditingControl.Focus()
                    Return False

                ' Only row nRowItens is tested, so an order whose first item row is empty is
                ' refused even if later rows hold items.
                Case .Rows(nRowItens).Cells("ProdutoNr").FormattedValue = "" 'sem itens, cancela gravação
                    MessageBox.Show("Nenhum Item informado.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    FGrade.CurrentCell = Nothing
                    clsDGV.ActiveCell(FGrade, nRowItens, "Codigo")
                    Return False

                Case Not CheckBDConect()
                    Return False

                Case Else
                    PreSerie(Controls("OPSerie"), XElement.Parse(Controls("OPSerie").Tag))
                    Return VDNullValue()

            End Select
        End With
    End Function

    'Return True = Sucesso
    Private Function VDNullValue() As Boolean
        ' TextNullValue picks from the controls tagged nullvalue "0". When the picked control is
        ' hidden or disabled, focus goes to the control named in its focusfound attribute instead.
        Dim CTRLs As IEnumerable(Of Control) = clsForm.SelectTexts(Controls, "nullvalue", {"0"})
        Dim Ctrl As Control = clsCtrls.TextNullValue(CTRLs)
        If Ctrl IsNot Nothing Then
            If Not Ctrl.Visible Or Not Ctrl.Enabled Then
                Dim XEleC As XElement = XElement.Parse(Ctrl.Tag)
                Dim CtrlFound As Control = Controls(XEleC.@focusfound)
                CtrlFound.Focus()
            Else
                Ctrl.Focus()
            End If
            Return False
        End If

        Return True
    End Function

    Private Sub CancelInput()
        ' A pending cell edit is cancelled first, so its text is not committed into the rebuilt
        ' grid.
        If FGrade.IsCurrentCellDirty Then
            FGrade.CancelEdit()
        End If

        Dim CTRLs As IEnumerable(Of Control) = clsForm.SelectControls(Controls, Controls("opSerie").Name, Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(CTRLs)
        ' The loaded order data is dropped, and InitDefault rebuilds the grid with blank rows
        ' before focus returns to the order number.
        dtInsumos = Nothing
        clsCtrls.MCControls(CTRLs)
        InitDefault()
        Controls("OPNr").Focus()
    End Sub

    Private Sub InitDefault()
        ' 200 blank rows. The cell-leave logic is then run for the first item row so the grid
        ' starts in its post-edit state, and the OPSerie default is refilled.
        InitGradeRows(200)
        nRowChange = nRowItens

        GradeCellLeave(FGrade, New DataGridViewCellEventArgs(FGrade.CurrentCell.ColumnIndex, nRowChange))
        PreSerie(Controls("OPSerie"), XElement.Parse(Controls("OPSerie").Tag))

    End Sub

    Private Function SetComps() As Boolean
        Dim TF As Boolean = False

        If CheckBDConect() Then
            Dim sSize As New Size
            BackgroundImage = clsForm.FormImage(Me.Name & ".png", sSize)
            ' A zero width means no background image was found, and the form refuses to open.
            If sSize.Width = 0 Then
                Return TF
            End If

            ' Centres the form in the MDI area. The Double results are rounded to Integer by
            ' banker's rounding, so for example (1000 − 801) / 2 = 99.5 becomes 100.
            Location = New Point((mdiRect.Width - sSize.Width) / 2, (mdiRect.Height - sSize.Height) / 2)
            lbClose.Location = New Point(sSize.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Point(2, 2)
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)

            Size = sSize

            SetDecimais()

            ' Builds the controls from the form's XML. Every Controls("...") lookup by name below
            ' depends on this having succeeded.
            TF = clsCtrls.InitXmlCtrls(Controls, Name, New Size(16, 16), 1)
            If Not TF Then
                Return TF
            End If

            Dim OPN As XElement = XElement.Parse(Controls("lbOperacao").Tag)

            ' GetFormQuery returns the SQL text in element 0 and, in element 1, the field list
            ' used to fill its ":name:" placeholders. Empty SQL fails the load.
            Dim strQuery() As String = clsGetTable.GetFormQuery(Name, OPN.@browse, OPN.@brwcodigo)
            TF = strQuery(0) <> ""
            If Not TF Then
                Return TF
            End If

            ' DTReturn reports success through TF, which the next check reads.
            Dim DTOper As DataTable = clsGetTable.DTReturn(strQuery(0), Nothing, SQLConnect, False, False, TF)
            If Not TF Then
                Return TF
            End If

            ' Exactly two operation rows are required. The first fills the controls tagged
            ' relation "rd".
            Select Case DTOper.Rows.Count = 2
                Case True
                    Dim CTRLs As IEnumerable(Of Control) = clsForm.SelectCtrls(Controls, "relation", {"rd"})
                    clsForm.DROfCtrls(CTRLs, DTOper.Rows(0))

                    Controls("Dia").Text = Now.ToShortDateString

                    GradeStyle(FGrade, "Blue")
                    Dim OldFont As Font = DGVBlue.Font
                    DGVBlue.Font = Font

                    GradeStyle(fgBrowse, "Blue")

                    TTipForm = New ToolTip
                    With TTipForm
                        .AutoPopDelay = 5000
                        .InitialDelay = 1000
                        .ReshowDelay = 500
                        .ShowAlways = True
                        .IsBalloon = True
                    End With

                    TTipForm.SetToolTip(VisualFind, "Também F10")
                    TTipForm.SetToolTip(cmdDupRow, "Duplicar Item")

                    lbCaption.SendToBack()
                    FGrade.BringToFront()

                    Dim Configs As New QSQL.Personal
                    ' The counters row has one column per requested series name. Both the stock
                    ' series and the series named in Contador must be non-null before the grid is
                    ' configured.
                    Dim drSeries As DataRow = Configs.NSeries("Estoque," & Controls("Contador").Text)

                    Select Case IsDBNull(drSeries("Estoque"))
                        Case True
                            MessageBox.Show("Não encontrado Série Estoque", "Menu Tabela/Contadores", MessageBoxButtons.OK)
                            Return False

                        Case Else
                            Select Case IsDBNull(drSeries(Controls("Contador").Text))
                                Case True
                                    MessageBox.Show("Não encontrado Série " & Controls("Contador").Text, "Menu Tabela/Contadores", MessageBoxButtons.OK)
                                    Return False

                                Case Else
                                    SerieEstoque = drSeries("Estoque")
                                    SerieDoc = drSeries(Controls("Contador").Text)

                                    If Not InitGrade() Then
                                        Return False
                                    End If

                            End Select
                    End Select

                    ' Three configuration keys are read. The first two are concatenated into
                    ' tQuery and the third becomes a number in BlockLocal. "00" and 0 are used
                    ' when no row comes back.
                    Dim drCFOP As DataRow = Configs.NPersonal("8200,8300,8600")
                    If drCFOP IsNot Nothing Then
                        Controls("tQuery").Text = CStr((drCFOP("8200")).ToString & drCFOP("8300").ToString)
                        Controls("BlockLocal").Text = Val(drCFOP("8600"))
                    Else
                        Controls("tQuery").Text = "00"
                        Controls("BlockLocal").Text = 0
                    End If

                    Controls("UsuarioNr").Text = EPC.UserNr

                Case Else
                    MsgBox("Verificar existência de Operação 'Requisição' e 'Devolução'.", MsgBoxStyle.Information, "Requisição de Material")
                    Return False
            End Select
        End If
        Return TF
    End Function

    Private Function InitGrade() As Boolean
        Dim clsBlock As Boolean = True
        With FGrade
            ' Clearing first lets XmlDGV rebuild columns on an empty grid. Its result decides
            ' whether SetComps succeeds.
            .Rows.Clear() 'For RECOVERY criação GRADE últ. linha
            ' CellEnter locks or unlocks each cell through LiberaCelula. Rows do not start read-only:
            ' Mono keeps every cell of a read-only row read-only whatever the cell says.
            Dim DGVConfig As New AGEGrid.DGV
            clsBlock = DGVConfig.XmlDGV(FGrade, "grreqmaterial", 1, DataGridViewColumnSortMode.NotSortable, 0)
        End With
        Return clsBlock
    End Function
    Private Sub InitGradeRows(nRows As Integer)
        With FGrade
            ' Hidden during the rebuild so the rows are not painted one by one.
            .Visible = False
            .Rows.Clear()
            .Rows.Add(nRows)
            ' Freezing QtdeMov keeps it and the columns to its left in view while scrolling
            ' sideways.
            .Columns("QtdeMov").Frozen = True
            .ClearSelection()
            .Visible = True
        End With
    End Sub

    Private Sub GetParametros()
        Dim Atualizar As Integer = 0
        Dim iSaldo As Integer = 0

        Dim CtrlProduto As XElement = XElement.Parse(Controls("OPSerie").Tag)
        ' The default series of the production-order counter is written into the OPSerie tag. The
        ' tag is XML text, so it is serialized back after the change for PreSerie to read later.
        CtrlProduto.@defaultvalue = CStr(
            AUTIOSQL.EXECSQL("Select Serie From Contadores Where PVendaNr=0 And Doc='OrdemProducao'", Nothing, "")
            )
        Controls("OPSerie").Tag = CtrlProduto.ToString

    End Sub

    Private Function CallMetodo(ByVal Metodo As String) As Boolean
        Dim TF As Boolean = True
        Try
            ' Finds a non-public instance method by name, ignoring case, and invokes it with no
            ' arguments. Any failure, including a missing method or a non-Boolean result, yields
            ' False.
            Dim metodoObject As Reflection.MethodInfo =
                Me.GetType().GetMethod(Metodo, DirectCast(Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase, Reflection.BindingFlags))
            TF = metodoObject.Invoke(Me, New Object() {})
        Catch ex As Exception
            TF = False
        End Try
        Return TF
    End Function

    Private Function PreSerie(ByVal sender As TextBox, ByVal Elem As XElement) As Boolean
        ' The default series is applied only when the field is empty, so a user's entry survives
        ' VDUPDate and InitDefault.
        If Controls("OPSerie").Text = "" Then
            Controls("OPSerie").Text = Elem.@defaultvalue
        End If

        Return True
    End Function

    Private Function PosQtde(ByVal curCell As DataGridViewCell, ByVal elem As XElement) As Boolean
        Dim TF As Boolean = True
        Dim nRow As Integer = curCell.RowIndex
        Dim qtde As Decimal = 0
        ' Text that is not a number counts as 0.
        Decimal.TryParse(curCell.EditedFormattedValue, qtde)
        Dim dgrow As DataGridViewRow = FGrade.Rows(nRow)

        ' Mov "-1" limits the quantity to the physical stock, otherwise to the requested quantity.
        ' Example: stock 10 and a typed 12 with Mov "-1" returns False without recalculating the
        ' row.
        Select Case Controls("Mov").Text
            Case "-1"
                If qtde > CDec(dgrow.Cells("EstoqueFisico").FormattedValue) Then
                    TF = False
                    Exit Function
                End If
            Case Else
                If qtde > CDec(dgrow.Cells("QtdeReq").FormattedValue) Then
                    TF = False
                    Exit Function
                End If
        End Select

        CalcLinha(nRow)

        dgrow = Nothing

        Return TF
    End Function

    Private Sub clickOperacao(ByVal sender As Control, ByVal elem As XElement)
        clsCtrls.ClickBrowse(sender, New EventArgs)
    End Sub

    Private Sub EscOperacao(ByVal sender As Control, ByVal elem As XElement)
        Dim XEleLote As XElement = XElement.Parse(FGrade.Columns("nLote").HeaderCell.Tag)
        Dim XEleRef As XElement = XElement.Parse(FGrade.Columns("Referencia").HeaderCell.Tag)

        Dim XEleCtrlOp As XElement = XElement.Parse(Controls("OPNr").Tag)

        ' Mov "-1" locks the lot column, and focus after a reference goes to QtdeMov. Otherwise
        ' the lot is editable and receives focus. The tags are parsed copies, so they are written
        ' back as text.
        Select Case Controls("Mov").Text
            Case "-1"
                XEleLote.@lock = "1"
                XEleRef.@focusfound = "QtdeMov"
            Case Else
                XEleLote.@lock = "0"
                XEleRef.@focusfound = "nLote"
        End Select

        FGrade.Columns("nLote").HeaderCell.Tag = XEleLote.ToString
        FGrade.Columns("Referencia").HeaderCell.Tag = XEleRef.ToString

        Controls("OPNr").Tag = XEleCtrlOp.ToString

        ' Changing the operation resets the whole form.
        CancelInput()

    End Sub

    Private Sub GetSaldo(ByVal sender As Label, ByVal elem As XElement)
        Dim dgRow As DataGridViewRow = FGrade.CurrentRow

        If Not dgRow.Cells("QtdeMov").EditedFormattedValue = "" Then
            Dim XEleLote As XElement = XElement.Parse(FGrade.Columns(dgRow.Cells("nLote").ColumnIndex).HeaderCell.Tag)
            Dim Qtd As Decimal = dgRow.Cells("QtdeMov").EditedFormattedValue

            ' GetLote writes the lot's query row into the grid row. The typed quantity is then put
            ' back into the editor so it is the value that stays.
            GetLote(dgRow.Cells("nLote"), XEleLote)

            FGrade.EditingControl.Text = Qtd

            CalcLinha(dgRow.Index)
        Else
            MessageBox.Show("Necessário informar Qtde.", "Leitura de Saldo", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If

        dgRow = Nothing
    End Sub

    Private Function FindLote(SLote As String, nComp As Integer) As Boolean
        Dim TF As Boolean = True
        ' Counts rows with the current row's Codigo and the given lot, and succeeds while the
        ' count is at most nComp. PosnLote allows 1 because the current row already holds the
        ' typed lot. Example: lot "A" on this row and on another row of the same code gives 2, so
        ' it is rejected.
        Return FGrade.Rows.
            Cast(Of DataGridViewRow).
            Where(Function(r) r.Cells("Codigo").FormattedValue = FGrade.CurrentRow.Cells("Codigo").FormattedValue And r.Cells("nLote").EditedFormattedValue = SLote).
            Count() <= nComp
    End Function

    Private Function EscLote(ByVal CurCell As DataGridViewCell, ByVal Elem As XElement) As Boolean
        Dim XEleLote As XElement = XElement.Parse(FGrade.Columns("nLote").HeaderCell.Tag)
        Dim SLote As String = fgBrowse.CurrentRow.Cells("nLote").FormattedValue
        ' A lot picked from the list must not yet appear anywhere for this code (limit 0).
        Dim TF As Boolean = FindLote(SLote, 0)
        If TF Then
            ' The list cell is used for the lookup. The grid cell receives the lot only after the
            ' lookup succeeds.
            TF = GetLote(fgBrowse.CurrentRow.Cells("nLote"), XEleLote)
            If TF Then FGrade.CurrentRow.Cells("nLote").Value = SLote
        End If
        Return TF
    End Function

    Private Function PosnLote(ByVal CurCell As DataGridViewCell, ByVal Elem As XElement) As Boolean
        Dim TF As Boolean = FindLote(CurCell.EditedFormattedValue, 1)

        Dim nRow As Integer = CurCell.RowIndex

        If TF Then
            TF = GetLote(CurCell, Elem)
        End If

        Return TF
    End Function

    Private Function GetLote(ByVal CurCell As DataGridViewCell, ByVal Elem As XElement) As Boolean
        Dim TF As Boolean = True

        ' The lookup query comes from the column tag's get and getcodigo attributes. Empty SQL is
        ' a failure.
        Dim strQuery() As String = clsGetTable.GetFormQuery(Name, Elem.@get, Elem.@getcodigo)

        If strQuery(0) = "" Then
            Return Not TF
        End If

        Dim nRWChange As Integer = FGrade.CurrentRow.Index
        Dim Sinal As Integer = 0

        'Tratando formato de número enviado para constador   
        Dim _SQL As String = clsValue.ReplaceCtrlString(Controls, strQuery(0), strQuery(1), 1, ":")

        ' Numeric columns must parse and are formatted by DBNumber, replacing only the first
        ' placeholder (count 1). Others replace every occurrence with the text quoted and its
        ' quotes doubled, so L'1 becomes 'L''1'. Remaining placeholders are filled from the
        ' current row.
        Select Case Elem.@datatype.ToLower
            Case "decimal", "double", "number", "integer"
                Dim nValor As Decimal
                If Not Decimal.TryParse(CStr(CurCell.EditedFormattedValue), nValor) Then
                    Return Not TF
                End If
                _SQL = Replace(_SQL, ":" & CurCell.OwningColumn.Name & ":", DBNumber(nValor), , 1, CompareMethod.Text)
            Case Else
                _SQL = Replace(_SQL, ":" & CurCell.OwningColumn.Name & ":", "'" & Replace(CStr(CurCell.EditedFormattedValue), "'", "''") & "'", , , CompareMethod.Text)
        End Select

        _SQL = clsDGV.ReplaceCellsString(FGrade.CurrentRow, _SQL, strQuery(1), 1, ":")

        ' A positive sqlSecurity result ends here reporting success without running the query.
        Select Case sqlSecurity(_SQL) > 0
            Case True
                Return TF
        End Select

        Dim clsSql As DataTable = RetDataTable(_SQL, Nothing, Nothing, 0, False, False)

        TF = clsSql IsNot Nothing AndAlso clsSql.Rows.Count > 0
        If TF Then
            ' Only the first result row is copied into the row. Its recalculation uses the index
            ' captured before the lookup.
            dtrowTodgrow(clsSql.Rows(0), FGrade.CurrentRow)
            CalcLinha(nRWChange)
            clsSql.Clear()
            clsSql = Nothing
        End If

        Return TF
    End Function

    Private Sub CalcLinha(ByVal nRow As Integer)
        Dim QtdeComp As Integer = 0
        Dim PesoBComp As Integer = 0
        Dim TotalComp As Integer = 0
        Dim UnitarioComp As Integer = 0

        ' Mov "-1" takes decimal places from SDec, otherwise from EDec.
        Select Case Controls("Mov").Text
            Case "-1"
                QtdeComp = SDec.Qtde
                PesoBComp = SDec.Peso
                TotalComp = SDec.Total
                UnitarioComp = SDec.Unitario
            Case Else
                QtdeComp = EDec.Qtde
                PesoBComp = EDec.Peso
                TotalComp = EDec.Total
                UnitarioComp = EDec.Unitario
        End Select

        Dim nLastRow As Integer = FGrade.Rows.Count - 1

        With FGrade.Rows(nRow)

            Dim Qtde As Decimal = 0
            Dim EstoqueFIsico As Decimal = 0
            Dim PrecoCusto As Decimal = 0
            Dim ConteudoU As Decimal = 0
            Dim FatorConsumo As Decimal = 0
            Dim Calc As Decimal = 0
            Dim Calcx As Decimal = 0

            Decimal.TryParse(.Cells("QtdeMov").EditedFormattedValue, Calc)
            Decimal.TryParse(.Cells("EstoqueFisico").EditedFormattedValue, EstoqueFIsico)
            Decimal.TryParse(.Cells("PrecoCusto").EditedFormattedValue, PrecoCusto)
            Decimal.TryParse(.Cells("ConteudoU").EditedFormattedValue, ConteudoU)
            Decimal.TryParse(.Cells("FatorConsumo").Value, FatorConsumo)
            Decimal.TryParse(.Cells("QtdeReq").Value, Calcx)

            ' Colours and tooltip are reset to normal first, so a row whose balance recovers loses
            ' the red marking.
            .Cells("Codigo").Style.ForeColor = .Cells("Produto").Style.ForeColor
            .Cells("Saldo").Style.ForeColor = .Cells("Produto").Style.ForeColor
            .Cells("Codigo").ToolTipText = ""

            ' Rows with OPEstoque "-" measure the balance against physical stock, others against
            ' the requested quantity. Example: stock 5 and QtdeMov 6 give a balance of -1, painted
            ' red with the tooltip.
            Select Case .Cells("OPEstoque").FormattedValue
                Case "-"
                    .Cells("Saldo").Value = FormatNumber(EstoqueFIsico - Calc, QtdeComp)
                    If EstoqueFIsico - Calc < 0 Then
                        .Cells("Codigo").Style.ForeColor = ColorTip
                        .Cells("Saldo").Style.ForeColor = ColorTip
                        .Cells("Codigo").ToolTipText = "Saldo Insuficiente"
                    End If
                Case Else
                    .Cells("Saldo").Value = FormatNumber(Calcx - Calc, QtdeComp)
                    If Calcx - Calc < 0 Then
                        .Cells("Codigo").Style.ForeColor = ColorTip
                        .Cells("Saldo").Style.ForeColor = ColorTip
                        .Cells("Codigo").ToolTipText = "Saldo Insuficiente"
                    End If
            End Select

            ' Qtde is the moved quantity divided by the consumption factor. CustoTotal is |Qtde ×
            ' PrecoCusto|, rounded to unit places and then formatted to total places. Example:
            ' QtdeMov 6, factor 2 and cost 1.5 give Qtde 3 and cost 4.50.
            Qtde = Calc / FatorConsumo
            Dim TTitem As Decimal = CDec(FormatNumber(Math.Abs(Qtde * PrecoCusto), UnitarioComp))

            .Cells("CustoTotal").Value = FormatNumber(TTitem, TotalComp)
            .Cells("TTPesoBruto").Value = FormatNumber(Math.Abs(CDec(.Cells("PesoBruto").FormattedValue) * Qtde), PesoBComp)

            .Cells("Qtde").Value = Qtde
        End With


    End Sub

    Private Sub RelerEstoque()
        Dim XEleCodigo As XElement = XElement.Parse(FGrade.Columns("Codigo").HeaderCell.Tag)

        ' The stock query comes from the Codigo column's tag. Without one, nothing is reread.
        Dim strQuery() As String = clsGetTable.GetFormQuery(Name, XEleCodigo.@get, XEleCodigo.@getcodigo)
        If strQuery(0) = "" Then Exit Sub

        Dim _SQL As String = clsValue.ReplaceCtrlString(Controls, strQuery(0), strQuery(1), 1, ":")

        'Criando copia de grade em memória
        Dim CopyGradeRows As List(Of DataGridViewRow) = FGrade.Rows.
            Cast(Of DataGridViewRow).
            Where(Function(r) r.Cells("Item").FormattedValue = "0").ToList

        Dim Rw As Integer = 0

        ' fgBrowse serves as a scratch grid with FGrade's columns and header tags, so the copied
        ' rows keep their cells while FGrade is rewritten.
        With fgBrowse
            .Rows.Clear()
            .Columns.Clear()
            For Each DGCol As DataGridViewColumn In FGrade.Columns
                .Columns.Add(DGCol.Name, DGCol.Name)
                .Columns(DGCol.Name).HeaderCell.Tag = DGCol.HeaderCell.Tag
            Next
            For Each r As DataGridViewRow In CopyGradeRows
                fgBrowse.Rows.Add()
                DGCodes.DGRowToDGRow(fgBrowse.Rows(Rw), r)
                Rw += 1
            Next
        End With

        'ESSES LOOPs SERVEM PARA CRIAR NOVAS LINHAS NA GRADE qdo ITEM NECESSITA MAIS LINHAS QDO QUERY DE MATERIAL
        '-----------------------------------------------------------------------------------------------------
        Dim tnRowItens As Integer = 50 'Total de linhas de cada item na grade
        Dim cItems As Integer = tnRowItens
        Dim n As Integer = 0

        Dim nLinhas As Integer
        Dim cRows As Integer

        For Each dgRow As DataGridViewRow In fgBrowse.Rows

            ' Each copied row is queried by its Codigo and nLote. Only the first result row, when
            ' there is one, is written back, from row 0 downwards.
            Dim SQLRow As String = clsDGV.ReplaceCellsString(dgRow, _SQL, "Codigo,nLote", 1, ":")

            ' Each copy is queried by its Codigo and nLote. The grid row is filled from the first
            ' result, the copied values are laid over it, and the row is recalculated.
            Dim DtQuery As DataTable = RetDataTable(SQLRow, Nothing, Nothing, 0, False, False)
            If DtQuery IsNot Nothing Then
                nLinhas = DtQuery.Rows.Count
                tnRowItens += nLinhas

                cRows = n

                If tnRowItens > cItems Then
                    FGrade.Rows.Add(tnRowItens - cItems)
                End If
                If nLinhas > 0 Then Aplicacao.dtrowTodgrow(DtQuery.Rows(0), FGrade.Rows(n))
                DGCodes.DGRowToDGRow(FGrade.Rows(n), dgRow)

                CalcLinha(n)

                n += 1
            End If
        Next


        ' Pads the grid to at least 103 rows. Example: 80 rows gives cItems 79, so 23 rows are
        ' added.
        cItems = FGrade.Rows.Count - 1

        If cItems < 102 Then
            FGrade.Rows.Add(102 - cItems)
        End If


        ' The scratch columns and rows are cleared so fgBrowse is empty for its next browse.
        fgBrowse.Rows.Clear()
        fgBrowse.Columns.Clear()

    End Sub

    Private Function UPDateForm() As Boolean
        Dim TF As Boolean = False

        ' Nothing is written unless every VDUPDate check passes. After a save the issued document
        ' number is shown and the form is reset.
        Select Case VDUPDate()
            Case False
            Case Else
                TF = InsertForm()
        End Select

        If Not TF Then
            Return TF
        End If

        MessageBox.Show("Requisição gravada com o número: " & _
                        Controls("ComprovanteSerie").Text & " " & Controls("ComprovanteNr").Text, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        CancelInput()

        Return TF
    End Function

    Private Function InsertForm() As Boolean
        Cursor.Current = Cursors.WaitCursor

        Dim TF As Boolean
        Dim cod As Integer = 0

        Dim idDoc As String = ""
        Dim idComprovante As String = ""

        Dim Insert As Integer = 0
        Dim Sucess As Boolean = False

        StrErrSql = ""

        ' Header values come from controls tagged insert "MV", item values from grid columns
        ' tagged insert "MI".
        Dim CTRLs As IEnumerable(Of Control) = clsForm.SelectCtrls(Controls, "insert", {"MV"})
        Dim clsCTRLSQL As String() = {"", ""}

        ' Counters, header, items and stock updates share one transaction, and the Using block
        ' disposes it after commit or rollback. Both counters are drawn within it, and a
        ' non-numeric result is an error text that becomes the message.
        Using csqlTrans As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
            idDoc = Contadores(0, "Estoque", SerieEstoque, 1, csqlTrans)
            TF = IsNumeric(idDoc)
            If TF Then
                idComprovante = Contadores(0, Controls("Contador").Text, SerieDoc, 1, csqlTrans)
            End If

            Select Case Not IsNumeric(idDoc)
                Case True
                    StrErrSql = "Contador" & vbCr & idDoc
                Case Else
                    Select Case Not IsNumeric(idComprovante)
                        Case True
                            StrErrSql = "Contador" & vbCr & idComprovante
                        Case Else
                            ' The numbers are put in their controls before ControlsInsert reads
                            ' them, so the header row carries them.
                            Controls("OcorrenciaNr").Text = idDoc
                            Controls("ComprovanteNr").Text = idComprovante
                            Controls("ComprovanteSerie").Text = SerieDoc

                            clsCTRLSQL = clsForm.ControlsInsert(CTRLs, 2)

                            Dim strSQL As String = "Insert Into MVEstoque(" & clsCTRLSQL(0).ToString & ") Values(" & clsCTRLSQL(1).ToString & ")"

                            Insert = moInsertSql(strSQL, csqlTrans, Nothing)

                            Select Case Insert > 0
                                Case True
                                    ' Insert is reset after the header, so the final commit
                                    ' depends on the last item's stock update. With no eligible
                                    ' rows it stays 0 and the save rolls back with the
                                    ' zero-quantity message.
                                    Insert = 0

                                    Dim nr As Integer = 0

                                    Dim ColsDGV As IEnumerable(Of DataGridViewColumn) = clsDGV.SelectCols(FGrade, "insert", {"MI"})

                                    ' Only rows with a product and a QtdeMov above zero are
                                    ' written, numbered as items from 1.
                                    Dim MovRows As List(Of DataGridViewRow) = FGrade.Rows.
                                        Cast(Of DataGridViewRow).
                                        Where(Function(r) Not r.Cells("ProdutoNr").FormattedValue = "" AndAlso CDec(r.Cells("QtdeMov").FormattedValue) > 0).
                                        ToList

                                    Select Case MovRows.Count = 0
                                        Case True
                                            StrErrSql = "Todos os itens estão com quantidade = 0,00. Não será possivel realizar requisição."
                                    End Select

                                    For Each dgRow As DataGridViewRow In MovRows

                                        nr += 1
                                        dgRow.Cells("OcorrenciaNr").Value = idDoc
                                        dgRow.Cells("LocalNr").Value = Controls("LocalNr").Text
                                        dgRow.Cells("Item").Value = nr

                                        Dim Qtd As Decimal = dgRow.Cells("Qtde").Value
                                        Dim QtdSave As Decimal = Qtd
                                        ' The OPEstoque text is prefixed to the quantity as a
                                        ' sign. Example: "-" and 3 give "-3", so the item and the
                                        ' stock update carry -3. Qtde (QtdeMov divided by the
                                        ' factor) is used here, not QtdeMov.
                                        Qtd = dgRow.Cells("OPEstoque").FormattedValue & Qtd

                                        dgRow.Cells("Qtde").Value = Qtd
                                        'Tratando sinal de quantidade insert

                                        strSQL = "Insert Into MVEstoqueItem " & clsDGV.CellSqlIns(dgRow, ColsDGV, 0)

                                        ' The unsigned quantity is restored so the grid shows what
                                        ' the user entered.
                                        dgRow.Cells("Qtde").Value = QtdSave 'Retirando alterações do grid


                                        Insert = moInsertSql(strSQL, csqlTrans, Nothing)

                                        'Atualizando estoque!

                                        Select Case Insert > 0
                                            Case True

                                                strSQL =
                                                    "UPDate Estoque Set EstoqueFisico=EstoqueFisico+" & DBNumber(Qtd) &
                                                    " Where PVendaNr=" & DBNumber(Controls("PvendaNr").Text) &
                                                    " And LocalNr=" & DBNumber(Controls("LocalNr").Text) &
                                                    " And Ano=0" &
                                                    " And ProdutoNr=" & DBNumber(dgRow.Cells("ProdutoNr").FormattedValue) &
                                                    " And nLote='" & Replace(CStr(dgRow.Cells("nLote").FormattedValue), "'", "''") & "'"

                                                Dim blOpEstoq As Boolean = dgRow.Cells("OPEstoque").FormattedValue = "-"
                                                If blOpEstoq Then
                                                    ' For outgoing rows the update matches only when
                                                    ' stock minus the quantity stays at or above zero.
                                                    ' Example: stock 2 and quantity 3 updates no row,
                                                    ' which becomes the insufficient-balance error.
                                                    strSQL = strSQL & " And EstoqueFisico-" & DBNumber(QtdSave) & ">=0.0"
                                                End If

                                                Insert = moInsertSql(strSQL, csqlTrans, Nothing)

                                                If Insert = 0 Then
                                                    Select Case dgRow.Cells("OPEstoque").FormattedValue = "-"
                                                        Case True
                                                            Select Case StrErrSql = ""
                                                                Case True
                                                                    StrErrSql = "Saldo insuficiente do Produto." & vbCr &
                                                                    dgRow.Cells("Codigo").FormattedValue & " " &
                                                                    dgRow.Cells("Produto").FormattedValue
                                                            End Select
                                                        Case Else
                                                            Select Case StrErrSql = ""
                                                                Case True
                                                                    StrErrSql = "Não foi possível atualizar saldo do Produto." & vbCr &
                                                                    dgRow.Cells("Produto").FormattedValue
                                                            End Select
                                                    End Select

                                                    ' The first failing item stops the loop, and the
                                                    ' rollback below undoes everything already written.
                                                    Exit For

                                                End If

                                            Case Else
                                                Select Case StrErrSql = ""
                                                    Case True
                                                        StrErrSql = "Não foi possível inserir Produto." & vbCr & dgRow.Cells("Produto").FormattedValue
                                                End Select
                                                Exit For

                                        End Select
                                    Next

                                Case Else
                                    Controls("OcorrenciaNr").Text = ""
                                    Controls("ComprovanteNr").Text = ""

                                    Select Case StrErrSql = ""
                                        Case True
                                            StrErrSql = "Não foi possível gravar Documento de Estoque."
                                    End Select

                            End Select

                    End Select
            End Select

            TF = Insert > 0
            Select Case TF
                Case True
                    csqlTrans.Commit()
                Case Else
                    csqlTrans.Rollback()

                    Select Case StrErrSql = ""
                        Case True
                            StrErrSql = "Não foi possível gravar Movimentação de Estoque."
                    End Select

                    MessageBox.Show(StrErrSql, Text, MessageBoxButtons.OK, MessageBoxIcon.None)

            End Select

        End Using

        Return TF

    End Function

    Private Function PosOPNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        ' The grid is cleared from the first item row and the duplicate button disabled before the
        ' order's items are loaded.
        ClearDGV(FGrade, nRowItens, 0, 1, -1)

        cmdDupRow.Enabled = False

        Dim XEleGrade As XElement = XElement.Parse(Controls("fGrade").Tag)

        Dim strQuery() As String
        ' Mov "-1" loads with the grid tag's get query and shows physical stock. Otherwise it uses
        ' the browse query and shows the requested quantity.
        If Controls("mov").Text = "-1" Then
            strQuery = clsGetTable.GetFormQuery(Name, XEleGrade.@get, XEleGrade.@getcodigo)
            FGrade.Columns("EstoqueFisico").Visible = True
            FGrade.Columns("QtdeReq").Visible = False
        Else
            strQuery = clsGetTable.GetFormQuery(Name, XEleGrade.@browse, XEleGrade.@brwcodigo)
            FGrade.Columns("EstoqueFisico").Visible = False
            FGrade.Columns("QtdeReq").Visible = True
        End If

        ' Without a configured query there is nothing to load, and the order number is still
        ' accepted.
        If strQuery(0) = "" Then Return True

        'Tratando formato de número enviado para constador   
        Dim _SQL As String = clsValue.ReplaceCtrlString(Controls, strQuery(0), strQuery(1), 1, ":")

        dtInsumos = RetDataTable(_SQL, Nothing, Nothing, 1, True, True)

        If dtInsumos Is Nothing OrElse dtInsumos.Rows.Count = 0 Then
            Return False
        End If

        Dim n As Integer = nRowItens
        Dim ctl As Integer = dtInsumos.Rows.Count - 1

        With FGrade
            Dim tRow As Integer = .Rows.Count - 1
            ' Rows are added when the data has more rows than the grid. Example: 200 rows and 250
            ' data rows add 50.
            If tRow < ctl Then .Rows.Add(ctl - tRow)

            ' The grid edits on enter, so its current cell may hold an editor with the empty text it
            ' had: it is closed before loading, or that text would be committed over the loaded value
            ' when the cell is left. The cell is then locked as its loaded row requires.
            ' The grid's validation clears Mula.key, which the field being validated still needs.
            Dim KeyAnt As Integer = Mula.key
            If .IsCurrentCellInEditMode Then .EndEdit()
            Mula.key = KeyAnt
            For Each dtRow As DataRow In dtInsumos.Rows
                dtrowTodgrow(dtRow, .Rows(n))
                n += 1
            Next
            If .CurrentCell IsNot Nothing Then .CurrentCell.ReadOnly = LiberaCelula(.CurrentCell.RowIndex, .CurrentCell.ColumnIndex)
        End With

        ' Lot duplication is offered only for outgoing requisitions.
        If Controls("Mov").Text = "-1" Then
            cmdDupRow.BringToFront()
            cmdDupRow.Enabled = True
            cmdDupRow.Visible = True
        End If

        Return True
    End Function

    Private Function PosxOPNr(ByVal sender As Windows.Forms.TextBox, ByVal elem As XElement) As Boolean
        ' Clearing the order number resets the whole form.
        CancelInput()

        Return True
    End Function

    Private Function PosDia(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        Select Case True
            ' With an order and its start date present, the requisition date may not precede that
            ' start. Only when this case is not taken is the date checked against today, so the
            ' future-date check is skipped whenever an order with a start date is present.
            Case Controls("OPNr").Text <> "" And Controls("dtInicio").Text <> ""
                Select Case CDate(sender.Text) < CDate(Controls("dtInicio").Text)
                    Case True
                        MessageBox.Show("Data Requisição não pode ser menor que " & Controls("dtInicio").Text & ", data de início da Ordem de Produção!", _
                                        Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return False
                    Case Else
                        'Nada
                End Select

            Case CDate(Controls("Dia").Text) > CDate(Now.ToShortDateString)
                MessageBox.Show("Requisição não deve ser maior do que hoje.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False

            Case Else
                'Nada

        End Select

        Return True

    End Function

    Private Function PosHorario(ByVal sender As TextBox, ByVal elem As XElement)
        Select Case Controls("Mov").Text
            Case "-1"
                'DO NOTHING
            Case Else
                'DO NOTHING
        End Select

        Return True
    End Function

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Double-clicking the caption re-centres the form in the MDI area, using the same rounding
        ' as SetComps.
        Location = New Point((mdiRect.Width - Width) / 2, (mdiRect.Height - Height) / 2)  ' centraliza formulário
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = MousePosition
            ' Example: a click at (30,8) gives the offset (-30,-8), so the mouse at (500,300) puts
            ' the form at (470,292).
            mousePos.Offset(mouseOffset.X, mouseOffset.Y) ' Get the change
            Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    Private Sub FGrade_Scroll(sender As Object, e As ScrollEventArgs) Handles FGrade.Scroll
        ' Scrolling would leave the find button over the wrong cell, so it is hidden until the
        ' next cell entry.
        VisualFind.Visible = False
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        Select Case TypeOf ActiveControl Is TextBox
            Case True
                ' The leave and validating handlers are detached before Close, so closing does not
                ' run the field or cell validation on half-entered data.
                RemoveHandler ActiveControl.Leave, AddressOf clsCtrls.TxtLost
                RemoveHandler ActiveControl.Validating, AddressOf clsCtrls.TextValidating
            Case Else
        End Select

        RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating

        Close()
    End Sub

    Private Sub XBrowse()
        clsCtrls.InitXmlCtrls(Controls, Name, New Size(16, 16), 1)
    End Sub

    Private Sub ReqMaterial_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate

        ' Validation is skipped while focus moves by F5 or Enter (Mula.key), when nothing is
        ' focused, and after FormClosed has released clsCtrls.
        Select Case True
            Case Mula.key = Keys.F5 Or Mula.key = Keys.Enter
                Exit Sub
            Case ActiveControl Is Nothing
                Exit Sub
            Case clsCtrls Is Nothing
                Exit Sub
        End Select

        clsCtrls.VDActiveCtrl(ActiveControl)

    End Sub

    Private Sub FGrade_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.RowEnter
        Dim FGrid As DataGridView = FGrade
        nRowChange = e.RowIndex

        Dim itsDup As Integer = 0
        Integer.TryParse(FGrid.Rows(e.RowIndex).Cells("RowDup").FormattedValue, itsDup)

        ' The duplicate button shows only on rows with a product, OPEstoque "-", and that are not
        ' themselves duplicates. RowDup text that is not a number counts as 0.
        Dim blDat As Boolean = (Not FGrid.Rows(e.RowIndex).Cells("ProdutoNr").FormattedValue = "") And (FGrid.Rows(e.RowIndex).Cells("OPEstoque").FormattedValue = "-")
        If blDat Then
            blDat = itsDup = 0
        End If
        cmdDupRow.BringToFront()
        cmdDupRow.Visible = blDat
        FGrid = Nothing
    End Sub

    Private Function IDupRow() As Boolean
        Dim curRow As DataGridViewRow = FGrade.CurrentRow

        ' Sets the caption of the support form to the current row's code before it opens.
        FApoio.lbCaption.Text = "Duplicar linha produto.: " & curRow.Cells("Codigo").FormattedValue

        curRow = Nothing

        Return True
    End Function

    Private Function FDupRow() As Boolean
        Dim TF As Boolean = True

        Dim SLote As String = FApoio.Controls("nLote").Text
        ' The lot typed in the support form must not yet appear for this code.
        TF = FindLote(SLote, 0)
        If Not TF Then
            MessageBox.Show("Lote já lançado na grade.", Text, MessageBoxButtons.OK)
            Return TF
        End If

        With FGrade

            Dim XEleLote As XElement = XElement.Parse(FGrade.Columns("nLote").HeaderCell.Tag)
            Dim strQuery() As String = clsGetTable.GetFormQuery(Name, XEleLote.@get, XEleLote.@getcodigo)
            If strQuery(0) = "" Then Return Not TF

            ' ":nLote:" is replaced, case-insensitively, by the quoted lot before the other
            ' placeholders are filled, so it is not taken from the current row.
            Dim _SQL As String = Regex.Replace(strQuery(0), ":nLote:", "'" & Replace(SLote, "'", "''") & "'", RegexOptions.IgnoreCase)
            _SQL = clsValue.ReplaceCtrlString(Controls, _SQL, strQuery(1), 1, ":")
            _SQL = clsDGV.ReplaceCellsString(FGrade.CurrentRow, _SQL, strQuery(1), 1, ":")

            Dim DTDupRow As DataTable = clsGetTable.DTReturn(_SQL, Nothing, SQLConnect, False, False, TF)

            If TF Then
                Dim CurRow As Integer = .CurrentRow.Index
                ' InsertCopy copies the row's template, not its values, so the cell values are
                ' copied by the loop. The lot query row, the lot, the quantity and RowDup 1 (which
                ' lets Delete remove the row) are then laid over the copy.
                .Rows.InsertCopy(CurRow, CurRow + 1)

                For Each dgCell As DataGridViewCell In .Rows(CurRow).Cells
                    .Rows(CurRow + 1).Cells(dgCell.ColumnIndex).Value = dgCell.Value
                Next
                dtrowTodgrow(DTDupRow.Rows(0), FGrade.Rows(CurRow + 1))
                .Rows(CurRow + 1).Cells("nLote").Value = FApoio.Controls("nLote").Text
                .Rows(CurRow + 1).Cells("QtdeMov").Value = FApoio.Controls("QtdeMov").Text
                .Rows(CurRow + 1).Cells("RowDup").Value = 1

                CalcLinha(CurRow + 1)
            Else
                MessageBox.Show("Lote não encontrado.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If

        End With

        Return TF

    End Function

    Private Function cmdApoio(ByVal sender As System.Windows.Forms.Control, ByVal elem As System.Xml.Linq.XElement) As Boolean
        Dim TF As Boolean = True
        Dim sSize As Drawing.Size
        ' defaultvalue selects the cache slot, 0 or 1.
        Dim nIndex As Integer = elem.@defaultvalue
        If elem.@prevalidated <> "" Then
            Try
                ' The optional prevalidated attribute names a method run through CallMetodo. A
                ' False result stops before the support form opens, and Exit Function then returns
                ' False.
                TF = CallMetodo(elem.@prevalidated)
            Catch ex As Exception
                TF = False
                Exit Function
            End Try
            If Not TF Then Exit Function
        End If
        ' The image (file named by brwcodigo) and the XML (named by getcodigo) are loaded once per
        ' slot and reused.
        If imgApoio(nIndex) Is Nothing Then imgApoio(nIndex) = clsForm.FormImage(elem.@brwcodigo, sSize)
        If xeleApoio(nIndex) Is Nothing Then xeleApoio(nIndex) = DGCodes.OpenXElement(elem.@getcodigo)
        elem.@tag = xeleApoio(nIndex).ToString
        'Códico to ajuste de mouse cursor absoluto
        Dim strExpressao() As String = elem.@expressao.Split(",")

        Dim coord As Point = sender.PointToScreen(New Point(0, 0))
        ' The expressao offsets are relative to the sender and are turned into screen coordinates.
        ' Example: a sender at screen (400,250) with "10,20" becomes "410,270".
        strExpressao(0) = coord.X + CType(strExpressao(0), Double)
        strExpressao(1) = coord.Y + CType(strExpressao(1), Double)
        elem.@expressao = strExpressao(0) & "," & strExpressao(1)
        ' The support form is opened with this form's handle, the XML, the image and the position,
        ' and is disposed once BackDoor returns.
        FApoio.BackDoor(Handle, elem.@tag, imgApoio(nIndex), elem.@expressao)
        FApoio.Dispose()

        Return TF
    End Function
End Class
