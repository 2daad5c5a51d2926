' Records the disassembly of one stocked product into its component items. The header controls
' describe the product, lot and quantity being taken apart, and ShowItens fills the grid with the
' component rows from a query configured on the button. The user edits the rows, or splits them by
' lot with InsertLote and merges them back with RemoveRow, and CalcLinha recomputes each row's
' movement quantity, cost and weight. F5 leads to UPDateForm, which validates the input and then
' calls InsertForm. InsertForm uses one transaction to take the counter, insert the MVEstoque
' header, bulk-copy the item rows built by PopdtItens and adjust Estoque for each item. The Load
' handler must succeed first, because SetComps sets FGrade, dtItens and SerieEstoque, and every
' later handler relies on them.
Imports AGEClass
Imports ETL
Imports Galdenix
Imports System.Data.SqlClient
Imports System.Text

Public Class Desmontagem
    ''' <summary>
    ''' Width of the Produto column right after InitGrade lays out the grid. ResetLastCol treats it
    ''' as the base width and subtracts the scroll bar width from it.
    ''' </summary>
    Private widthLastCol As Integer
    Private SerieEstoque As String = ""
    ''' <summary>
    ''' Filled by FormAcessos through GetAcesso. The Gravar and Excluir flags in clsAcesso control
    ''' F5 and the MDI menu buttons.
    ''' </summary>
    Private drAcesso As DataRow
    Private clsAcesso As New Acessocls
    Private clsFator As New Comercial.Estoque

    ''' <summary>
    ''' Rows in this table are bulk-copied into the table named by TableName. SetComps rebuilds its
    ''' columns from the grid's ".it." insert columns, and PopdtItens refills it on every save.
    ''' </summary>
    Private dtItens As New DataTable("MVEstoqueItem")

    ''' <summary>
    ''' The dgDados grid, found recursively in SetComps. Every grid handler in this class assumes it
    ''' has already been set.
    ''' </summary>
    Private FGrade As MeGrid.Grid

    Private lbCaption As Galdenix.Label
    Private lineFocus As System.Windows.Forms.Label
    ''' <summary>
    ''' Adds WS_EX_COMPOSITED so that Windows paints the form and all its child controls
    ''' double-buffered, which cuts flicker while the grid and the controls repaint.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            Const WS_EX_COMPOSITED As Integer = &H2000000
            cp.ExStyle = cp.ExStyle Or WS_EX_COMPOSITED
            Return cp

        End Get
    End Property

    ''' <summary>
    ''' Select Case True runs the cases top-down and the first match wins. keyData carries modifier
    ''' bits, so Alt+F4 is Keys.F4 (115) Or Keys.Alt (&amp;H40000) = 262259. That value is not below
    ''' Keys.F12 (123), so it skips the first case and reaches the Alt+F4 case.
    ''' </summary>
    Protected Overloads Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            ' F1 through F11 only. F12 fails the "<" test and goes to the base handler. Returning
            ' True stops any further processing of these keys.
            Case keyData >= Keys.F1 And keyData < Keys.F12        'teclas funcionais
                TeclasAcao(keyData)   'esta é a única forma de controlar o que fazer com ela
                Return True

            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)

            Case keyData = (Keys.F4 Or Keys.Alt)     'tecla Alt está assumindo função do menu
                ' Closes the form through the same path as the close button, so pending edits and
                ' validation handlers are cleared first.
                MeClose(Me.Controls.Item("MeClose"))
                Return True         'tecla Alt não assume mais a função do menu
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    ''' <summary>
    ''' F2 and F4 are deliberately empty, and F5 saves only when the user has write permission
    ''' (Gravar = 1).
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1            'help
                ' Spaces in the form caption become "+" so that the caption can be used as a
                ' query-string search term.
                Dim Titulo As String = Replace(Text, " ", "+")
                Process.Start("https://support.example/support/search/solutions?sortBy=relevance" & "&term=" + Titulo)

            Case Keys.F2

            Case Keys.F3
                CancelInput()

            Case Keys.F4

            Case Keys.F5
                If clsAcesso.Gravar = 1 Then UPDateForm()

            Case Keys.F11
                ' Available only while a debugger is attached. It writes "Name,Name," into the DDE
                ' control of an ETL.Programador instance.
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim P As New ETL.Programador
                    Dim Descr As String = Me.Name & "," & Me.Name & ","
                    P.Controls.Item("DDE").Text = Descr

                End If
        End Select
    End Sub

    ''' <summary>
    ''' Steps run in order. EnterLeave is switched off so that grid enter/leave handling stays
    ''' silent during the reset. ResetCell drops any pending cell edit before CurrentCell moves.
    ''' Then the header controls go through LoadMoment and all rows are removed. PosPVendaNr and
    ''' PosPVenda pass False so focus stays where the caller put it.
    ''' </summary>
    Private Sub CancelInput(Optional boFocus As Boolean = True)
        FGrade.EnterLeave = False
        ResetCell(FGrade)
        FGrade.CurrentCell = FGrade.FirstDisplayedCell
        OForm.ext.LoadMoment(Me, True)
        FGrade.Rows.Clear()
        If boFocus Then Me.Controls("PVendaNr").Focus()
    End Sub

    Private Sub Desmontagem_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this window's handle in the MDI DDE box and enables the menu buttons according
        ' to this form's rights. FormClosed resets the buttons to all zeros.
        AGEMDI.DDE.Text = Handle
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, 0)
    End Sub

    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    '                               Form/Grade/Comps
    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    Private Function FormAcessos() As Boolean
        ' The form opens only when an access row exists and at least one of read, write or delete
        ' is positive. For example, Ler 0 + Gravar 1 + Excluir 0 = 1 grants access.
        Dim AcessoDB As New QSQL.UserApl
        drAcesso = AcessoDB.GetAcesso(APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, clsAcesso)
        FormAcessos = drAcesso IsNot Nothing And clsAcesso.Ler + clsAcesso.Gravar + clsAcesso.Excluir > 0
    End Function

    ''' <summary>
    ''' Three gates run in order, and each failure closes the form. SetComps runs only after the
    ''' access check and XESeletor have both passed.
    ''' </summary>
    Private Sub Desmontagem_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If FormAcessos() = False Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()

        ElseIf OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) = False Then
            Me.Close()

        ElseIf SetComps() = False Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Stamps the current user into the creator, updater and user fields, then refreshes the audit
    ''' timestamps.
    ''' </summary>
    Private Sub SetUSer()
        For Each ctrName In {"UsuarioNr", "UserCad", "UserAlt"}
            Controls.Item(ctrName).Text = keyUserNr
        Next
        SetDataAudit()
    End Sub
    Private Sub SetDataAudit()
        ' Both stamps carry millisecond precision, and each comes from its own Now call.
        ' UPDateForm calls this again so the stamps reflect the moment of saving.
        Controls.Item("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls.Item("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    ''' <summary>
    ''' InitGrade must run before SelectCols, because the ".it." columns that define dtItens only
    ''' exist after XERowColumns has built the grid.
    ''' </summary>
    Private Function SetComps() As Boolean
        SetUSer()
        lbCaption = CType(Controls.Item("Caption"), Galdenix.Label)
        lineFocus = CType(Controls.Item("LineFocus"), System.Windows.Forms.Label)
        FGrade = CType(Me.Controls.Find("dgDados", True).FirstOrDefault, MeGrid.Grid)
        InitGrade()
        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating

        '-------------------------------Mov Itens-------------------------------------------
        Dim ColsIns = OGrid.Funcs.SelectCols(FGrade, "insert", {".it."})
        ' The table name is set again after ColsCreateTable because InsertForm uses it as the
        ' SqlBulkCopy destination.
        dtItens = OGrid.Funcs.ColsCreateTable(ColsIns, True)
        dtItens.TableName = "MVEstoqueItem"
        '------------------------------------------------------------------------------------
        '------Comprovante/Operação/Numeração do Mov de Estoque Saida  ----------
        Dim Pr As New QSQL.Personal
        ' Without a counter row for "Estoque" the form cannot number its movements, so loading is
        ' aborted with a message.
        Dim drPr As DataRow = Pr.NSeries("Estoque")
        Pr = Nothing
        If drPr IsNot Nothing Then
            SerieEstoque = drPr.Item("Estoque")

        Else
            MessageBox.Show("Não encontrado Série Estoque", "Menu Tabela/Contadores", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If

        'Pegar   Operação/Numeração de Movimentação 
        Dim qry As String = "select OperacaoNr,Mov,ComprovanteTP from operacaocvp OP Inner Join Comprovantes CP on format(CP.ComprovanteTP,'00')=OP.DocsNr where operacao='Desmontagem' and movimentonr=-1"
        Dim dt As New DataTable
        Using da As New SqlClient.SqlDataAdapter(qry, SQLConnect)
            da.Fill(dt)
        End Using
        ' Only the first row is used. When there is no row the form closes without any message.
        If dt.Rows.Count = 0 Then
            Return False
        Else
            Controls.Item("OperacaoNr").Text = dt.Rows(0).Item("OperacaoNr")
            Controls.Item("Mov").Text = dt.Rows(0).Item("Mov")
            Controls.Item("ComprovanteTP").Text = dt.Rows(0).Item("ComprovanteTP")
            Return True
        End If

    End Function
    ''' <summary>
    ''' The browse configuration is the XML in the GridStyle label's Tag. After the browse form is
    ''' disposed, the outcome is read from this form's own Tag, whose "choice" attribute must be
    ''' "true" for a selection.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim XEBrowse As New XElement(XElement.Parse(Controls.Item("GridStyle").Tag))
        Using obBrowse As New ETL.ETLBrowse With {.ShowInTaskbar = False}       'browseform
            obBrowse.ShowBrowse(sender, XEBrowse, Nothing)
        End Using

        Dim XeRes As New XElement(XElement.Parse(Tag.ToString))
        Return XeRes.Attribute("choice").Value = "true"
    End Function

    ''' <summary>
    ''' Same flow as ShowBrowse, but for a grid cell editor through OGrid.Funcs.ShowBrowse, with the
    ''' result again taken from this form's Tag.
    ''' </summary>
    Private Function ShowCellBrowse(sender As DataGridViewTextBoxEditingControl) As Boolean
        Dim XEBrowse As New XElement(XElement.Parse(CType(Controls.Item("GridStyle"), System.Windows.Forms.Label).Tag))
        OGrid.Funcs.ShowBrowse(sender, XEBrowse, Nothing)
        Dim XDTag = XElement.Parse(Tag.ToString)
        Return XDTag.Attribute("choice").Value = "true"

    End Function
    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    '                               DataGrid
    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    Private Sub InitGrade()
        ' EnterLeave is off while XERowColumns builds the columns from the "GRDesmontagem" layout,
        ' and it is switched back on afterwards. Freezing Codigo keeps the product code visible
        ' while scrolling horizontally.
        With FGrade
            .EnterLeave = False
            OGrid.Funcs.XERowColumns(FGrade, "GRDesmontagem", 1, 0)

            .Columns.Item("Codigo").Frozen = True
            .EnterLeave = True
            widthLastCol = .Columns.Item("Produto").Width

        End With

    End Sub
    ''' <summary>
    ''' Keeps Produto from being overlapped by the vertical scroll bar. With a 17-pixel bar visible,
    ''' a base width of 300 becomes 283. With no bar visible, the width goes back to 300.
    ''' </summary>
    Private Sub ResetLastCol()
        Dim obFVSB As VScrollBar = FGrade.Controls.OfType(Of VScrollBar)().SingleOrDefault
        Dim nFVSV As Integer = obFVSB.Width * (If(obFVSB.Visible, -1, 0))

        FGrade.Columns.Item("Produto").Width = widthLastCol + nFVSV

    End Sub

    ''' <summary>
    ''' Clears the input without moving focus, then copies the first row of dt into each control
    ''' named like one of its columns. Columns with no matching control are skipped. dt must have at
    ''' least one row.
    ''' </summary>
    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        CancelInput(False)
        '-------------------------------alimenta a tela---------------------
        Dim ls As List(Of Control) = (From T As DataColumn In dt.Columns
                                      Where Not IsNothing(Controls(T.ColumnName))
                                      Select Controls(T.ColumnName)).ToList
        OForm.Funcs.DROfControls(ls, dt.Rows(0))

        Return True
    End Function

    ''' <summary>
    ''' Copies every cell of the chosen row into the control of the same name, so each column of
    ''' that row needs a matching control.
    ''' </summary>
    Private Function PosPVenda(sender As TextBox, dgr As DataGridViewRow) As Boolean
        CancelInput(False)
        '-------------------------------alimenta a tela---------------------
        For Each Cell As DataGridViewCell In dgr.Cells
            Controls.Item(Cell.OwningColumn.Name).Text = Cell.FormattedValue
        Next
        Return True

    End Function

    ''' <summary>
    ''' Finding the document means it was already posted, so this always returns False to reject the
    ''' value, after showing the operation and occurrence number that used it.
    ''' </summary>
    Private Function PosComprovanteNr(sender As TextBox, dt As DataTable) As Boolean
        MessageBox.Show("Documento já lançado com Operação " & dt.Rows(0).Item("Operacao").ToString & " - Ocorrência nº " & dt.Rows(0).Item("OcorrenciaNr").ToString & vbCr & vbCr & "Para saber detalhes sobre o lançamento, utilize a Gestão de Estoque!", "Validação", MessageBoxButtons.OK, MessageBoxIcon.None)
        Return False
    End Function

    ''' <summary>
    ''' Enables the relation controls tagged ".pd." or ".rl.". LeaveLocal is the reverse: it clears
    ''' the relation, blanks these controls and disables them.
    ''' </summary>
    Private Function PosLocal(sender As TextBox) As Boolean
        Dim ctrs = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "relation", False, {".pd.", ".rl."})
        For Each C As Control In ctrs
            C.Enabled = True
        Next
        Return True
    End Function
    Private Function LeaveLocal(sender As TextBox) As Boolean
        OForm.Funcs.ClearRelation(sender)
        Dim ctrs = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "relation", False, {".pd.", ".rl."})
        OForm.Controls.ClearControls(ctrs)
        For Each C As Control In ctrs
            C.Enabled = False
        Next
        Return True
    End Function
    ''' <summary>
    ''' With a lot entered, the lot balance (EstoqueL) is shown instead of the product balance
    ''' (EstoqueP). ShowItens later checks whichever balance matches the presence of a lot.
    ''' </summary>
    Private Function PosnLote(sender As TextBox) As Boolean
        Controls.Item("EstoqueP").Visible = False
        Controls.Item("EstoqueL").Visible = True
        Return True
    End Function
    ''' <summary>
    ''' Undoes PosnLote. Clearing nLote and zeroing EstoqueL ensures that a stale lot balance is
    ''' never compared in ShowItens.
    ''' </summary>
    Private Function LeavenLote(sender As TextBox) As Boolean
        Controls.Item("nLote").Text = ""
        Controls.Item("EstoqueL").Text = "0"
        Controls.Item("EstoqueP").Visible = True
        Controls.Item("EstoqueL").Visible = False

        Return True
    End Function
    Private Function PosDia(sender As TextBox) As Boolean
        Dim boRes = True
        ' Only the date part of Now is compared, so today is accepted and any later day is
        ' refused. Text that is not a date makes CDate throw.
        If CDate(sender.Text) > CDate(Now.ToShortDateString) Then
            MessageBox.Show("Data de Lançamento não deve ser maior que Hoje.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            boRes = False
        End If
        Return boRes
    End Function

    ''' <summary>
    ''' Recomputes one grid row from Qtde, PrecoCusto, FatorConsumo and PesoBruto. Each column's
    ''' number of decimals comes from the "decimal" attribute in its header Tag XML. For example,
    ''' Qtde 10, FatorConsumo 2, PrecoCusto 3.50 and PesoBruto 0.25 give QtdeMov 5, CustoTotal 17.50
    ''' and TTPesoBruto 1.25.
    ''' </summary>
    Private Sub CalcLinha(nRow As Integer)

        Dim DGR As DataGridViewRow = FGrade.Rows(nRow)

        Dim nDecimal = CInt(XElement.Parse(DGR.Cells("Qtde").OwningColumn.HeaderCell.Tag).@<decimal>)
        Dim nPBrutoD = CInt(XElement.Parse(DGR.Cells("TTPesoBruto").OwningColumn.HeaderCell.Tag).@<decimal>)
        Dim nTTCustoD = CInt(XElement.Parse(DGR.Cells("CustoTotal").OwningColumn.HeaderCell.Tag).@<decimal>)
        Dim nCustoD = CInt(XElement.Parse(DGR.Cells("PrecoCusto").OwningColumn.HeaderCell.Tag).@<decimal>)

        Dim Qtde As Decimal = 0
        Dim nPrecoCusto As Decimal = 0
        Dim nFatorConsumo As Decimal = 0
        Dim nQtdeMov As Decimal = 0
        ' EditedFormattedValue is used so that a value still being typed in the cell counts. Text
        ' that does not parse leaves the value at 0.
        Decimal.TryParse(DGR.Cells("Qtde").EditedFormattedValue, Qtde)
        Decimal.TryParse(DGR.Cells("PrecoCusto").EditedFormattedValue, nPrecoCusto)
        Decimal.TryParse(DGR.Cells.Item("FatorConsumo").Value, nFatorConsumo)
        '-------------------------------------------------------

        VDCurrentRow(FGrade.Rows(nRow))

        ' FatorConsumo must be nonzero, because Decimal division by zero raises
        ' DivideByZeroException.
        nQtdeMov = Qtde / nFatorConsumo
        Dim nFator As Decimal = nQtdeMov

        ' The unit result is rounded to the PrecoCusto decimals first and formatted again with the
        ' CustoTotal decimals. Math.Abs keeps cost and weight positive even for negative
        ' quantities.
        Dim nPreco As Decimal = FormatNumber(Math.Abs(nFator * nPrecoCusto), nCustoD)

        DGR.Cells.Item("CustoTotal").Value = FormatNumber(nPreco, nTTCustoD)
        DGR.Cells("TTPesoBruto").Value = FormatNumber(Math.Abs(CDec(DGR.Cells("PesoBruto").FormattedValue) * nFator), nPBrutoD)
        DGR.Cells.Item("QtdeMov").Value = nQtdeMov
        '-------------------------------------------------------

    End Sub

    ''' <summary>
    ''' FindCodigo counts the current row too, so a True result means another row already has this
    ''' code and lot. In that case the value is refused. Otherwise every column of dt is copied into
    ''' the same-named cell and the row is recalculated.
    ''' </summary>
    Private Function PosCodigo(sender As Control, dt As DataTable) As Boolean
        '------------------------------Existe linha------------------------------------
        Dim boRes = FindCodigo(dt.Rows(0).Item("Codigo"), dt.Rows(0).Item("nLote"), FGrade.CurrentRow.Index)
        If boRes Then
            Return Not boRes
        End If
        '--------------------------------------------------------------------
        For Each column As DataColumn In dt.Columns
            FGrade.CurrentRow.Cells(column.ColumnName).Value = dt.Rows(0).Item(column.ColumnName)
        Next
        CalcLinha(FGrade.CurrentRow.Index)
        Return Not boRes

    End Function
    ''' <summary>
    ''' The lot picked in the browse row dgr is checked against the current row's code. If it is
    ''' new, all of dgr's cells are copied into the current row.
    ''' </summary>
    Private Function EscGrnLote(sender As Control, dgr As DataGridViewRow) As Boolean
        '------------------------------Existe linha------------------------------------
        Dim boRes = FindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue,
                                             dgr.Cells("nLote").FormattedValue, FGrade.CurrentRow.Index)
        If boRes Then
            Return Not boRes
        End If
        '--------------------------------------------------------------------
        For Each C As DataGridViewCell In dgr.Cells
            FGrade.CurrentRow.Cells(C.OwningColumn.Name).Value = C.Value
        Next
        CalcLinha(FGrade.CurrentRow.Index)
        Return Not boRes
    End Function

    ''' <summary>
    ''' Only checks for a duplicate code and lot and then recalculates. The cells of dgr already
    ''' hold the values.
    ''' </summary>
    Private Function PosGrnLote(sender As Control, dgr As DataGridViewRow) As Boolean
        '------------------------------Existe linha------------------------------------
        Dim boRes = FindCodigo(dgr.Cells("Codigo").FormattedValue,
                                             dgr.Cells("nLote").FormattedValue, FGrade.CurrentRow.Index)
        If boRes Then
            Return Not boRes
        End If
        CalcLinha(dgr.Index)
        Return Not boRes

    End Function

    ''' <summary>
    ''' Validates a typed quantity. Zero is refused silently, and a quantity whose movement exceeds
    ''' QtdeMax is refused with the limit converted back into Qtde units. For example, QtdeMax 5 and
    ''' FatorConsumo 2 allow up to 10, so typing 12 gives 6 &gt; 5 and is refused.
    ''' </summary>
    Private Function PosGrQtde(sender As Control, dgr As DataGridViewRow) As Boolean
        '------------------------------Calc Total------------------------------------
        Dim Qtde As Decimal = 0
        Decimal.TryParse(sender.Text, Qtde)

        Dim nDecimal = CInt(XElement.Parse(dgr.Cells.Item("Qtde").OwningColumn.HeaderCell.Tag).@<decimal>)
        Dim nQtdeMax As Decimal = dgr.Cells("QtdeMax").Value
        Dim nFatorConsumo As Decimal = dgr.Cells.Item("FatorConsumo").Value
        Dim nQtdeMov = Qtde / nFatorConsumo
        Select Case True
            Case Qtde = 0
                Return False

            Case nQtdeMov > nQtdeMax
                MessageBox.Show(String.Format("Qtde deve ser menor ou igual a {0}", Math.Round(nQtdeMax * nFatorConsumo, nDecimal)), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False

            Case Else
                CalcLinha(dgr.Index)
                Return True

        End Select

    End Function

    ''' <summary>
    ''' Handles a row left without a lot. A duplicate code with an empty lot cancels the edit and
    ''' returns True. Otherwise the code is looked up through the hidden Free control.
    ''' </summary>
    Private Function PosGrnLoteVazio(dgr As DataGridViewRow) As Boolean
        Dim boReg As Boolean = FindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue, "", FGrade.CurrentRow.Index)
        If boReg Then
            FGrade.CancelEdit()

            Return boReg

        End If

        '------Dispara Busca--------
        Controls.Item("Free").Text = dgr.Cells.Item("Codigo").FormattedValue
        ' Free's own Tag is saved, Free temporarily takes the Codigo column's header Tag so that
        ' ReadTable searches as that column would, and the saved Tag is restored afterwards.
        Dim novaColuna As String = Controls.Item("Free").Tag.ToString
        Controls.Item("Free").Tag = FGrade.Columns("Codigo").HeaderCell.Tag
        boReg = OGrid.Funcs.ReadTable(Controls.Item("Free"), FGrade)

        CalcLinha(dgr.Index)
        Controls.Item("Free").Tag = novaColuna

        Return Not boReg
    End Function

    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    '                               Gravar
    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    Private Function UPDateForm(Optional boCancel As Boolean = True) As Boolean
        Dim Registros As Integer = FGrade.Rows.Count
        Do While Registros > 0 AndAlso FGrade.Rows.Item(Registros - 1).Cells("ProdutoNr").FormattedValue = ""
            Registros -= 1
        Loop
        ' The checks run in order: an unfinished cell edit, then a missing first item when no
        ' occurrence has been saved yet, then any row with an active alert. The first failing
        ' check returns False before anything is written.
        Select Case True
            Case FGrade.IsCurrentCellDirty
                MsgBox("Termine a edição da célula atual e solicite gravação.", MsgBoxStyle.Information, "Movimentação de Estoque")
                Return False

            ' An empty grid counts as having no item.
            Case Controls("OcorrenciaNr").Text = "" AndAlso (FGrade.Rows.Count = 0 OrElse FGrade.Rows.Item(0).Cells("ProdutoNr").FormattedValue = "")
                MsgBox("Necessário informar pelo menos um Item na Grade de Produtos.", MsgBoxStyle.Information, "Movimentação de Estoque")
                Return False

            ' After an alert the cursor is put back into the grid, either into the open editor or
            ' into a new edit with the caret at the end of the text.
            Case Not VDGrade(Registros - 1)
                FGrade.Focus()
                If FGrade.EditingControl IsNot Nothing Then
                    FGrade.EditingControl.Focus()
                Else
                    FGrade.BeginEdit(True)      'true coloca o cursor ao final dos caractes existente, faslse seleciona
                End If
                Return False

        End Select

        Cursor = Cursors.WaitCursor

        ' The audit times are refreshed right before InsertForm reads the header controls, so they
        ' record the save time.
        SetDataAudit()
        '===================================================================================================================================
        '                                               I N S E R T    F O R M 
        '===================================================================================================================================
        Dim objRes As (Boolean, String, String) = (False, "", "")
        objRes = InsertForm(Registros - 1)

        Cursor = Cursors.Default

        '==============================================================================================================
        '                       Alerta/Log
        '===================================================================================================================================

        If objRes.Item2 <> "" Then MessageBox.Show(objRes.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        ' Item3 holds technical detail and is set only by the generic exception branches, so only
        ' unexpected failures are logged.
        If objRes.Item3 <> "" Then DGCodes.AGESaveLog($"{Me.Name} - UPDateForm", objRes.Item2, objRes.Item3)
        '===================================================================================================================================
        If boCancel Then
            ' The screen is cleared only after a successful save and only when the caller asked
            ' for it.
            If objRes.Item1 Then CancelInput(True)

        End If


        Return objRes.Item1

    End Function

    ''' <summary>
    ''' Builds every SQL text before opening the transaction. The pieces are the counter plus the
    ''' MVEstoque header insert, a guarded Estoque update for the disassembled product, and an
    ''' update-or-insert for each component. It returns success (a nonzero counter), the user
    ''' message and the log detail.
    ''' </summary>
    Private Function InsertForm(lastRow As Integer) As (Boolean, String, String)
        Dim cab As (Integer, String, String) = (0, "", "")
        Dim lstParam As New List(Of SqlParameter)

        '----------------------Contador-----------------------
        Dim Qry = DBSQL.Funcs.BulkQueryContadores("@OcorrenciaNr", {"@Empresa",
                                                   "@DocSerie",
                                                   "@Doc",
                                                   "@Contar"},
                                                   {0,
                                                   SerieEstoque,
                                                   "Estoque",
                                                   1}, lstParam)
        '---------------------------------------------------------------------------------------------------
        Dim familias As String() = {"TextBox", "Label", "Check"}
        ' Collects the TextBox, Label and Check controls selected by their "insert" attribute.
        ' They provide the MVEstoque header parameters and, through crs, the Estoque key.
        Dim ctrs = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), familias, "insert", {""}, "<>")
        ' Controls whose insert attribute contains ".et-" become the WHERE keys of the Estoque
        ' update. This is a deferred query, evaluated when the WHERE text is joined.
        Dim crs = From c As Control In ctrs
                  Where XElement.Parse(c.Tag).Attribute("insert").Value.Contains(".et-")
        '-------------------------Linhas ----------------------------
        Dim vis = (From col As DataGridViewColumn In FGrade.Columns
                   Where OGrid.XECol.Attribute(col, "insert").Contains(".et.")
                   Select col.Index).ToList
        '-------------------------Coluna X Parâmetro-------------------
        Dim drs = (From col As DataGridViewColumn In FGrade.Columns
                   Where OGrid.XECol.Attribute(col, "insert").Contains(".et-")
                   Select col.Index).ToList
        '----------------------------------------------------------------

        Dim dlt As String = " And EstoqueFisico+@Qtde>=0"
        Dim updEstoque As New StringBuilder

        With updEstoque
            ' The result has the shape "Update Estoque Set
            ' EstoqueFisico=EstoqueFisico+@Qtde,X=@Col Where K=@Ctr". Every parameter name taken
            ' from a column or control name must be one the item loop supplies: PVendaNr, LocalNr,
            ' Ano, ProdutoNr, nLote, Qtde, PrecoCusto, dFab or dVal.
            .Append("Update Estoque Set EstoqueFisico=EstoqueFisico+@Qtde,")

            .Append(String.Join(",", vis.Select(Function(i)
                                                    Return String.Format("{0}=@{1}",
                                                               OGrid.XECol.AliasIns(FGrade.Columns(i)),
                                                               FGrade.Columns(i).Name)

                                                End Function)))

            .Append(String.Format(" Where {0}",
                                  String.Join(" And ", crs.Select(Function(c)
                                                                      Return String.Format("{0}=@{1}",
                                                                                           OForm.XETag.AliasIns(c),
                                                                                           c.Name)

                                                                  End Function))))
        End With
        ' Runs only when the preceding update matched no row. It creates the Estoque row with the
        ' movement quantity as its opening balance, so a component without stock is created rather
        ' than rejected.
        Dim InsEstoque As New StringBuilder
        With InsEstoque
            .AppendLine(String.Format("{0}If @@ROWCOUNT=0 Begin", vbCr))
            .Append("Insert Into Estoque(EstoqueFisico,")
            .Append(String.Format("{0}", String.Join(",", drs.Select(Function(i)
                                                                         Return String.Format("{0}",
                                                                OGrid.XECol.AliasIns(FGrade.Columns(i)))
                                                                     End Function))))

            .Append(String.Format(",{0})",
                                  String.Join(",", vis.Select(Function(i)
                                                                  Return String.Format("{0}",
                                                    OGrid.XECol.AliasIns(FGrade.Columns(i)))
                                                              End Function))))

            .Append(" Values(@Qtde,")
            .Append(String.Format("{0}", String.Join(",", drs.Select(Function(i)
                                                                         Return String.Format("@{0}",
                                                    FGrade.Columns(i).Name)
                                                             End Function))))

            .AppendLine(String.Format(",{0})",
                                  String.Join(",", vis.Select(Function(i)
                                                                  Return String.Format("@{0}",
                                                    FGrade.Columns(i).Name)
                                                              End Function))))
            .Append("End")
        End With

        '----------------------------------------------------------------
        Dim lstCrs = OForm.Controls.HandlesListControls(ctrs, "insert", {".mv.", ".mv-", ".u-"})
        DBSQL.Funcs.HandlesParameters(lstCrs, lstParam)
        '----------------------------------------------------------------
        Dim instMovEstoque As String = AGEControls.QryInsert("MVEstoque", lstCrs)

        ' The header is inserted only if the counter statement affected rows, and the new number
        ' is then selected. Otherwise a text is selected. ExecuteScalar therefore returns either a
        ' number or a message.
        Dim QryMov As New StringBuilder(1024)
        With QryMov
            .AppendLine($"{Qry}")
            .AppendLine("If @@ROWCOUNT>0 Begin")
            .AppendLine($"{instMovEstoque}")
            .AppendLine($"Select @OcorrenciaNr as Contador{vbCr}end")
            .AppendLine("else Begin Select concat('Não foi possível contar',@Doc) as Contador end")
        End With
        ' dtItens is filled from the grid before the transaction opens, so no grid reading happens
        ' while the transaction holds its locks.
        PopdtItens(lastRow)

        Try
            ' The outer Try catches failures that happen before any rollback is possible, such as
            ' BeginTransaction on a broken connection, and reports them as a connection problem.
            Using Transact As SqlTransaction = SQLConnect.BeginTransaction()

                Try
                    '---------------SQL Command método XE---------------------------------------------
                    Dim cmd As New SqlCommand
                    cmd.CommandText = QryMov.ToString
                    cmd.Connection = SQLConnect
                    cmd.Transaction = Transact

                    Using cmdSql As SqlCommand = cmd
                        cmdSql.Parameters.AddRange(lstParam.ToArray)
                        Dim objRes = cmdSql.ExecuteScalar
                        ' Clearing detaches the SqlParameter objects from this command before
                        ' lstParam is cleared and refilled for the stock commands.
                        cmdSql.Parameters.Clear()
                        If IsNumeric(objRes) Then
                            ' The new occurrence number is shown on screen and written into every
                            ' item row, under the column that the OcorrenciaNr control maps to.
                            cab.Item1 = CDec(objRes)
                            Controls("OcorrenciaNr").Text = cab.Item1
                            Dim Campo As String = OForm.XETag.AliasIns(Controls("OcorrenciaNr"))
                            For Each dr As DataRow In dtItens.Rows
                                dr.Item(Campo) = cab.Item1
                            Next

                            ' The bulk copy joins the same transaction, so a later stock failure
                            ' also rolls back the items. Mapping by name requires each dtItens
                            ' column to exist under that name in the destination table.
                            Using BulkCopy = New SqlBulkCopy(SQLConnect, SqlBulkCopyOptions.Default, Transact)
                                BulkCopy.DestinationTableName = dtItens.TableName
                                For Each col As DataColumn In dtItens.Columns
                                    BulkCopy.ColumnMappings.Add(col.ColumnName, col.ColumnName)
                                Next
                                BulkCopy.WriteToServer(dtItens)
                            End Using
                            '----------------------------------------------------------------------------
                            lstParam.Clear()
                            '-------Update Estoque-------------------
                            Dim ln As Integer = -1
                            Dim Prod As String = ""
                            Dim Lote As String

                            Using cmdSQL2 As New SqlCommand With {
                                .CommandText = updEstoque.ToString & dlt.ToString,
                                .Connection = SQLConnect,
                                .Transaction = Transact}

                                For Each dr As DataRow In dtItens.Rows

                                    ' Prod and Lote only feed the error message. For the product
                                    ' row they come from the header controls.
                                    Prod = Controls("Codigo").Text
                                    Lote = Controls("nLote").Text

                                    ' Every item is posted with the header's PVendaNr and a fixed
                                    ' @Ano of 0.
                                    lstParam.Add(New SqlParameter("@PVendaNr", CDec(Controls("PVendaNr").Text)))
                                    lstParam.Add(New SqlParameter("@LocalNr", dr.Item("LocalNr")))
                                    lstParam.Add(New SqlParameter("@Ano", 0))

                                    lstParam.Add(New SqlParameter("@ProdutoNr", dr.Item("ProdutoNr")))

                                    lstParam.Add(New SqlParameter("@nLote", dr.Item("nLote").ToString))
                                    ' Qtde is negative for the product row and QtdeMov for the
                                    ' component rows, so the product leaves stock and the
                                    ' components enter it.
                                    lstParam.Add(New SqlParameter("@Qtde", dr.Item("Qtde")))
                                    lstParam.Add(New SqlParameter("@PrecoCusto", dr.Item("PrecoCusto")))

                                    ' The product's manufacture and expiry dates come from the
                                    ' header, and an empty field is sent as NULL.
                                    If ln = -1 Then
                                        If Controls("dFab").Text = "" Then
                                            lstParam.Add(New SqlParameter("@dFab", DBNull.Value))
                                        Else
                                            lstParam.Add(New SqlParameter("@dFab", CDate(Controls("dFab").Text)))
                                        End If

                                        If Controls("dVal").Text = "" Then
                                            lstParam.Add(New SqlParameter("@dVal", DBNull.Value))
                                        Else
                                            lstParam.Add(New SqlParameter("@dVal", CDate(Controls("dVal").Text)))
                                        End If
                                    Else

                                        ' From the first component onwards, the command switches
                                        ' once to update-or-insert without the non-negative guard.
                                        If ln = 0 Then cmdSQL2.CommandText = updEstoque.ToString & InsEstoque.ToString

                                        Prod = FGrade.Rows(ln).Cells("Codigo").FormattedValue
                                        Lote = FGrade.Rows(ln).Cells("nLote").FormattedValue

                                        If FGrade.Rows(ln).Cells("dFab").FormattedValue = "" Then
                                            lstParam.Add(New SqlParameter("@dFab", DBNull.Value))
                                        Else
                                            lstParam.Add(New SqlParameter("@dFab", FGrade.Rows(ln).Cells("dFab").Value))
                                        End If

                                        If FGrade.Rows(ln).Cells("dVal").FormattedValue = "" Then
                                            lstParam.Add(New SqlParameter("@dVal", DBNull.Value))
                                        Else
                                            lstParam.Add(New SqlParameter("@dVal", FGrade.Rows(ln).Cells("dVal").Value))
                                        End If
                                    End If

                                    '--------------------------------------------------------
                                    cmdSQL2.Parameters.AddRange(lstParam.ToArray)
                                    Dim RowsAffected As Integer = cmdSQL2.ExecuteNonQuery
                                    cmdSQL2.Parameters.Clear()
                                    lstParam.Clear()
                                    ' Any item that changes no Estoque row aborts the whole save.
                                    ' For the product row this happens when the stock guard fails.
                                    If RowsAffected = 0 Then
                                        Throw New AGEClass.DataException($"Não foi possível atualizar Estoque {Prod} {Lote}")
                                    End If
                                    ln += 1
                                Next
                            End Using

                        Else
                            Throw New AGEClass.DataException(objRes.ToString)
                        End If

                    End Using
                    ' Commits only after the header, the items and every stock change have all
                    ' succeeded.
                    Transact.Commit()
                    '----------------------------------------------------------------------

                Catch ex As AGEClass.DataException
                    Transact.Rollback()
                    cab.Item1 = 0
                    cab.Item2 = ex.Message
                    Controls("OcorrenciaNr").Text = ""

                Catch ex As Exception
                    Transact.Rollback()
                    cab.Item1 = 0
                    cab.Item2 = "Não foi possível gravar Estoque"
                    cab.Item3 = $"{Me.Name}-InsertForm{vbCr}{ex.Message}"
                    Controls("OcorrenciaNr").Text = ""
                End Try
            End Using

        Catch ex As Exception
            cab.Item1 = 0
            cab.Item2 = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
            cab.Item3 = $"{Me.Name}-InsertForm{vbCr}{ex.Message}"

        End Try
        ' Success is reported only when a counter value was obtained and the transaction was not
        ' rolled back.
        Return (cab.Item1 <> 0, cab.Item2, cab.Item3)

    End Function

    ''' <summary>
    ''' Row 0 is the disassembled product with Item 0 and a negated quantity (4 becomes -4), and its
    ''' other values come from the header. The rows after it come from grid rows 0..lastRow.
    ''' </summary>
    Private Sub PopdtItens(lastRow As Integer)
        dtItens.Rows.Clear()

        '--------------------Linha da Desmontagem-------------
        Dim dr1 As DataRow = dtItens.NewRow
        dr1.Item("Item") = 0
        dr1.Item("ProdutoNr") = CDec(Controls("ProdutoNr").Text)
        dr1.Item("nLote") = Controls("nLote").Text
        dr1.Item("Qtde") = CDec(Controls("Qtde").Text)
        With dr1
            .Item("Qtde") = .Item("Qtde") * -1
        End With
        dr1.Item("Valor") = CDec(Controls("Valor").Text)
        dr1.Item("Referencia") = ""
        dr1.Item("PrecoCusto") = CDec(Controls("PrecoCusto").Text)
        dr1.Item("PrecoVenda") = CDec(Controls("PrecoVenda").Text)
        dr1.Item("LocalNr") = CDec(Controls("LocalNr").Text)
        dtItens.Rows.Add(dr1)
        '----------------------------------------------------------------------------------------
        For row As Integer = 0 To lastRow
            ' Item values sent to dtItens are renumbered 1..n here; the grid keeps the fractional
            ' numbers such as 3.01 that InsertLote gives to lot-split rows.
            Dim nItem As Integer = row + 1
            Dim dr2 As DataRow = dtItens.NewRow
            '------------------linhas Filhas------------------------------------------
            For Each C As DataColumn In dtItens.Columns
                Select Case C.ColumnName
                    Case "Valor"
                        ' Components are valued at their computed total cost and moved in QtdeMov
                        ' units. Any other dtItens column is read from the grid cell of the same
                        ' name, which must exist.
                        dr2.Item(C.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows.Item(row).Cells("CustoTotal"))
                    Case "Qtde"
                        dr2.Item(C.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows.Item(row).Cells("QtdeMov"))
                    Case "Item"
                        dr2.Item(C.ColumnName) = nItem
                    Case Else
                        dr2.Item(C.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows.Item(row).Cells(C.ColumnName))
                End Select
            Next

            '--------------------------------------------------------------------
            dtItens.Rows.Add(dr2)
        Next

    End Sub

    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    '                               Lote
    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    Private Sub RemoveRow(sender As DataGridViewCheckBoxCell, dgr As DataGridViewRow)
        If Not sender.Value Then Exit Sub

        Dim Msg = MessageBox.Show("Confirma a exclusão do Lote?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If Msg = DialogResult.No Then
            sender.Value = False
            FGrade.RefreshEdit()
            Exit Sub
        End If
        ' Lot rows carry fractional items such as 3.01. Their quantities go back to the row whose
        ' Item equals the integer part, 3, including QtdeMax, which InsertLote had reduced.
        Dim nItem As Decimal = FGrade.CurrentRow.Cells("Item").Value
        Dim QtdeT As Decimal = FGrade.CurrentRow.Cells("Qtde").Value
        Dim QtdeMovT As Decimal = FGrade.CurrentRow.Cells("QtdeMov").Value
        Dim Row As Integer = (From r As DataGridViewRow In FGrade.Rows
                              Where r.Cells("Item").Value = CInt(nItem)
                              Select r.Index).FirstOrDefault
        FGrade.Rows(Row).Cells("Qtde").Value += QtdeT
        FGrade.Rows(Row).Cells("QtdeMov").Value += QtdeMovT
        FGrade.Rows(Row).Cells("QtdeMax").Value += QtdeMovT
        ' After the row is removed, the column width is adjusted for a scroll bar that may have
        ' disappeared, and the same column is reselected on the new current row.
        FGrade.Rows.Remove(dgr)

        ResetLastCol()

        With FGrade

            Dim col = .CurrentCell.ColumnIndex
            .LeaveCell = True
            .CurrentCell = FGrade(col, .CurrentRow.Index)
            .CurrentCell.Selected = True
            .Focus()
        End With
    End Sub

    ''' <summary>
    ''' EditedFormattedValue includes the value still being typed in the current row, which
    ''' therefore counts itself. More than one match means a real duplicate.
    ''' </summary>
    Private Function FindCodigo(pCodigo As String, pLote As String, pRow As Integer) As Boolean
        Dim nDup = (From r As DataGridViewRow In FGrade.Rows
                    Where r.Cells("Codigo").EditedFormattedValue = pCodigo And r.Cells("nLote").EditedFormattedValue = pLote).Count
        Return nDup > 1
    End Function

    ''' <summary>
    ''' Used from the lot dialog, whose value is not yet in the grid, so any match at all is a
    ''' duplicate.
    ''' </summary>
    Private Function EDCFindCodigo(pCodigo As String, pLote As String, pRow As Integer) As Boolean
        Dim nDup = (From r As DataGridViewRow In FGrade.Rows
                    Where r.Cells("Codigo").EditedFormattedValue = pCodigo And r.Cells("nLote").EditedFormattedValue = pLote).Count
        Return nDup > 0
    End Function

    ''' <summary>
    ''' Splits part of the current row into a new lot row. For example, with Item 3, QtdeMax 10 and
    ''' FatorConsumo 2, a dialog Qtde of 6 gives movement 3 (≤ 10), and a lot balance of 4 gives
    ''' EstoqueFisico 8. The new row gets Item 3.01 (or max+0.01), and the parent loses 6, 3 and 3.
    ''' </summary>
    Private Function InsertLote(sender As Galdenix.Button) As Boolean     'f3
        Dim F = sender.FindForm
        '==========================================================================
        Dim nItem As Decimal = FGrade.CurrentRow.Cells("Item").Value
        Dim nQtdeMax As Decimal = FGrade.CurrentRow.Cells("QtdeMax").Value
        Dim nFator As Decimal = FGrade.CurrentRow.Cells("FatorConsumo").Value

        Dim nQtdeM As Decimal = F.Controls.Item("Qtde").Text
        Dim nQtdeLoteM As Decimal = F.Controls.Item("EstoqueL").Text

        Dim nQtdeML As Decimal = nQtdeM / nFator
        Dim nQtdeLote = nQtdeLoteM * nFator
        'Se pedir acima do disponível
        If nQtdeMax >= nQtdeML Then
            Dim nRowC = FGrade.CurrentRow.Index
            Dim nRowCount = FGrade.Rows.Count
            ' The next item number is the largest fractional item under the same integer part plus
            ' 0.01. With 3 and 3.01 present it is 3.02.
            Dim nextDec = (From dgr As DataGridViewRow In FGrade.Rows
                           Where CInt(dgr.Cells.Item("Item").Value) = nItem).Max(Function(X) Convert.ToDecimal(X.Cells.Item("Item").Value))
            nextDec += 0.01

            ' When the current row is the last one, Rows.Add appends at index nRowCount. Otherwise
            ' the last row is copied into position nRowC+1 and nRowCount is moved to that index.
            ' Either way nRowCount ends up pointing at the new row.
            If nRowCount = nRowC + 1 Then
                FGrade.Rows.Add()
            Else
                FGrade.Rows.InsertCopy(nRowCount - 1, nRowC + 1)
                nRowCount = nRowC + 1
            End If

            For Each DGC As DataGridViewCell In FGrade.CurrentRow.Cells
                FGrade.Rows.Item(nRowCount).Cells(DGC.OwningColumn.Name).Value = DGC.Value
            Next

            FGrade.CurrentRow.Cells("Qtde").Value -= nQtdeM
            FGrade.CurrentRow.Cells("QtdeMov").Value -= nQtdeML
            FGrade.CurrentRow.Cells("QtdeMax").Value -= nQtdeML

            With FGrade.Rows.Item(nRowCount)
                .Cells("Item").Value = nextDec
                .Cells("nLote").Value = F.Controls.Item("nLote").Text
                .Cells("Qtde").Value = nQtdeM
                .Cells("QtdeMov").Value = nQtdeML
                .Cells("EstoqueFisico").Value = nQtdeLote
                ' Codigo and Produto are painted in the background colour, which hides the
                ' repeated product on lot rows.
                .Cells("Codigo").Style.ForeColor = FGrade.RowsDefaultCellStyle.BackColor
                .Cells("Produto").Style.ForeColor = FGrade.RowsDefaultCellStyle.BackColor
            End With
            CalcLinha(nRowCount)
            CalcLinha(FGrade.CurrentRow.Index)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Pre-fills the lot dialog with the header context and the current row's product.
    ''' </summary>
    Private Function InfoLote(F As Form) As Boolean
        'cab
        F.Controls("PVendaNr").Text = Me.Controls("PVendaNr").Text
        F.Controls("LocalNr").Text = Me.Controls("LocalNr").Text
        F.Controls("UsuarioNr").Text = keyUserNr
        '----Item da linha
        F.Controls("ProdutoNr").Text = FGrade.CurrentRow.Cells.Item("ProdutoNr").FormattedValue
        Return True
    End Function

    Private Sub ShowInsertLote(sender As DataGridViewCheckBoxCell, dgr As DataGridViewRow)
        If Not sender.Value Then Exit Sub

        ' The checkbox is reset before the dialog opens, so it behaves as a button rather than
        ' holding state.
        sender.Value = False
        FGrade.RefreshEdit()
        Using F As New EditControl With {.ShowInTaskbar = False}
            F.ShowForm(dgr.DataGridView, "")
        End Using
    End Sub

    ''' <summary>
    ''' Copies the chosen lot row into the current row only when that code and lot are not already
    ''' in the grid.
    ''' </summary>
    Private Function EscLote(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim boRes = FindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue,
                                            dgr.Cells("nLote").FormattedValue,
                                            FGrade.CurrentRow.Index)
        If boRes = False Then
            For Each DC As DataGridViewCell In dgr.Cells
                FGrade.CurrentRow.Cells.Item(DC.OwningColumn.Name).Value = DC.Value
            Next
        End If
        Return Not boRes
    End Function

    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    '                               Itens
    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    Private Function EDCPosLote(sender As Control) As Boolean
        Return Not EDCFindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue,
                                            sender.Text,
                                            FGrade.CurrentRow.Index)
    End Function

    ''' <summary>
    ''' Fills the dialog controls named after grid columns from the chosen row, in tab order.
    ''' </summary>
    Private Function EDCEscLote(sender As Control, dgr As DataGridViewRow) As Boolean

        Dim boRes = EDCFindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue,
                                             dgr.Cells("nLote").FormattedValue,
                                             FGrade.CurrentRow.Index)
        If boRes = False Then

            Dim obCtr = From C As Control In sender.Parent.Controls.OfType(Of Control)().ToList
                        Where dgr.DataGridView.Columns.Contains(C.Name)
                        Order By C.TabIndex
                        Select C

            '--------------------------------------------------------------------------------------------
            OGrid.Funcs.DGRowOfControls(dgr, obCtr)

        End If

        Return Not boRes
    End Function

    Private Function EDCPosQtde(sender As Control) As Boolean
        ' The quantity entered in the dialog cannot exceed the quantity of the row being split.
        If CDec(sender.Text) > CDec(FGrade.CurrentRow.Cells("Qtde").FormattedValue) Then
            MessageBox.Show(String.Format("Qtde não deve ser maior que Estrutura({0})", FGrade.CurrentRow.Cells.Item("Qtde").FormattedValue), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Validations run in order: the active control, then required fields, then the lot
    ''' requirement, then stock. For example, EstoqueL 5 with Qtde 7 gives -2 and is refused. On
    ''' success the header is locked and the grid is reloaded.
    ''' </summary>
    Private Function ShowItens(sender As Galdenix.Button) As Boolean
        If VDActiveControl() = False Then Return False
        If ExistNullValue() = True Then Return False
        If CInt(Controls.Item("ControlaValidade").Text) = 1 And CStr(Controls.Item("nLote").Text) = "" Then
            MessageBox.Show("Produto exige lote na movimentação de estoque!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Controls.Item("nlote").Focus()
            Return False

        ElseIf CStr(Controls.Item("nlote").Text) <> "" And CDec(Controls.Item("EstoqueL").Text) - CDec(Controls.Item("Qtde").Text) < 0 Then
            MessageBox.Show("Quantidade a ser desmontada não por ser superior ao estoque atual!", "Desmontagem", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Return False

        ElseIf CStr(Controls.Item("nlote").Text) = "" And CDec(Controls.Item("EstoqueP").Text) - CDec(Controls.Item("Qtde").Text) < 0 Then
            MessageBox.Show("Quantidade a ser desmontada não por ser superior ao estoque atual!", "Desmontagem", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Return False
        End If

        ' Every control before the grid in tab order is considered. Only TextBoxes and the
        ' cmdItens button are disabled, so the header cannot change after the items are loaded.
        Dim ctrs = From C As Control In Controls
                   Where C.TabIndex < FGrade.TabIndex


        For Each C As Control In ctrs
            Select Case True
                Case TypeOf C Is TextBox
                    C.Enabled = False
                Case TypeOf C Is Galdenix.Button And C.Name = "cmdItens"
                    C.Enabled = False
            End Select
        Next
        '---------------------------------------------------------------------------------
        Dim nDecimal = CInt(XElement.Parse(Controls.Item("Valor").Tag).@<decimal>)
        Dim nPreco As Decimal = 0
        Dim nQtde As Decimal = 0
        Decimal.TryParse(Controls.Item("PrecoVenda").Text, nPreco)
        Decimal.TryParse(Controls.Item("Qtde").Text, nQtde)
        '--------------------------------------------------
        Controls.Item("Valor").Text = FormatNumber(nPreco * nQtde, nDecimal)
        '--------------------------------------------------
        FGrade.EnterLeave = False

        FGrade.Rows.Clear()
        Dim dt As New DataTable
        Dim XeTag = XElement.Parse(DirectCast(sender, Galdenix.Button).Tag.ToString)
        Dim cmdGet = XeTag.Element("Get")


        ' The button's Get element names the stored query. Element 0 of the result is the SQL, and
        ' element 1 is a comma-separated list of parameter names.
        Dim Qry As String() = DBSQL.Funcs.GetQuery(Me.Name,
                                        cmdGet.@query,
                                        cmdGet.@number)

        If Qry(0) = "" Then Return False
        Dim lstPar = StringToParameters(Qry(1))

        Using Da As New SqlDataAdapter(Qry(0), SQLConnect)
            Da.SelectCommand.Parameters.AddRange(lstPar.ToArray)
            DBSQL.Funcs.ClipDeclare(lstPar)     'clip
            Da.Fill(dt)
        End Using

        '--------------------LOOP linhas
        If dt.Rows.Count > 0 Then
            With dt
                Dim Rows = .Rows
                Dim cols = .Columns
                '--------------------Linhas------------------------------------
                Dim LRows = Rows.Count
                '--------------------FGrade------------------------------------
                Dim rowIndex = 0                        'ponteiro para datarow
                '--------------------------------------------------------------
                '------------------Add Item--------------------------------
                FGrade.Rows.Add(LRows)
                Dim PVendaNr As Decimal = Controls("PVendaNr").Text
                Dim LocalNr As Decimal = Controls("LocalNr").Text
                'Atribui somente as linhas que constarem no dt1 Filhas
                '--------------------Updade grade---------------------------
                For Each D As DataRow In Rows
                    For Each C As DataColumn In cols
                        FGrade.Rows.Item(rowIndex).Cells(C.ColumnName).Value = D.Item(C)
                    Next
                    ' Loaded rows get whole item numbers 1..n. Fractional numbers appear only
                    ' through InsertLote.
                    FGrade.Rows.Item(rowIndex).Cells("Item").Value = rowIndex + 1
                    FGrade.Rows.Item(rowIndex).Cells("PVendaNr").Value = PVendaNr
                    FGrade.Rows.Item(rowIndex).Cells("LocalNr").Value = LocalNr
                    VDCurrentRow(FGrade.Rows(rowIndex))
                    rowIndex += 1

                Next
                Rows.Clear()
                dt.Dispose()
                '----------------------------------------------------------------------------
                FGrade.Enabled = True
                FGrade.LeaveCell = True
                ' Places the cursor on the lot cell of the first row.
                FGrade.CurrentCell = FGrade(FGrade.Columns.Item("nLote").Index, 0)

            End With

        End If

        ' Also returns True when the query returned no rows, leaving the header locked and the
        ' grid empty.
        Return True
    End Function

    Private Function StringToParameters(Qry As String) As List(Of SqlParameter)
        '------------Default = Me,Default = sender.Parent---------------
        Dim lstControls As New List(Of IntPtr)
        Dim arQry = Qry.Split(",")      'Matriz de parametros
        ' For Each keeps iterating the array it started with, so reassigning arQry inside the loop
        ' only shrinks the leftover list.
        For Each F In arQry
            Dim ctrl As IntPtr = OForm.Funcs.FindControlByName(Me, F)
            ' Comparing with Nothing here means comparing with IntPtr.Zero, so only a real handle
            ' counts as a match.
            If ctrl <> Nothing Then
                lstControls.Add(ctrl)
                arQry = arQry.Where(Function(w) w IsNot F).ToArray      'restante manda para null
            End If
        Next

        Dim lstPar As New List(Of SqlParameter)
        DBSQL.Funcs.HandlesParameters(lstControls, lstPar)     'List (of intptr)
        '------------Restante=null--------------------------------
        For Each p In arQry
            lstPar.Add(New SqlParameter("@" & p, DBNull.Value))
        Next
        Return lstPar

    End Function

    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    '                               Negocio Grade
    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    Private Sub DG_NewRow(hwnd As IntPtr, e As DataGridViewCellEventArgs)
        Dim Row As Integer = CType(Control.FromHandle(hwnd), MeGrid.Grid).Rows.Count - 1
        If Row = e.RowIndex Then
            CType(Control.FromHandle(hwnd), MeGrid.Grid).Rows.Add(1)
            ResetLastCol()
        End If
    End Sub

    ''' <summary>
    ''' True only for rows with a whole item number. For example, Item 3 gives 3-3 = 0 and is True,
    ''' while 3.01 gives 0.01 and is False. ReleaseDup and ReleaseCell give the opposite result for
    ''' lot rows.
    ''' </summary>
    Private Function ReleaseDel(sender As DataGridViewRow) As Boolean
        Return ((sender.Cells("Item").Value - CInt(sender.Cells("Item").Value)) = 0)
    End Function

    Private Function ReleaseDup(sender As DataGridViewRow) As Boolean
        Return ((sender.Cells("Item").Value - CInt(sender.Cells("Item").Value)) > 0)
    End Function

    Private Function ReleaseCell(sender As DataGridViewRow) As Boolean
        Return sender.Cells("Item").Value - CInt(sender.Cells("Item").Value) > 0
    End Function

    ''' <summary>
    ''' The tooltip keeps one line per alert reason, separated by vbCr. The lines starting with the
    ''' key are removed, and the alert checkbox stays set only while some reason remains.
    ''' </summary>
    Private Sub RemoveAlerta(cell As DataGridViewCell, startItem As String)
        '--------------------remove item controle-----------------------------------
        Dim lstSroute As List(Of String) = cell.ToolTipText.Split(vbCr).ToList
        For i = lstSroute.Count - 1 To 0 Step -1    'excluir
            If lstSroute(i).StartsWith(startItem) Then lstSroute.RemoveAt(i)
        Next
        cell.ToolTipText = String.Join(vbCr, lstSroute).Trim(vbCr)
        '-------- invisível caso não exista mais itens a validar
        cell.Value = cell.ToolTipText <> ""


    End Sub

    ''' <summary>
    ''' Adds a reason only if no line already starts with that key, so repeated checks never
    ''' duplicate it. The caller sets the checkbox.
    ''' </summary>
    Private Sub AlertAddToolTip(cell As DataGridViewCell, startItem As String, toolMsg As String)
        '----------------------add tooltip-----------------------------------

        Dim lstSroute As List(Of String) = cell.ToolTipText.Split(vbCr).ToList
        For i = lstSroute.Count - 1 To 0 Step -1
            If lstSroute(i).StartsWith(startItem) Then Exit Sub
        Next
        cell.ToolTipText += $"{vbCr}{toolMsg}"
        cell.ToolTipText = cell.ToolTipText.Trim(vbCr)


    End Sub
    ''' <summary>
    ''' Keeps two independent reasons on the Alerta cell: "Lançamento" when the posting day is
    ''' before the last inventory date, and "Controle" when the product requires a lot but has none.
    ''' For example, Dia 01/03 with UInventario 15/03 raises the first one.
    ''' </summary>
    Private Sub VDCurrentRow(DGR As DataGridViewRow)

        With DGR
            '----------------- LÓGICA DO ALERTA lançamento maior que o último inventário------------------------
            If Not (.Cells("UInventario").FormattedValue = "") Then
                If CDate(Controls("Dia").Text) < CDate(.Cells("UInventario").FormattedValue) Then
                    .Cells("Alerta").Value = True
                    AlertAddToolTip(.Cells("Alerta"), "Lançamento", String.Format("Lançamento deve ser maior que data de último Inventário({0})", .Cells("UInventario").FormattedValue))
                Else
                    RemoveAlerta(.Cells("Alerta"), "Lançamento")
                End If
            Else
                RemoveAlerta(.Cells("Alerta"), "Lançamento")
            End If


            If .Cells("ControlaValidade").FormattedValue = "1" And
                .Cells("nLote").FormattedValue = "" Then
                .Cells("Alerta").Value = True
                AlertAddToolTip(.Cells("Alerta"), "Controle", "Controle de Validade, necessário informar Lote")
            Else
                RemoveAlerta(.Cells("Alerta"), "Controle")
            End If

        End With

    End Sub

    ''' <summary>
    ''' Finds the first TextBox selected by its "nullvalue" attribute whose text is empty, names it
    ''' by its caption and moves focus to it.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim boReturn As Boolean = False
        Dim ctrs = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[")
        Dim c = ctrs.Where(Function(X)
                               Return X.Text = ""
                           End Function).FirstOrDefault

        If c IsNot Nothing Then
            boReturn = True
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(c), MessageBoxButtons.OK, MessageBoxIcon.None)
            AGEControls.SetFocusFound(c)
        End If

        Return boReturn

    End Function

    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    '                               Validações
    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    Private Function VDActiveControl() As Boolean
        '----------------não exige da caixa de pesquisa reduzida------------------------
        Dim boReturn As Boolean = True


        ' Only an exact TextBox is validated, so subclasses and other controls pass. On failure
        ' the text is reset to the value stored in its "tag" attribute.
        Select Case True

            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType Is GetType(TextBox)
                boReturn = OForm.Funcs.VDActiveControl(Me.ActiveControl)
                If boReturn = False Then
                    Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else

        End Select

        Return boReturn
    End Function

    ''' <summary>
    ''' The first row with its alert checked blocks the save, and all of its reasons are shown under
    ''' the product code.
    ''' </summary>
    Private Function VDGrade(lastRow As Integer) As Boolean
        Dim dr = (From r As DataGridViewRow In FGrade.Rows
                  Where r.Cells("Alerta").EditedFormattedValue
                  ).FirstOrDefault

        If dr IsNot Nothing Then
            MessageBox.Show(dr.Cells("Alerta").ToolTipText, dr.Cells("Codigo").FormattedValue, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        Return True
    End Function


    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    '                               Fechar
    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
    Private Sub ResetCell(obGrid As MeGrid.Grid)
        If obGrid.CurrentCell IsNot Nothing Then
            If obGrid.CurrentCell.IsInEditMode Then
                obGrid.CancelEdit()
                obGrid.EndEdit()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Detaches the validation handlers of an active TextBox so that a half-typed field cannot
    ''' block closing. An open grid editor has its edit cancelled instead.
    ''' </summary>
    Private Function CheckExitForm() As Control
        Dim ctrType = If(ActiveControl Is Nothing, Nothing, ActiveControl.GetType)

        Select Case True
            Case ctrType Is GetType(TextBox)  'retirar quando for tratado os eventos
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return ActiveControl

            Case ctrType Is GetType(DataGridViewTextBoxEditingControl)
                ResetCell(FGrade)
                Return Nothing
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Any exception while releasing the active control is ignored so that Close always runs.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()

        Catch ex As Exception
        End Try
        Close()
        Return True
    End Function
    ''' <summary>
    ''' Removes the form's stored query, releases its image and rights, clears the menu buttons,
    ''' disposes the form and notifies OForm that it has exited.
    ''' </summary>
    Private Sub Desmontagem_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)

        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

End Class
