' Loads a CNAB bank return file, matches each returned boleto against the receivables tables and
' posts the financial occurrences in one SQL transaction. The user picks a file (bwArqret),
' CarregaBoletos parses it with the ACBrLib boleto component and fills FGrade, with one row per
' title, coloured by outcome. cmdBaixar then walks the grid and, per row, updates RCTitulos,
' inserts bank movements and adjusts account balances, delegating fee entries to LancarTarifa and
' remaining-balance installments to LancarDiferenca. Key handling, grid cell locking and the
' shared Mula flags tie the XML-driven controls together, and CancelInput resets the form for the
' next file.
Imports Keyb
Imports ACBrLib.Boleto
Imports System.IO
Imports AGE.AGEForms
Imports System.Data.SqlClient
Imports AGE.AGETables
Public Class CNABRetorno
    ''' <summary>
    ''' Set by the caption label's MouseDown and cleared by MouseUp; MouseMove only drags the form
    ''' while it is True.
    ''' </summary>
    Private isMouseDown As Boolean = False
    ''' <summary>
    ''' Negated click point inside the caption label, so adding it to the screen mouse position
    ''' keeps the grab point under the cursor while dragging.
    ''' </summary>
    Private mouseOffset As Point
    ''' <summary>
    ''' Index of the last grid row entered, updated on every FGrade cell enter.
    ''' </summary>
    Dim nRowChange As Integer
    ''' <summary>
    ''' Access row for this user and form, loaded by FormAcessos; a Nothing value makes the form
    ''' close on load.
    ''' </summary>
    Dim drAcesso As DataRow
    Private strDirConf As String                'Diretorio de configuração demonstrativo CNAB
    Private TTForm As ToolTip                   'Objeto controle de informações tooltip para controles
    Private clsTables As New PopTables
    Private clsForm As New AGEForms.AGEForm
    Private clsCtrls As New FormControls          'Objeto com funções de controle e ações do formulário
    Private clsKeyb As New AGEForms.KeyBoard
    Private clsCellType As New Keyb.DGCellType
    Private clsDGV As New AGEGrid.DGV
    Private clsGetTable As New GetTables
    Private clsValue As New AGEForms.AGEValue
    Private clsAcesso As AGEClass.Acessocls
    ''' <summary>
    ''' Colour for a title that is posted, or found already received, when the file is loaded or
    ''' posted.
    ''' </summary>
    Private stBaixado As Color = Color.FromArgb(122, 191, 121)
    ''' <summary>
    ''' Colour for a title the lookup query reports as cancelled; such rows get Pagox 0 and are not
    ''' posted.
    ''' </summary>
    Private stCancelado As Color = Color.FromArgb(255, 153, 153)
    Private stAcordo As Color = Color.FromArgb(255, 153, 255)
    ''' <summary>
    ''' Colour for a boleto number that the lookup query did not find; these rows get Flag 1 and are
    ''' skipped by posting.
    ''' </summary>
    Private stNLocalizado As Color = Color.FromArgb(119, 246, 246)
    ''' <summary>
    ''' Set on the Status cell for occurrences with no financial effect; CarregaBoletos tests it to
    ''' keep such rows out of the paid colouring.
    ''' </summary>
    Private stNFinanceiro As Color = Color.FromArgb(255, 220, 115)
    ''' <summary>
    ''' Colour for fee-debit and write-off occurrences; cmdBaixar looks for it on the Status cell to
    ''' post a standalone fee.
    ''' </summary>
    Private stTarifa As Color = Color.FromArgb(191, 191, 255)
    ''' <summary>
    ''' Payment-method number of the 'Boleto' row, read in SetComps; it is written into every bank
    ''' movement and RCTitulos update and is required to be numeric.
    ''' </summary>
    Private nBoleto As String = ""

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' Starts from the base parameters so the form keeps its normal styles and only gains
            ' the extra extended-style bit.
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim Ctrl As Control
        Select Case True
            ' F1 through F9 are consumed here and never reach the focused control; only F1 and F3
            ' do anything in TeclasAcao.
            Case (keyData >= Keys.F1 And keyData < Keys.F10)
                TeclasAcao(keyData)             'Ações quando pressionas as teclas de funções (F1,F2,F3,...)
                Return True
            Case (keyData = Keys.Back)          'Tratamento de arquivos BMP em combos
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case (keyData = Keys.Delete)        'Deletar textos de controles
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else                           'Teclas específicas de cada controle
                ' Other keys are dispatched by the concrete type of the control that owns the
                ' message window.
                Ctrl = Control.FromHandle(msg.HWnd)
                Select Case Ctrl.GetType
                    Case GetType(TextBox)
                        With CType(Ctrl, TextBox)
                            Select Case keyData
                                Case Keys.Tab, Keys.Enter
                                    ' Multiline boxes keep Tab and Enter for their own text;
                                    ' single-line boxes treat both as "next field", and Mula.key =
                                    ' Enter also makes the Deactivate handler return early.
                                    If Not .Multiline Then
                                        Mula.key = Keys.Enter
                                        Ctrl.Parent.SelectNextControl(Ctrl, True, True, False, True)
                                        Return True
                                    End If
                                Case Keys.Down
                                    ' Down arrow opens the value browse for the text box only
                                    ' while a browse is available (Num.Brw); otherwise the box
                                    ' keeps normal arrow behaviour.
                                    If Num.Brw Then
                                        clsCtrls.ClickBrowse(CType(Ctrl, TextBox), New System.EventArgs)
                                        Return True
                                    Else
                                        Return MyBase.ProcessCmdKey(msg, keyData)
                                    End If
                                Case Else
                                    ' KeybTxtBox decides per key: True lets the default processing
                                    ' run, False means the key was handled and is swallowed.
                                    Dim Ret As Boolean = clsKeyb.KeybTxtBox(CType(Ctrl, TextBox), _
                                                                            New System.Windows.Forms.KeyEventArgs(keyData))
                                    Return If(Ret, MyBase.ProcessCmdKey(msg, keyData), True)
                            End Select
                        End With
                    Case GetType(DataGridViewTextBoxEditingControl)
                        Select Case keyData
                            Case Keys.Tab, Keys.Enter
                                Mula.key = Keys.Enter
                                With CType(Ctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                                    ' Tab and Enter inside a grid cell editor are routed to the
                                    ' grid helper so the cell is committed and the next cell is
                                    ' chosen by its rules, not by the default grid move.
                                    Mula.Sucesso = clsDGV.CellTabEnter(.CurrentCell, _
                                                     New KeyEventArgs(keyData))
                                    Return True
                                End With
                            Case Keys.F10 And Num.Brw
                                clsDGV.CellBrowse(CType(Ctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView, _
                                                  New KeyEventArgs(keyData))
                                Return True
                            Case Else
                                ' The result is inverted into Mula.Sucesso, so a False from
                                ' KeybTxtBox (key handled) makes the function return True and stop
                                ' the key.
                                Mula.Sucesso = Not clsKeyb.KeybTxtBox(CType(Ctrl, TextBox), _
                                                               New KeyEventArgs(keyData))
                                Return IIf(Mula.Sucesso, True, _
                                        MyBase.ProcessCmdKey(msg, keyData))
                        End Select
                    Case GetType(DataGridView)
                        Select Case True
                            Case (keyData = Keys.Enter)
                                ' The grid's Tag holds XML; only grids marked notifybw='1' get the
                                ' checkbox Enter handling below.
                                Dim elem As XElement = XElement.Parse(Ctrl.Tag)
                                If elem.@notifybw = "1" Then
                                    '----------Navegando pelo DataGridView-----------------------------
                                    If TypeOf CType(Ctrl, DataGridView).CurrentCell Is DataGridViewCheckBoxCell Then
                                        ' For a checkbox cell, Enter is handled as leaving the
                                        ' cell, using the XML stored on that column's header tag.
                                        Dim Colum As String = CType(Ctrl, DataGridView).CurrentCell.OwningColumn.Name
                                        Dim elemCol As XElement = XElement.Parse(CType(Ctrl, DataGridView).Columns(Colum).HeaderCell.Tag)
                                        clsDGV.ExitCell(elemCol, CType(Ctrl, DataGridView).CurrentCell, False)
                                        Return True
                                    End If
                                End If
                            ' Mula.key is set to -Keys.Escape (-27) by fgBrowse_PreviewKeyDown
                            ' when Tab moves from the browse list back to the cell editor; that
                            ' one Escape is swallowed here and the flag reset to 0 so later
                            ' Escapes behave normally.
                            Case (Mula.key = -Keys.Escape) 'Bloqueado escape no datagridview, somente no botão
                                Mula.key = 0
                                Return True
                        End Select
                    Case GetType(CheckBox)
                        ' Enter on a checkbox moves focus forward the same way as on single-line
                        ' text boxes.
                        If keyData = Keys.Enter Then
                            Ctrl.Parent.SelectNextControl(Ctrl, True, True, False, True)
                            Return True
                        End If
                End Select
        End Select
        ' Keys not consumed above fall back to the form's default processing.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(ByVal Tecla As System.Windows.Forms.Keys)
        Select Case Tecla
            Case Keys.F1       'Solicitação de Help
                ' F1 opens the support search in the default browser with the form caption as
                ' search term, spaces turned into '+'.
                Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" & _
                              Replace(Me.Text, " ", "+"))
            Case Keys.F3       'Return
                ' F3 abandons the loaded file and clears the form (CancelInput).
                CancelInput()
        End Select
    End Sub

    Private Sub CNABRetorno_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Each time the form becomes active, the first row of tbForms, the menu buttons and the
        ' decimal setting are reapplied.
        SetWindowText(tbForms.Rows(0)(0), Me.Handle)
        MenuBotoes(0, 0, 1, 0, 0, 0)
        SetCurDecimal(1)
    End Sub

    Private Sub CNABRetorno_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        Select Case True
            ' The handler only has early exits; it returns at once when focus left via F5/Enter,
            ' when no control is active, or when the controls helper is gone.
            Case Mula.key = Keys.F5 Or Mula.key = Keys.Enter
                Exit Sub
            Case ActiveControl Is Nothing
                Exit Sub
            Case clsCtrls Is Nothing
                Exit Sub
        End Select

    End Sub

    Private Sub CNABRetorno_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Developer aid: only with a debugger attached, double-clicking the form writes the form
        ' name into the Programador DDE field.
        If Debugger.IsAttached Then
            Programador.DDE.Text = Me.Name & "," & Me.Name & ","
        End If
    End Sub

    Private Sub CNABRetorno_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Removes the queries cached for this form and detaches the browse grid's data source
        ' before the window is released.
        clsGetTable.DelFormQuery(Me.Name)
        fgBrowse.DataSource = Nothing
        ExitForm(Me.Handle)
        Me.BackgroundImage = Nothing
        ExitForm(Me.Handle.ToInt32)
        MyBase.Dispose()
    End Sub

    Private Sub CNABRetorno_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Components must load first (image, controls, grids, required lookups); the access check
        ' runs only if that succeeds, and either failure closes the form.
        If SetComps() = False Then
            Me.Close()
        ElseIf FormAcessos() = False Then
            Me.Close()
        Else
            ' Each element of the BorderBlue XML becomes a label drawn over the form as a border
            ' marker, with properties copied from the element.
            Dim xmlElem As XElement = OForm.Controls.OpenXElement("BorderBlue", ETL.Global.PathXML)     'Bordas dos controles
            For Each elem As XElement In xmlElem.Elements
                Dim LineLabel As New Windows.Forms.Label       'Objeto com line box para marcação de controle
                With LineLabel
                    .Name = elem.@Name
                    ' The tag marks these labels with nullvalue='1', so the required-field check
                    ' in VDNullValue (which selects nullvalue='0') never picks them.
                    .Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"
                    .Parent = Me
                    .BringToFront()
                    OForm.Funcs.XEControlsProp(LineLabel, elem, True)
                End With
            Next
        End If
    End Sub

    Private Function FormAcessos() As Boolean
        Dim clsUApl As New QSQL.UserApl          'Classe de acessos
        ' GetAcesso is passed clsAcesso as well; Ler and, later, Gravar are read from it to allow
        ' opening and posting.
        drAcesso = clsUApl.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        ' The form opens only when an access row exists and the read level is above zero.
        Return IIf(drAcesso Is Nothing = False And clsAcesso.Ler > 0, True, False)
    End Function

    Private Function SetComps() As Boolean
        Dim nRet As Boolean = False                                         'Retorno da função
        ' Nothing is set up without a database connection; the function then returns False and the
        ' load closes the form.
        If CheckBDConect() Then
            Dim szImage As Size
            BackgroundImage = clsForm.FormImage(Me.Name & ".png", szImage)  'Carrega imagem do formulário
            ' A zero-width image means no background for the form, and that also aborts loading.
            If szImage.Width = 0 Then Return nRet                           'Sai sem imagem de fundo do form
            ' Centres the form in the MDI area; for example a 1200-wide area and an 800-wide image
            ' give X = (1200 - 800) / 2 = 200.
            Me.Location = New Point((mdiRect.Width - szImage.Width) / 2, (mdiRect.Height - szImage.Height) / 2)
            ' The close label sits 2 pixels from the top-right corner: with an 800-wide image and
            ' a 20-wide label it goes to X = 800 - 20 - 2 = 778.
            lbClose.Location = New Point(szImage.Width - lbClose.Width - 2, 2)           'Posicao botao Fechar
            lbCaption.Location = New Point(2, 2)                                         'Posicao da legenda do formulário
            ' The caption stretches from X = 2 up to 2 pixels before the close label and matches
            ' its height, so the two don't overlap.
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)                    'Ajuste da label do titulo
            Me.Size = szImage                                               'Dimensionando área do formulário
            SetDecimais()
            nRet = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)    'Inicializando controles do formulário
            If nRet Then
                GradeStyle(FGrade, "Blue")                                  'Setando estilo do DataGridView
                ' DGVBlue's font is swapped only while fgBrowse is styled, so the browse list gets
                ' the form font and DGVBlue keeps its own.
                Dim aFont As Font = DGVBlue.Font                            'Salvando informação original DGVBlue
                DGVBlue.Font = Me.Font                                      'Ajustando DGVBlue para a fonte padrão do formulário
                GradeStyle(fgBrowse, "Blue")                                'Setando estilo de browse - Caption de Busca DGV
                DGVBlue.Font = aFont                                        'Ajustando de volta a fonte original DGVBlue
                ' Builds FGrade's columns from the GRCNABRetorno XML with sorting off, so rows
                ' stay in file order.
                nRet = clsDGV.XmlDGV(FGrade, "GRCNABRetorno", 1, DataGridViewColumnSortMode.NotSortable, 0)     'Inicializando DGV de ordem dos dados
                If nRet Then
                    Dim clsPer As New QSQL.Personal     'Classe de parametros de empresa
                    ' Parameter 4000 holds the start folder for the return-file dialog; a trailing
                    ' backslash is added so a file name can be appended to it.
                    Dim drPer As DataRow = clsPer.NPersonal("4000")
                    If drPer IsNot Nothing Then
                        strDirConf = drPer("4000").ToString
                        If strDirConf <> "" Then
                            If strDirConf.Last <> "\" Then strDirConf += "\"
                        End If
                    Else
                        ' A missing parameter row only warns; loading continues and the dialog
                        ' then starts from an empty folder.
                        MsgBox("Parametros Bancários de Busca, não definido.", vbCritical, "CNAB Retorno")
                    End If
                    ' The bank operation type for 'Depósito' is required, because every posted
                    ' receipt uses it; without it SetComps returns False.
                    OperacaoTP.Text = EXECSQL("Select OperacaoTP From OperacaoBancaria Where Operacao='Depósito'", Nothing, "")
                    If OperacaoTP.Text = "" Then
                        MsgBox("Operação Bancária Depósito não localizada.", vbCritical, "CNAB Retorno")
                        nRet = False
                    End If
                    ' The payment-method number for 'Boleto' must be numeric; it goes into every
                    ' movement and title update.
                    nBoleto = EXECSQL("Select FormaPagtoNr From FormaPagto Where FormaPagto='Boleto'", Nothing, "")
                    If Not IsNumeric(nBoleto) Then
                        MessageBox.Show("Não encontrada Forma Pagamento Boleto.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        nRet = False
                    End If
                    lbCaption.SendToBack()           'Posiciona a legenda no Back
                    FGrade.BringToFront()
                    ' Posting stays off until CarregaBoletos has loaded at least one title.
                    cmdBaixar.Enabled = False
                End If
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        Return nRet
    End Function

    Private Function PosBancoNrb(ByVal sender As TextBox, _
                                 ByVal elem As XElement) As Boolean
        Dim nRet As Boolean = True
        ' Clears the controls selected between ContaBancaria and ArqRet by the notifybw='9'
        ' marker; always returns True.
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "ContaBancaria", "ArqRet", "notifybw", "9"))
        Return nRet
    End Function

    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' A double-click on the browse list is handled exactly like pressing Enter on it.
        clsCtrls.DGVNavKeyDown(sender, New System.Windows.Forms.KeyEventArgs(Keys.Enter))
    End Sub

    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus
        Dim tElm As XElement = XElement.Parse(sender.Tag)                       'Elemento XML do DGVBROWSE
        If TypeOf Me.Controls(tElm.@datafield) Is TextBox Then             'PosTexto será executado
            ' The handler is removed before it is added so that repeated focus on the browse list
            ' never leaves TxtLost subscribed more than once.
            RemoveHandler Me.Controls(tElm.@datafield).Leave, AddressOf clsCtrls.TxtLost
            AddHandler Me.Controls(tElm.@datafield).Leave, AddressOf clsCtrls.TxtLost
        End If
    End Sub

    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim TabTeste As Boolean = False
        Select Case e.KeyData
            Case Keys.Tab                               'Teste para capturar tabulação do browse de valores
                TabTeste = True
            ' Also matches the combined key value of Tab, Shift and Back.
            Case Keys.Tab Or Keys.Shift Or Keys.Back
                TabTeste = True
        End Select
        If TabTeste Then
            Dim elem As XElement = XElement.Parse(fgBrowse.Tag)
            If TypeOf Me.Controls(elem.@datafield) Is DataGridView Then
                Dim DGV As DataGridView = CType(Me.Controls(elem.@datafield), _
                                                DataGridView)
                ' When the browse belongs to a grid, the editor text is reset to the cell's stored
                ' value and the browse is treated as escaped.
                DGV.EditingControl.Text = DGV.CurrentCell.Value             'Setando valor inicial da pesquisa
                Mula.key = Keys.Escape
                If e.KeyData = Keys.Tab Then
                    DGV.EditingControl.Focus()
                    ' On a plain Tab, focus returns to the cell editor and Mula.key becomes -27,
                    ' which ProcessCmdKey swallows once as an Escape.
                    Mula.key = -27
                End If
            End If
        End If
    End Sub

    Private Sub TFVisualFind(ByVal R As Rectangle, P As Point, _
                             TF As Boolean, BKColor As Color)
        With VisualFind
            .BackColor = BKColor
            .Height = R.Height - 1
            ' Places the indicator flush with the cell's right edge, inside the grid: R.X = 100,
            ' R.Width = 80, grid X = 10, indicator width 16 gives X = 100 + 10 + 80 - 16 - 1 =
            ' 173.
            .Location = New Point(R.X + P.X + R.Width - .Width - 1, R.Y + P.Y)
            ' Shown only when the cell is editable (TF False) and a browse is available.
            .Visible = Not TF And Num.Brw
            .BringToFront()
        End With
    End Sub

    ''' <summary>
    ''' Returns the read-only flag for a cell: True (locked) by default, False only for an editable
    ''' Vencimentox cell.
    ''' </summary>
    Private Function LiberaCelula(ByVal nRow As Integer, _
                                  ByVal nCol As Integer) As Boolean
        Dim Ret As Boolean = True
        ' The first two rows always return False here; FGrade_CellEnter never relies on it, since
        ' it locks those rows itself.
        If nRow < 2 Then Return Not Ret
        With FGrade
            ' A cell is unlocked only when cell 1 keeps the same colour as row 0's NossoNum cell,
            ' Saldo shows a value and the column is Vencimentox (compared in lower case).
            If .Rows(nRow).Cells(1).Style.BackColor = FGrade.Rows(0).Cells("NossoNum").Style.BackColor And _
                Not .Rows(nRow).Cells("Saldo").FormattedValue = "" And _
                .Columns(nCol).Name.ToLower = "vencimentox" = True Then
                Ret = False
            Else
            End If
        End With
        Return Ret
    End Function

    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter
        ' Header row events (index -1) are ignored.
        If e.RowIndex < 0 Then Exit Sub
        With FGrade
            clsDGV.CellEnter(sender, e)
            nRowChange = e.RowIndex
            ' Rows 0 and 1 are always read-only; other rows take their lock from LiberaCelula, so
            ' in practice only Vencimentox can be edited.
            .CurrentCell.ReadOnly = IIf(e.RowIndex < 2, True, LiberaCelula(e.RowIndex, e.ColumnIndex))
            ' The indicator takes the row's background colour so it blends with the row it marks.
            TFVisualFind(.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False), _
                         .Location, .CurrentCell.ReadOnly, .CurrentRow.DefaultCellStyle.BackColor)
            ElemColTag(.Columns(e.ColumnIndex))
        End With
    End Sub

    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        clsDGV.CellLeave(CType(sender, DataGridView), e)
        ' The indicator belongs to the cell just left, so it is hidden until the next CellEnter
        ' places it again.
        VisualFind.Visible = False
    End Sub

    Private Sub FGrade_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles FGrade.CellMouseClick
        ' Clicking the cell that is already current raises no CellEnter, so the same lock and
        ' indicator logic is rerun here.
        FGrade_CellEnter(sender, New DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))
    End Sub

    Private Sub FGrade_DoubleClick(sender As Object, e As EventArgs) Handles FGrade.DoubleClick
        ' Developer aid: only for user number -1000, the grid and form names are written into the
        ' DDE field.
        If EPC.UserNr = -1000 Then
            Programador.DDE.Text = "datagridview," & FGrade.Name & "," & Me.Name
        End If
    End Sub

    Private Function CancelInput() As Integer
        Dim nRet As Integer = 1
        ' A pending cell edit is cancelled first so the edited value is dropped rather than
        ' committed while the rows are cleared.
        If FGrade.IsCurrentCellDirty Then                       'Cell ativa esta sendo editada
            FGrade.CancelEdit()
        End If
        Dim Ctrls As IEnumerable(Of Control)
        ' Selects the controls from ArqRet to the last control index that carry the notify '~'
        ' marker, then clears them and resets their state.
        Ctrls = clsForm.SelectControls(Me.Controls, Me.Controls("ArqRet").Name, Controls.Count - 1, "notify", "~")
        clsCtrls.ClearCtrls(Ctrls)
        clsCtrls.MCControls(Ctrls)
        FGrade.Rows.Clear()
        FGrade.ClearSelection()
        cmdBaixar.Enabled = False
        Me.Controls("ArqRet").Focus()
        ' Always returns 1.
        Return nRet
    End Function

    Private Function VDNullValue() As Boolean
        Dim nRet As Boolean = True
        Dim Ctrls As IEnumerable(Of Control)
        Dim TheCtrl As Control
        ' Looks at text controls marked nullvalue='0', that is, fields that need a value.
        Ctrls = clsForm.SelectTexts(Me.Controls, "nullvalue", "0")
        TheCtrl = clsCtrls.TextNullValue(Ctrls)
        ' When TextNullValue returns a control, focus goes to it, or to the control named in its
        ' focusfound attribute if it is hidden or disabled, and False is returned.
        If Not TheCtrl Is Nothing Then
            If Not TheCtrl.Visible Or Not TheCtrl.Enabled Then
                Dim elem As XElement = XElement.Parse(TheCtrl.Tag)
                Me.Controls(elem.@focusfound).Focus()
            Else
                TheCtrl.Focus()
            End If
            nRet = False
        End If
        Return nRet
    End Function

    Private Sub CarregaBoletos()
        Dim strQuery As String, strQ As String
        Dim aArrQuery As String()                                           'Array com as Querys
        Dim strNBoleto As String                                            'Numero Boleto

        ' The lookup query template for a single boleto; its :BancoContaNr:, :ContaBancaria:,
        ' :NossoNumero: and :Vencimento: placeholders are filled per title below.
        aArrQuery = clsGetTable.GetFormQuery(Me.Name, "CNABRetorno", "ACNossoNumero")     'Pegando a query de seleção deste formulário

        Me.Controls("Notas").Text = ""
        ' With no template nothing can be matched, so loading stops before the file is read.
        If aArrQuery(0) = "" Then                                               'Não encontrou query
            MessageBox.Show("Parametro de pesquisa não localizado, entre em contato com o suporte!", "Retorno CNAB", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Controls("ArqRet").Focus()
            Exit Sub
        End If
        ' A fresh in-memory ACBrBoleto is created for each file; a previous instance is closed and
        ' disposed first so its parsed list doesn't carry over.
        If ACBoleto Is Nothing Then
            ACBoleto = New ACBrLib.Boleto.ACBrBoleto("[Memory]", "")              'Criando objeto de boleto
        Else
            ACBoleto.Close()
            ACBoleto.Dispose()
            ACBoleto = New ACBrLib.Boleto.ACBrBoleto("[Memory]", "")              'Criando objeto de boleto
        End If
        ' Makes the return reader also take the assignor data, which supplies the bank, account
        ' and CNPJ used below to identify the account.
        ACBoleto.Config.Diretorio.LeCedenteRetorno() = True                 'Alterando propriedade que lista o diretorio para leitura Retorno Cnab com dados do cedente
        Dim nRet As RetornoBoleto = New RetornoBoleto()
        Try
            ' Parses the chosen file from the folder in DirArqRet; a parse error closes the
            ' component, shows the message and leaves the grid untouched.
            nRet = ACBoleto.ObterRetorno(DirArqRet.Text, Me.Controls("ArqRet").Text)
        Catch ex As Exception
            ACBoleto.Close()
            ACBoleto.Dispose()
            MsgBox(ex.Message, Microsoft.VisualBasic.MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End Try
        Me.Controls("BancoNr").Text = nRet.Banco.Numero
        ' When the file carries no account number, the account is looked up by bank number and
        ' assignor CNPJ with '.', '-' and '/' stripped.
        If nRet.Conta.Numero Is Nothing Then
            Dim dt As New DataTable
            dt = RetDataTable("Select ContaBancaria from BancoConta where banconr=" & DBNumber(nRet.Banco.Numero) & " and CNPJCedente='" & nRet.Cedente.CNPJCPF.Replace(".", "").Replace("-", "").Replace("/", "").Replace("'", "''") & "'", Nothing, Nothing, 0, False, False) 'Posiciona no banco
            ' More than one matching account is treated as not found, and loading stops.
            If dt Is Nothing OrElse dt.Rows.Count > 1 Then
                MessageBox.Show("Não foi possível localizar uma conta bancária para essa operação", "Retorno CNAB", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                ' Leading zeros are removed, e.g. "0012345" becomes "12345", matching the account
                ' code format.
                Me.Controls("ContaBancaria").Text = dt.Rows(0)("ContaBancaria").TrimStart("0")
            End If
        Else
            Me.Controls("ContaBancaria").Text = nRet.Conta.Numero.TrimStart("0")
        End If

        Select Case Me.Controls("BancoNr").Text
            ' For bank number 21 the assignor code is taken from the account number instead of the
            ' code the file reports.
            Case "21"
                Me.Controls("CDCedente").Text = Me.Controls("ContaBancaria").Text
            Case Else
                Me.Controls("CDCedente").Text = nRet.Cedente.CodigoCedente
        End Select
        ' The bank and then the account must both resolve through their XML lookups before any
        ' title is listed.
        If clsCtrls.TextGetCodigo(Me.Controls("BancoNr"), XElement.Parse(Me.Controls("BancoNr").Tag)) Then
            If clsCtrls.TextGetCodigo(Me.Controls("ContaBancaria"), XElement.Parse(Me.Controls("ContaBancaria").Tag)) Then
                'Preenchendo Grid com boletos
                Dim ncurr As Integer = 0, nlan As Integer = 0, nTitulos As Integer = 0
                With FGrade
                    ' ncurr is the grid row being filled and nTitulos the count shown in qTitulos;
                    ' they move together and skip titles with an empty number.
                    .Rows.Clear()
                    For Each elem As RetornoTitulo In nRet.Titulos
                        ' Leading zeros are removed from the boleto number before it is used as
                        ' the lookup key.
                        strNBoleto = elem.NossoNumero.TrimStart("0")

                        Select Case Val(Me.Controls("BancoNr").Text)
                            Case 341                                        'No caso buscando nosso numero com inclusao de DAC
                                ' For bank number 341 the last character (the check digit, per the
                                ' line comment) is also dropped: "000012345" becomes "12345", then
                                ' "1234".
                                If strNBoleto <> "" Then strNBoleto = strNBoleto.Substring(0, strNBoleto.Length - 1)
                            Case Else
                        End Select
                        If strNBoleto <> "" Then
                            .Rows.Add(1)                                                            'Incluindo linha
                            strQuery = aArrQuery(0)
                            ' Each title gets its own copy of the template, with the account code
                            ' quoted and single quotes doubled.
                            strQ = Replace(strQuery, ":BancoContaNr:", DBNumber(Me.Controls("BancoContaNr").Text), 1, -1, CompareMethod.Text)
                            strQ = Replace(strQ, ":ContaBancaria:", "'" & Me.Controls("ContaBancaria").Text.Replace("'", "''") & "'", 1, -1, CompareMethod.Text)
                            strQ = Replace(strQ, ":NossoNumero:", DBNumber(strNBoleto), 1, -1, CompareMethod.Text)
                            ' The occurrence date is the receipt date; it also fills :Vencimento:,
                            ' and getdate() is used when the date cell shows nothing.
                            .Rows(ncurr).Cells("RecebidoEm").Value = elem.DataOcorrencia
                            If .Rows(ncurr).Cells("RecebidoEm").EditedFormattedValue <> "" Then
                                strQ = Replace(strQ, ":Vencimento:", clsValue.SelectValue("date", .Rows(ncurr).Cells("RecebidoEm").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                            Else
                                strQ = Replace(strQ, ":Vencimento:", "getdate()", 1, -1, CompareMethod.Text)
                            End If
                            Dim dt As New DataTable
                            dt = RetDataTable(strQ, Nothing, Nothing, 0, False, False)
                            ' Mula.validar is read and cleared right after the query; any text in
                            ' it stops the loop with a message naming the boleto.
                            Mula.var = Mula.validar
                            Mula.validar = ""
                            If Mula.var <> "" Then
                                MessageBox.Show("Não foi possível ler Boleto: " & strNBoleto & vbCr & "Erro -: " & vbCr & Mula.var, "Retorno CNAB", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Exit For
                            End If
                            ' An empty result means the boleto is unknown: the row is coloured as
                            ' not found and Flag 1 keeps it out of posting.
                            If dt Is Nothing Then
                                nlan = 0
                                .Rows(ncurr).Cells(1).Style.BackColor = stNLocalizado
                                .Rows(ncurr).Cells("Flag").Value = 1
                                .Rows(ncurr).Cells("Titulo").Value = elem.NumeroDocumento
                                .Rows(ncurr).Cells("ValorRecebido").Value = FormataDados(elem.ValorRecebido, "#,##0.00", "double", 0)
                                .Rows(ncurr).Cells("Colaborador").Value = elem.Sacado.Nome
                                .Rows(ncurr).Cells("Ocorrencias").Value = elem.DescricaoTipoOcorrencia
                                'Campos de controle
                                .Rows(ncurr).Cells("Pagox").Value = 0
                            Else
                                nlan = 1
                                .Rows(ncurr).Cells("NossoNum").Value = strNBoleto
                                .Rows(ncurr).Cells("Titulo").Value = dt.Rows(0)("Titulo")
                                .Rows(ncurr).Cells("Colaborador").Value = dt.Rows(0)("Colaborador")
                                .Rows(ncurr).Cells("Vencimento").Value = dt.Rows(0)("Vencimento")   'Preenchendo vencimento do arquivo para grade
                                .Rows(ncurr).Cells("Valor").Value = FormataDados(dt.Rows(0)("Valor"), "#,##0.00", "double", 0)
                                .Rows(ncurr).Cells("ValorReceber").Value = FormataDados(dt.Rows(0)("ValorReceber"), "#,##0.00", "double", 0)
                                .Rows(ncurr).Cells("vTaxa").Value = FormataDados(elem.ValorDespesaCobranca, "#,##0.00", "double", 0)
                                .Rows(ncurr).Cells("Vencimentox").Value = ""
                                .Rows(ncurr).Cells("ReceberNr").Value = dt.Rows(0)("ReceberNr")
                                .Rows(ncurr).Cells("Parcela").Value = dt.Rows(0)("Parcela")
                                .Rows(ncurr).Cells("Msg").Value = ""
                                .Rows(ncurr).Cells("Notas").Value = dt.Rows(0)("complemento")
                                .Rows(ncurr).Cells("PVendaNr").Value = dt.Rows(0)("PVendaNr")
                                .Rows(ncurr).Cells("PVenda").Value = dt.Rows(0)("PVenda")
                                .Rows(ncurr).Cells("Ocorrencias").Value = elem.DescricaoTipoOcorrencia
                                .Rows(ncurr).Cells("ArqRet").Value = dt.Rows(0)("ArqRet")
                                .Rows(ncurr).Cells("vMulta").Value = elem.ValorMoraJuros
                                .Rows(ncurr).Cells("vDesconto").Value = elem.ValorDesconto
                                .Rows(ncurr).Cells("RecebidoEmx").Value = dt.Rows(0)("RecebidoEmx")
                                ' The occurrence code decides whether the row posts money (Pagox
                                ' 1) and which colour it gets.
                                Select Case elem.CodTipoOcorrencia
                                    Case "toRetornoLiquidado"
                                        ' The credit date is the later of credit and occurrence
                                        ' dates, so a file with no future credit date falls back
                                        ' to the occurrence.
                                        If elem.DataCredito > elem.DataOcorrencia Then
                                            .Rows(ncurr).Cells("DataCredito").Value = elem.DataCredito
                                        Else
                                            .Rows(ncurr).Cells("DataCredito").Value = elem.DataOcorrencia
                                        End If
                                        .Rows(ncurr).Cells("Pagox").Value = 1                               'Flag de liquidação, para geração de tarifa quando não paga tarifa
                                        Select Case Me.Controls("BancoNr").Text
                                            Case "341"
                                                ' For bank number 341 the collection fee is added
                                                ' back, so the received value is the gross amount:
                                                ' 98.50 received plus 1.50 fee gives 100.00.
                                                .Rows(ncurr).Cells("ValorRecebido").Value = FormataDados(elem.ValorRecebido + elem.ValorDespesaCobranca, "#,##0.00", "double", 0)
                                            Case Else
                                                .Rows(ncurr).Cells("ValorRecebido").Value = FormataDados(elem.ValorRecebido, "#,##0.00", "double", 0)
                                        End Select
                                    Case "toRetornoDebitoTarifas"   'Debito de tarifas Em Cada Uma das Instituições Financeira De Acordo Com o Contrato 
                                        If elem.DataCredito > elem.DataOcorrencia Then
                                            .Rows(ncurr).Cells("DataCredito").Value = elem.DataCredito
                                        Else
                                            .Rows(ncurr).Cells("DataCredito").Value = elem.DataOcorrencia
                                        End If
                                        .Rows(ncurr).Cells("Pagox").Value = 1                               'Flag de liquidação, para geração de tarifa quando não paga tarifa
                                        .Rows(ncurr).Cells(1).Style.BackColor = stTarifa                    'Tarifa
                                        ' Fee-debit rows carry no receipt; only the vTaxa fee is
                                        ' posted for them, through LancarTarifa.
                                        .Rows(ncurr).Cells("ValorRecebido").Value = "0,00"
                                        .Rows(ncurr).Cells("Valor").Value = "0,00"
                                        .Rows(ncurr).Cells("ValorReceber").Value = "0,00"
                                    Case "toRetornoBaixado"
                                        If elem.DataCredito > elem.DataOcorrencia Then
                                            .Rows(ncurr).Cells("DataCredito").Value = elem.DataCredito
                                        Else
                                            .Rows(ncurr).Cells("DataCredito").Value = elem.DataOcorrencia
                                        End If
                                        .Rows(ncurr).Cells("Pagox").Value = 1                               'Flag de liquidação, para geração de tarifa quando não paga tarifa
                                        .Rows(ncurr).Cells(1).Style.BackColor = stTarifa                    'Tarifa
                                        ' Written-off rows are handled like fee debits: zero
                                        ' amounts and the fee colour.
                                        .Rows(ncurr).Cells("ValorRecebido").Value = "0,00"
                                        .Rows(ncurr).Cells("Valor").Value = "0,00"
                                        .Rows(ncurr).Cells("ValorReceber").Value = "0,00"
                                    Case Else
                                        .Rows(ncurr).Cells("Pagox").Value = 0
                                        ' Other occurrences have no financial effect: Pagox 0 and
                                        ' the Status marker keep them out of the payment colouring
                                        ' and of the money postings.
                                        .Rows(ncurr).Cells("Status").Style.BackColor = stNFinanceiro        'Demais instruções, operação sem baixa financeira, nao flaguear anteriormente
                                End Select
                                ' A receipt date already stored on the title (RecebidoEmx) marks
                                ' the row as already received.
                                If .Rows(ncurr).Cells("RecebidoEmx").EditedFormattedValue <> "" And _
                           .Rows(ncurr).Cells("Status").Style.BackColor <> stNFinanceiro Then
                                    .Rows(ncurr).Cells(1).Style.BackColor = stBaixado
                                ElseIf .Rows(ncurr).Cells("Pagox").Value = 0 And _
                                       .Rows(ncurr).Cells("Status").Style.BackColor <> stNFinanceiro Then
                                    Dim aSql As String = "Select OPBancariaNr From BancoMV Where BancoContaNr=" & DBNumber(Me.Controls("BancoContaNr").Text) & " And FormaPagtoNr=" & Val(nBoleto) & " And FormaPagtoDoc='" & strNBoleto.Replace("'", "''") & "'" 'Posiciona no banco
                                    Dim dt1 As DataTable = RetDataTable(aSql, Nothing, Nothing, 0, False, False)
                                    If Not dt1 Is Nothing Then
                                        .Rows(ncurr).Cells(1).Style.BackColor = stBaixado
                                        dt1.Dispose()
                                        dt1 = Nothing
                                    End If
                                    aSql = ""
                                End If
                                ' Only titles the query reports as not cancelled get Flag 0, which
                                ' cmdBaixar requires; cancelled ones are also forced to Pagox 0.
                                If dt.Rows(0)("Cancelado") = 0 Then
                                    .Rows(ncurr).Cells("Flag").Value = 0
                                Else
                                    .Rows(ncurr).Cells(1).Style.BackColor = stCancelado
                                    .Rows(ncurr).Cells("Pagox").Value = 0
                                End If
                            End If
                            .Rows(ncurr).Cells("NossoNum").Value = strNBoleto
                            nTitulos += 1
                            ncurr += 1
                        End If
                    Next
                    ' After filling, the cursor goes to the Titulo column of the first row.
                    .CurrentCell = FGrade(.Columns("Titulo").Index, 0)
                End With
                Me.Controls("qTitulos").Text = nTitulos
                ' Posting is enabled only with write permission and at least one listed title.
                cmdBaixar.Enabled = clsAcesso.Gravar And nTitulos > 0
                ' The parsed titles are cleared from the component once they have been copied into
                ' the grid.
                ACBoleto.LimparLista()
            Else
                MessageBox.Show("Não foi possível localizar conta " & nRet.Conta.Numero & " ou código cedente " & nRet.Cedente.CodigoCedente & " informados no arquivo.", "Retorno CNAB", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Else
            MessageBox.Show("Não foi possível localizar banco " & nRet.Banco.Numero & " informado no arquivo.", "Retorno CNAB", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Function bwArqret(ByVal sender As TextBox, _
                            ByVal elem As XElement) As Boolean
        Dim nRet As Boolean = True
        Dim strArq As String
        ' The first search starts in the company's bank-file folder (Personal 4000), later ones
        ' in the folder of the last file.
        strArq = DialogFile("Localizar Arquivo Retorno.", IIf(DirArqRet.Text <> "", DirArqRet.Text, strDirConf), "F", "*.ret,*.txt|*.ret,*.txt", "*.ret;*.txt")
        ' A cancelled dialog leaves an empty file name and the previous grid contents as they
        ' were.
        If strArq <> "" Then
            Dim fil As New FileInfo(strArq)
            Me.Controls("ArqRet").Text = fil.Name
            ' The folder keeps a trailing backslash; it is the folder CarregaBoletos reads from
            ' and where the next dialog starts.
            DirArqRet.Text = fil.Directory.ToString & "\"
            ' The Tag keeps the control's XML, which validation reads when the form closes, so the
            ' folder is not copied into it.
            CarregaBoletos()
        Else
            Me.Controls("ArqRet").Text = ""
        End If
        Return nRet
    End Function

    Private Sub cmdBaixar_ClickButtonArea(Sender As Object, e As MouseEventArgs) Handles cmdBaixar.ClickButtonArea

        ' Without a database connection posting does nothing.
        If CheckBDConect() = False Then
            Exit Sub
        Else
            Dim bSQL As String, aSql As String, strQ As String
            Dim vRecebido As Decimal = 0
            Dim vTaxa As Decimal = 0
            Dim nRowENTER As Integer = 0
            Dim nErro As Integer, nRow As Integer = 0, nRet As Integer
            Dim nProtesto As Integer = 0
            Dim arqret As String = Me.Controls("ArqRet").Text
            ' The file name is stored in RCTitulos and BancoMV-related updates cut to 40
            ' characters and with single quotes doubled.
            If arqret.Length > 40 Then 'Caso já tenha sido importado, gravar somente um nome com 40 caracteres 
                arqret = arqret.Substring(0, 40)
            End If
            arqret = arqret.Replace("'", "''")
            ' At least one row must have a receivable number and PagoX = 1, otherwise there is
            ' nothing financial to post.
            Dim rowCount = (From Row As DataGridViewRow In FGrade.Rows Where Row.Cells("ReceberNr").FormattedValue <> "" And Row.Cells("PagoX").FormattedValue = 1)
            If rowCount.Count = 0 Then
                MessageBox.Show("Nenhum título com ocorrência financeira.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            'Identificando queries para lançar operação bancária
            Dim Insert() As String = clsGetTable.GetFormQuery(Me.Name, "CNABRetorno", "InsBancoMV")             'Lançamento de operação bancária
            Dim UPEmitConta() As String = clsGetTable.GetFormQuery(Me.Name, "BancoConta", "UPEmitConta")        'Grava informações de remessa
            Dim UPSaldoConta() As String = clsGetTable.GetFormQuery(Me.Name, "BancoConta", "UPSaldoConta")      'Atualização do saldo bancario
            Dim UPVincConta() As String = clsGetTable.GetFormQuery(Me.Name, "BancoConta", "UPVincConta")        'Atualização do saldo conta vinculada
            ' The insert template is kept in InsBancoMVSql so LancarTarifa can use it inside the
            ' transaction.
            InsBancoMVSql = Insert(0)
            ' All four templates are needed; if any is missing nothing is posted.
            If Insert(0) = "" Or UPEmitConta(0) = "" Or UPSaldoConta(0) = "" Or UPVincConta(0) = "" Then
                MessageBox.Show("Parametro de pesquisa não localizado, entre em contato com o suporte!", "Retorno CNAB", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Controls("ArqRet").Focus()
                Exit Sub
            End If
            Cursor.Current = Cursors.WaitCursor
            ' Last row index; rows 0 to Count - 1 are scanned, but the loop stops at the first row
            ' with an empty boleto number.
            nRet = FGrade.Rows.Count - 1 'Total de itens no grid - 1 pois começo da coluna 0
            nErro = 0
            nProtesto = 0
            ' Mula.var collects the failure message; nErro counts updated titles and is used as
            ' the commit condition.
            Mula.var = ""
            ' Every update for the file runs in one transaction on the shared connection, so a
            ' failure on any row undoes the whole file.
            Dim Transaction As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            For nRow = nRowENTER To nRet
                With FGrade.Rows(nRow)
                    Decimal.TryParse(.Cells("ValorRecebido").FormattedValue, vRecebido)
                    Decimal.TryParse(.Cells("vTaxa").FormattedValue, vTaxa)
                    If .Cells("NossoNum").EditedFormattedValue = "" Then Exit For
                    ' Only matched, not cancelled titles (Flag "0") with a financial occurrence
                    ' (PagoX 1) are posted; the rest are skipped.
                    If .Cells("Flag").EditedFormattedValue = "0" And .Cells("PagoX").EditedFormattedValue = 1 Then
                        Dim nExecut As Long = 0                                         'Quantidade de registros executados
                        Select Case True
                            ' First case: the NossoNum and Status cells share a colour and the row
                            ' is paid, so the title is settled with a bank movement.
                            Case .Cells("NossoNum").Style.BackColor = .Cells("Status").Style.BackColor And _
                                Val(.Cells("Pagox").EditedFormattedValue) = 1
                                Dim nIndex As Double = 0
                                Dim Tab As String = "OPBancariaNr"
                                Dim aNSeq As Integer = 0
                                ' Takes the next bank-operation number inside the transaction; a
                                ' non-numeric result aborts the file.
                                bSQL = Contadores(nIndex, Tab, aNSeq, 1, Transaction) 'Pegando próximo numero
                                If Not IsNumeric(bSQL) Then
                                    Mula.var = "Não foi possível incrementar contador."
                                    nErro = 0                                   'Coloca um falso erro, para rollback da transação
                                    Exit For
                                End If
                                'Verificando matriz de compensação
                                Dim nCompensado As Integer = 1                                               'Compensado - 0-sim e 1-não
                                ' nCompensado is 0 only when the credit date is after today and
                                ' after the receipt date, e.g. received yesterday with credit due
                                ' in two days; otherwise it stays 1.
                                If CDate(Now.ToShortDateString) < CDate(.Cells("DataCredito").FormattedValue) And _
                                    (CDate(.Cells("DataCredito").FormattedValue) > CDate(.Cells("RecebidoEm").FormattedValue)) Then
                                    nCompensado = 0
                                End If
                                ' Writes receipt date, amount, new-due date, operation number,
                                ' charges, account, payment method, boleto number, file name,
                                ' cleared flag and notes onto the installment.
                                strQ = "UPDate RCTitulos Set RecebidoEm=" & clsValue.SelectValue("date", .Cells("RecebidoEm").FormattedValue, "Null", "/", "'") & ",ValorRecebido = " & DBNumber(.Cells("ValorRecebido").FormattedValue) _
                                     & ",LancarPara=" & clsValue.SelectValue("date", .Cells("Vencimentox").FormattedValue, "Null", "/", "'") & ",OPBancariaNr = " & Val(bSQL) _
                                     & ",vMulta=" & DBNumber(.Cells("vMulta").FormattedValue) & ",vJuroDia=" & DBNumber(.Cells("vJurodia").FormattedValue) & ",vDesconto=" & DBNumber(.Cells("vDesconto").FormattedValue) _
                                     & ",vTaxa=0" & ",BancoContaNr=" & DBNumber(Me.Controls("BancoContaNr").Text) & ",FormaPagtoNr=" & Val(nBoleto) & ",FormaPagtoDoc='" & Replace(.Cells("NossoNum").FormattedValue, "'", "''") & "'" _
                                     & ",Arqret='" & arqret & "'" & ",Compensado=" & nCompensado _
                                     & ",Complemento='" & Replace(.Cells("Notas").FormattedValue, "'", "''") & "'"
                                'Verificando se baixa devido a protesto
                                If Val(.Cells("RetiraProtesto").FormattedValue) = 1 Then
                                    ' A RetiraProtesto mark clears the protest flag; otherwise
                                    ' EProtesto = 1 sets it, and with neither the column is left
                                    ' unchanged.
                                    strQ &= ",EProtesto=0"
                                Else
                                    If Val(.Cells("EProtesto").FormattedValue) = 1 Then
                                        strQ &= ",EProtesto=1"
                                    End If
                                End If
                                ' The OPBancariaNr = 0 test updates only installments not yet
                                ' posted, so re-importing a file changes 0 rows for them and adds
                                ' no movement.
                                strQ &= " Where IsNull(OPBancariaNr,0)=0" & " And ReceberNr=" & DBNumber(.Cells("ReceberNr").FormattedValue) & " And Parcela=" & DBNumber(.Cells("Parcela").FormattedValue)
                                nExecut = EXECSQL(strQ, Transaction, "")
                                ' Only when the title was updated are the movement, difference,
                                ' fee and balance steps run; nErro adds the rows updated.
                                If nExecut > 0 Then
                                    'Titulo baixado
                                    nErro += nExecut
                                    'Lançamento operação bancária
                                    aSql = Insert(0)                            'Pegando Query
                                    aSql = Replace(aSql, ":OPBancariaNr:", Val(bSQL), 1, -1, CompareMethod.Text)
                                    aSql = Replace(aSql, ":BancoContaNr:", DBNumber(Me.Controls("BancoContaNr").Text), 1, -1, CompareMethod.Text)
                                    ' When the credit date is still ahead, the entry and due dates
                                    ' use the receipt date; otherwise they use the credit date.
                                    If CDate(Now.ToShortDateString) < CDate(.Cells("DataCredito").FormattedValue) Then
                                        aSql = Replace(aSql, ":Lancamento:", clsValue.SelectValue("date", .Cells("RecebidoEm").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                                        aSql = Replace(aSql, ":Vencimento:", clsValue.SelectValue("date", .Cells("RecebidoEm").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                                    Else
                                        aSql = Replace(aSql, ":Lancamento:", clsValue.SelectValue("date", .Cells("DataCredito").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                                        aSql = Replace(aSql, ":Vencimento:", clsValue.SelectValue("date", .Cells("DataCredito").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                                    End If
                                    aSql = Replace(aSql, ":Historico:", "'" & Replace(.Cells("Titulo").FormattedValue, "'", "''") & "'", 1, -1, CompareMethod.Text)
                                    aSql = Replace(aSql, ":OperacaoTP:", Val(OperacaoTP.Text), 1, -1, CompareMethod.Text)
                                    aSql = Replace(aSql, ":FormaPagtoNr:", nBoleto, 1, -1, CompareMethod.Text)
                                    aSql = Replace(aSql, ":FormaPagtoDoc:", "'" & Replace(.Cells("NossoNum").FormattedValue, "'", "''") & "'", 1, -1, CompareMethod.Text)
                                    aSql = Replace(aSql, ":Valor:", DBNumber(.Cells("ValorRecebido").FormattedValue), 1, -1, CompareMethod.Text)
                                    aSql = Replace(aSql, ":PVendaNr:", DBNumber(.Cells("PVendaNr").FormattedValue), 1, -1, CompareMethod.Text)
                                    aSql = Replace(aSql, ":Favorecido:", "'" & Replace(.Cells("PVenda").FormattedValue, "'", "''") & "'", 1, -1, CompareMethod.Text)
                                    ' Not deferred (1): no credit date, dated on the receipt or
                                    ' credit date, and the movement is its own compensation
                                    ' operation. Deferred (0): the credit date is set and
                                    ' compensation stays empty.
                                    If nCompensado = 1 Then
                                        aSql = Replace(aSql, ":DataCredito:", "Null", 1, -1, CompareMethod.Text)
                                        If CDate(Now.ToShortDateString) < CDate(.Cells("DataCredito").FormattedValue) Then
                                            aSql = Replace(aSql, ":Compensacao:", clsValue.SelectValue("date", .Cells("RecebidoEm").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                                        Else
                                            aSql = Replace(aSql, ":Compensacao:", clsValue.SelectValue("date", .Cells("DataCredito").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                                        End If
                                        aSql = Replace(aSql, ":OPCompensacao:", Val(bSQL), 1, -1, CompareMethod.Text)
                                    Else
                                        aSql = Replace(aSql, ":DataCredito:", clsValue.SelectValue("date", .Cells("DataCredito").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                                        aSql = Replace(aSql, ":Compensacao:", "Null", 1, -1, CompareMethod.Text)
                                        aSql = Replace(aSql, ":OPCompensacao:", "Null", 1, -1, CompareMethod.Text)
                                    End If
                                    aSql = Replace(aSql, ":OPOrigem:", 0, 1, -1, CompareMethod.Text)                    'Não possui origem
                                    aSql = Replace(aSql, ":PagtoCliente:", "Null", 1, -1, CompareMethod.Text)
                                    aSql = Replace(aSql, ":DC:", 0, 1, -1, CompareMethod.Text)                          'Lançamento exclusivo contabilidade
                                    aSql = Replace(aSql, ":ContaContabilNr:", "Null", 1, -1, CompareMethod.Text)
                                    aSql = Replace(aSql, ":StringAudit:", StringAudit(0), 1, -1, CompareMethod.Text)
                                    If EXECSQL(aSql, Transaction, "") > 0 Then
                                        'gerando compromisso na agenda bancaria com a data de vencimento original
                                        If .Cells("Vencimentox").FormattedValue <> "" Then
                                            Mula.var = ""
                                            If LancarDiferenca(Transaction, nRow) = 0 Then
                                                nErro = 0                                   'Coloca um falso erro, para rollback da transação
                                                Exit For
                                            End If
                                        End If
                                        'Incluindo registro de tarifa
                                        If vTaxa > 0 Then
                                            If LancarTarifa(Transaction, nRow, nCompensado) = 0 Then
                                                nErro = 0                                   'Coloca um falso erro, para rollback da transação
                                                Exit For
                                            Else
                                                If nCompensado = 0 Then         'Lançando diretamente em conta, em caso de compensação deve-se atualizar saldo com movimento
                                                    aSql = UPEmitConta(0)
                                                    aSql = Replace(aSql, ":valor:", "-" & DBNumber(vTaxa), 1, -1, CompareMethod.Text)
                                                    aSql = Replace(aSql, ":bancoContanr:", DBNumber(Me.Controls("BancoContaNr").Text), 1, -1, CompareMethod.Text)
                                                    If moInsertSql(aSql, Transaction, Nothing) = 0 Then
                                                        Mula.var = "Não foi possível atualizar saldo bancário."
                                                        nErro = 0                                   'Coloca um falso erro, para rollback da transação
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' The colour is set before the balance update; a later
                                        ' failure rolls the database back but the row keeps this
                                        ' colour on screen.
                                        .Cells(1).Style.BackColor = stBaixado
                                        'Movimento sobre saldo
                                        Select Case nCompensado
                                            ' Not deferred: the account balance grows by the net
                                            ' amount, e.g. 100.00 received minus 1.50 fee adds
                                            ' 98.50.
                                            Case 1
                                                'Registro de online sem debito de tarifa, registro bancário será feito a partir do arquivo retorno
                                                aSql = UPSaldoConta(0)
                                                aSql = Replace(aSql, ":valor:", DBNumber(vRecebido - vTaxa), 1, -1, CompareMethod.Text)
                                                aSql = Replace(aSql, ":bancocontanr:", DBNumber(Me.Controls("BancoContaNr").Text), 1, -1, CompareMethod.Text)
                                                If moInsertSql(aSql, Transaction, Nothing) = 0 Then
                                                    Mula.var = "Não foi possível atualizar saldo bancário."
                                                    nErro = 0                                   'Coloca um falso erro, para rollback da transação
                                                    Exit For
                                                End If
                                            ' Deferred: the gross receipt goes to the
                                            ' linked-account balance until the credit date.
                                            Case 0
                                                aSql = UPVincConta(0)
                                                aSql = Replace(aSql, ":valor:", DBNumber(vRecebido), 1, -1, CompareMethod.Text)
                                                aSql = Replace(aSql, ":bancocontanr:", DBNumber(Me.Controls("BancoContaNr").Text), 1, -1, CompareMethod.Text)
                                                If moInsertSql(aSql, Transaction, Nothing) = 0 Then
                                                    Mula.var = "Não foi possível atualizar saldo bancário."
                                                    nErro = 0                                   'Coloca um falso erro, para rollback da transação
                                                    Exit For
                                                End If
                                        End Select
                                    Else
                                        Mula.var = "Não foi possível lançar operação bancária."
                                        nErro = 0                                   'Coloca um falso erro, para rollback da transação
                                        Exit For
                                    End If
                                End If
                            ' Second case: a fee row that is flagged paid and carries a fee is
                            ' posted as a standalone fee movement and taken off the balance.
                            Case .Cells("Status").Style.BackColor = stTarifa And _
                                Val(.Cells("Pagox").EditedFormattedValue) = 1 And _
                                vTaxa > 0           'Tarifa não cobrada com valor diferente de zero
                                If LancarTarifa(Transaction, nRow, 1) = 0 Then
                                    nErro = 0
                                    Exit For
                                End If
                                .Cells(1).Style.BackColor = stBaixado
                                aSql = UPSaldoConta(0)
                                aSql = Replace(aSql, ":valor:", "-" & DBNumber(vTaxa), 1, -1, CompareMethod.Text)
                                aSql = Replace(aSql, ":bancocontanr:", DBNumber(Me.Controls("BancoContaNr").Text), 1, -1, CompareMethod.Text)
                                If moInsertSql(aSql, Transaction, Nothing) = 0 Then
                                    Mula.var = "Não foi possível atualizar saldo bancário."
                                    nErro = 0                                   'Coloca um falso erro, para rollback da transação
                                    Exit For
                                End If
                            ' Third case, while no failure is recorded: only the file name,
                            ' protest flag and notes are written, and protest flags are added up
                            ' for the final message.
                            Case Mula.var = ""
                                ' retornos demais movimentos, atualiza o nome do arquivo retorno e vencimento true=ok
                                aSql = "UPDate RCTitulos Set Arqret='" & arqret & "'" & ",EProtesto=" & Val(.Cells("EProtesto").FormattedValue) & ",Complemento='" & Replace(.Cells("Notas").FormattedValue, "'", "''") & "'" 'Gerando Query de Update
                                aSql = aSql & " Where ReceberNr=" & DBNumber(.Cells("ReceberNr").FormattedValue) & " And Parcela=" & DBNumber(.Cells("Parcela").FormattedValue)
                                nExecut = EXECSQL(aSql, Transaction, "")
                                If nExecut > 0 Then
                                    nProtesto += Val(.Cells("EProtesto").FormattedValue)
                                Else
                                    Mula.var = "Não foi possível atualizar Protesto."
                                    nErro = 0
                                    Exit For
                                End If
                                .Cells(1).Style.BackColor = stBaixado
                            ' Reached only when Mula.var already holds a message; the file is
                            ' rolled back.
                            Case Else
                                Mula.var = "Não foi possível atualizar saldo bancário."
                                nErro = 0                                   'Coloca um falso erro, para rollback da transação
                                Exit For
                        End Select
                    End If
                End With
            Next
            Cursor.Current = Cursors.Default
            ' The file is committed only when at least one title was updated; otherwise everything
            ' is rolled back and any recorded message is shown.
            If nErro > 0 Then
                Transaction.Commit()
                Transaction.Dispose()
                Transaction = Nothing
                ' On Yes the form is cleared for another file; on No focus returns to the grid at
                ' its first row.
                If MsgBox(LTrim(Str(nErro)) & " Título(s) baixado(s) com sucesso." & vbCr & IIf(nProtesto > 0, LTrim(Str(nProtesto)) & " Compromisso(s) atualizado(s)" & vbCr, "") & "Deseja baixar outro arquivo retorno?", vbQuestion + vbYesNo, "CNAB Retorno") = vbYes Then
                    CancelInput()
                Else
                    Me.FGrade.Focus()
                    SendKeys.Send("{HOME}")
                End If
            Else
                Transaction.Rollback()
                Transaction.Dispose()
                Transaction = Nothing
                If Mula.var <> "" Then
                    MsgBox(Mula.var, MsgBoxStyle.Information, "Baixa Retorno Bancário")
                End If
            End If
            bSQL = ""
            strQ = ""
        End If
    End Sub

    ''' <summary>
    ''' Inserts the open remainder of a partly paid installment as a new sub-installment inside the
    ''' caller's transaction; returns 1 on success and 0 otherwise.
    ''' </summary>
    Private Function LancarDiferenca(ByVal Transaction As SqlTransaction, _
                                     ByVal nRow As Integer) As Integer
        Dim nRet As Integer                            'Retorno da incrementação das variáveis
        Dim nRecebidoX As Double = 0                    'Saldo encontrado
        Dim nParcelaX As Double = 0                    'Parcela do registro do caracter
        Dim nDupli As Integer = 0                      'Flag vertendo registro duplicado
        Dim Parcelas As String = ""                    'Recebe as parcelas disponíveis baseadas na atual
        Dim SQL As String = ""                          'Query em uso
        nRet = 0
        With FGrade.Rows(nRow)                          'Atrela linha selecionada a um objeto
            ' The open remainder comes from the Saldo cell and becomes the new installment's
            ' Valor.
            nRecebidoX = Decimal.Parse(.Cells("Saldo").FormattedValue)        'Capturando o saldo
            Dim RSQL As DataTable
            SQL = "Select * From RCTitulos Where ReceberNr=" & DBNumber(.Cells("ReceberNr").FormattedValue) & " And Parcela=" & DBNumber(.Cells("Parcela").FormattedValue)       'Capturando o saldo
            ' Reads the current installment inside the transaction; no row means 0 is returned.
            RSQL = RetDataTable(SQL, Transaction, Nothing, 0, False, False)
            If RSQL Is Nothing Then Exit Function
            ' Upper bound for sub-installments of the same whole number: installment 3 (or 3.01)
            ' gives "3.99".
            Dim SQLParc As String = Int(Decimal.Parse(.Cells("Parcela").EditedFormattedValue, CultureUser)) & ".99" 'Identificar parcelas que restem disponíveis para emissão
            'Validando registro criado na mesma transação e sendo utilizado no mesmo momento, caso de dois lançamentos de diferença
            Parcelas = EXECSQL("Select Parcela From RCTitulos Where ReceberNr = " & DBNumber(.Cells("ReceberNr").FormattedValue) & " And Parcela Between " & DBNumber(.Cells("Parcela").FormattedValue) & " And " & SQLParc & " Order By Parcela DESC", Transaction, "") 'Posiciona no banco
            If Mula.var <> "" Then Exit Function
            If Parcelas = "" Then
                ' The new number is the highest found plus 0.01: with 3 and 3.01 already present,
                ' it is 3.02.
                nParcelaX = RSQL.Rows(0)("Parcela") + 0.01
            Else
                nParcelaX = CDbl(Parcelas) + 0.01
            End If
            ' Once 3.99 is reached, adding 0.01 gives 4.00, whose fraction is zero, so no more
            ' sub-installments can be created for that number.
            If nParcelaX - Int(nParcelaX) > 0 Then               'Verificando possibilidade para novo registro, limitado a 99 parcelas
                ' The copied row keeps the title's other columns; dates, payment, bank, protest
                ' and charge fields are reset so it is a fresh, unpaid installment.
                RSQL.Rows(0)("Parcela") = nParcelaX
                RSQL.Rows(0)("Vencimento") = .Cells("Vencimentox").FormattedValue
                RSQL.Rows(0)("Emissao") = Now.ToShortDateString
                RSQL.Rows(0)("NossoNum") = System.DBNull.Value
                RSQL.Rows(0)("EProtesto") = 0
                RSQL.Rows(0)("RETCobranca") = System.DBNull.Value
                RSQL.Rows(0)("ARQRET") = System.DBNull.Value
                RSQL.Rows(0)("FretePagarNr") = System.DBNull.Value
                RSQL.Rows(0)("ComissaoPagarNr") = System.DBNull.Value
                RSQL.Rows(0)("Valor") = nRecebidoX
                RSQL.Rows(0)("OutrosAcrescimos") = 0
                RSQL.Rows(0)("RecebidoEm") = System.DBNull.Value
                RSQL.Rows(0)("ValorRecebido") = 0
                RSQL.Rows(0)("OPBancariaNr") = System.DBNull.Value
                RSQL.Rows(0)("LancarPara") = System.DBNull.Value
                RSQL.Rows(0)("Compensado") = 0
                RSQL.Rows(0)("vMulta") = 0
                RSQL.Rows(0)("vJuroDia") = 0
                RSQL.Rows(0)("vDesconto") = 0
                RSQL.Rows(0)("vTaxa") = 0
                ' The edited row is turned into an INSERT for RCTitulos and run in the
                ' transaction; a failure leaves a message in Mula.var.
                Dim bSQL As String = TableToSqlInsert(RSQL.Rows(0), "RCTitulos")
                If Val(EXECSQL(bSQL, Transaction, "")) > 0 Then           'Insercão de nova parcela no contas a receber
                    nRet = 1
                Else
                    Mula.var = "Não foi possível gravar diferença."
                End If
            Else
                Mula.var = "Não foi possível gravar diferença." & vbCr & "Divisão de parcela esgotado, limite 99."
            End If
            RSQL.Clear()
            RSQL = Nothing
        End With
        Return nRet
    End Function

    ' The bank-entry template of the file being posted, read once before its transaction.
    Private InsBancoMVSql As String = ""

    ''' <summary>
    ''' Inserts a negative bank movement for the row's collection fee inside the caller's
    ''' transaction; returns 1 when the insert affects rows, 0 otherwise.
    ''' </summary>
    Private Function LancarTarifa(ByVal Transaction As SqlTransaction, _
                                  ByVal nRow As Integer, _
                                  ByVal nCompensado As Integer) As Integer
        '————————TARIFAS———————--
        Dim nRet As Integer                            'Retorno da incrementação das variáveis
        Dim nRecebidoX As Double = 0                    'Saldo encontrado
        Dim nParcelaX As Double = 0                    'Parcela do registro do caracter
        Dim nDupli As Integer = 0                      'Flag vertendo registro duplicado
        Dim Parcelas As String = ""                    'Recebe as parcelas disponíveis baseadas na atual
        Dim SQL As String = ""                          'Query em uso
        nRet = 0
        Dim aSql As String
        Dim nOPcomp As Double = 0
        Dim nOPB As String = ""
        Dim nSeq As Integer = 0
        ' Each fee gets its own bank-operation number from the same counter as receipts.
        nOPB = Contadores(nOPcomp, "OPBancariaNr", nSeq, 1, Transaction) 'Aqui incrementa e numera baixado pelo arquivo
        If Not IsNumeric(nOPB) Then
            Mula.var = "Contadores" & vbCr & nOPB
            Exit Function
        End If
        ' The template was read before the transaction opened: a stored-query lookup here would run
        ' outside the open transaction, which the connection refuses, and the reconnect that follows
        ' rolls the whole file back.
        If InsBancoMVSql = "" Then Exit Function                          'Tratamento de erro
        ' The shared template from cmdBaixar is copied so the placeholders are filled fresh for
        ' each fee.
        aSql = InsBancoMVSql
        With FGrade.Rows(nRow)
            aSql = Replace(aSql, ":OPBancariaNr:", Val(nOPB), 1, -1, CompareMethod.Text)
            aSql = Replace(aSql, ":BancoContaNr:", DBNumber(Me.Controls("BancoContaNr").Text), 1, -1, CompareMethod.Text)
            ' Same date rule as the receipt: receipt date while the credit date is ahead, credit
            ' date otherwise.
            If CDate(Now.ToShortDateString) < CDate(.Cells("DataCredito").FormattedValue) Then
                aSql = Replace(aSql, ":Lancamento:", clsValue.SelectValue("date", .Cells("RecebidoEm").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                aSql = Replace(aSql, ":Vencimento:", clsValue.SelectValue("date", .Cells("RecebidoEm").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
            Else
                aSql = Replace(aSql, ":Lancamento:", clsValue.SelectValue("date", .Cells("DataCredito").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                aSql = Replace(aSql, ":Vencimento:", clsValue.SelectValue("date", .Cells("DataCredito").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
            End If
            ' The history is the title and occurrence joined by " - " and cut to 50 characters by
            ' the SQL left().
            aSql = Replace(aSql, ":Historico:", "left('" & Replace(.Cells("Titulo").FormattedValue, "'", "''") & " - " & Replace(.Cells("Ocorrencias").FormattedValue, "'", "''") & "',50)", 1, -1, CompareMethod.Text)
            ' Fees use the OperacaoTR operation type, and the value is the vTaxa amount made
            ' negative.
            aSql = Replace(aSql, ":OperacaoTP:", Val(OperacaoTR.Text), 1, -1, CompareMethod.Text)
            aSql = Replace(aSql, ":FormaPagtoNr:", Val(nBoleto), 1, -1, CompareMethod.Text)
            aSql = Replace(aSql, ":FormaPagtoDoc:", "'" & Replace(.Cells("NossoNum").FormattedValue, "'", "''") & "'", 1, -1, CompareMethod.Text)
            aSql = Replace(aSql, ":Valor:", "-" & DBNumber(.Cells("vTaxa").FormattedValue), 1, -1, CompareMethod.Binary)
            ' The bank name is the payee of the fee movement.
            aSql = Replace(aSql, ":Favorecido:", "'" & Me.Controls("Banco").Text.Replace("'", "''") & "'", 1, -1, CompareMethod.Text)
            aSql = Replace(aSql, ":PVendaNr:", DBNumber(.Cells("PVendaNr").FormattedValue), 1, -1, CompareMethod.Binary)
            ' With nCompensado 1 the fee is dated and compensated by itself; with 0 it carries the
            ' credit date and no compensation, as for the receipt.
            If nCompensado = 1 Then
                aSql = Replace(aSql, ":DataCredito:", "Null", 1, -1, CompareMethod.Text)
                If CDate(Now.ToShortDateString) < CDate(.Cells("DataCredito").FormattedValue) Then
                    aSql = Replace(aSql, ":Compensacao:", clsValue.SelectValue("date", .Cells("RecebidoEm").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                Else
                    aSql = Replace(aSql, ":Compensacao:", clsValue.SelectValue("date", .Cells("DataCredito").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                End If
                aSql = Replace(aSql, ":OPCompensacao:", Val(nOPB), 1, -1, CompareMethod.Text)
            Else
                aSql = Replace(aSql, ":DataCredito:", clsValue.SelectValue("date", .Cells("DataCredito").FormattedValue, "Null", "/", "'"), 1, -1, CompareMethod.Text)
                aSql = Replace(aSql, ":Compensacao:", "Null", 1, -1, CompareMethod.Text)
                aSql = Replace(aSql, ":OPCompensacao:", "Null", 1, -1, CompareMethod.Text)
            End If
            aSql = Replace(aSql, ":OPOrigem:", 0, 1, -1, CompareMethod.Text)                    'Não possui origem
            ' DC = 1 and an accounting account set this entry apart from the receipt, which uses
            ' DC = 0 and no account.
            aSql = Replace(aSql, ":DC:", 1, 1, -1, CompareMethod.Text)                          'Lançamento exclusivo contabilidade
            aSql = Replace(aSql, ":ContaContabilNr:", DBNumber(ContaContabilNr.Text), 1, -1, CompareMethod.Text)
            aSql = Replace(aSql, ":PagtoCliente:", "Null", 1, -1, CompareMethod.Text)
            aSql = Replace(aSql, ":StringAudit:", StringAudit(0), 1, -1, CompareMethod.Text)
            If moInsertSql(aSql, Transaction, Nothing) > 0 Then
                nRet = 1
            End If
        End With
        Return nRet
    End Function

    Private Function PosNotas(ByVal sender As TextBox, _
                            ByVal elem As XElement) As Boolean
        Dim nRet As Boolean = True
        If FGrade.CurrentRow IsNot Nothing Then
            ' Copies the edited notes into the current row, from where cmdBaixar writes them to
            ' the title's Complemento.
            FGrade.CurrentRow.Cells("Notas").Value = Me.Controls("Notas").Text
        End If
        Return nRet
    End Function

    Private Sub FGrade_RowEnter(ByVal sender As Object, _
                                ByVal e As DataGridViewCellEventArgs) Handles FGrade.RowEnter
        ' Entering a row shows its occurrence and notes in the side text boxes; an invalid index
        ' clears both.
        If e.RowIndex > -1 Then
            Me.Controls("Ocorrencias").Text = FGrade.Rows(e.RowIndex).Cells("Ocorrencias").FormattedValue
            Me.Controls("Notas").Text = FGrade.Rows(e.RowIndex).Cells("Notas").FormattedValue
        Else
            Me.Controls("Ocorrencias").Text = ""
            Me.Controls("Notas").Text = ""
        End If
    End Sub

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Double-clicking the caption re-centres the form in the MDI area.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Stores the click point, negated, relative to the caption label.
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            ' New location = screen mouse position plus the stored offset: click at (30, 5), mouse
            ' at (500, 300) gives (470, 295).
            Dim mousePos = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        Select Case True
            ' Detaches the validation handlers of the active text box, or of the grid cells,
            ' before closing so they do not run for the control losing focus as the form closes.
            Case TypeOf Me.ActiveControl Is TextBox     'Validação de datamodule para o browse 
                RemoveHandler CType(Me.ActiveControl, TextBox).Leave, AddressOf clsCtrls.TxtLost
                RemoveHandler CType(Me.ActiveControl, TextBox).Validating, AddressOf clsCtrls.TextValidating
            Case Else
                RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating
        End Select
        Me.Close()
    End Sub

    Private Sub XBrowse()
        ' Reruns the XML control initialisation for this form with the same settings SetComps
        ' uses.
        clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
    End Sub
End Class
