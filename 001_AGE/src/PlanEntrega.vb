' Lets a user plan, day by day, how much of each product in a sales contract is to be delivered,
' and turns one day's plan into a sales order. PosContratoNr fixes a period and calls GetItens,
' which loads one row per product with a column per day. PosQtde writes a day cell to
' ContratoVPlan and PosxQtde clears it, while SumColTotalSaldo keeps each row's total and balance
' current. CriarPedidoVenda fills the sales order form from the header and dtContrato.
' UpdateCaller, run with the order's transaction, links that day's plan rows to the new order and
' reloads the grid.
Imports System.Data.SqlClient
Imports System.Globalization

Public Class PlanEntrega
    Private isMouseDown As Boolean = False 'Variável para guardar status do botão do mouse
    Private mouseOffset As Point 'Guarda ultimas coordenadas do Form
    ''' <summary>
    ''' Row index of the last cell entered in FGrade, set by FGrade_CellEnter.
    ''' </summary>
    Private nRowChange As Integer = 0
    ''' <summary>
    ''' Index of the first per-day column in FGrade. Columns before it are fixed, the one at
    ''' nColPeriodo - 1 holds the quantity before the period, and the last column is the row total.
    ''' InitGrade, SumColTotal, SumColTotalSaldo and FGrade_CellEnter all rely on this layout.
    ''' </summary>
    Private nColPeriodo As Integer = 7
    ''' <summary>
    ''' CoR a ser utilizada para a Msg ao Lado do Controle 
    ''' </summary>
    Private ColorTip As Color = Color.Red
    ''' <summary>
    ''' Cor para retorno ao campo após a ValidaçãoM
    ''' </summary>
    Private ColorText As Color = Keyb.BoxText.ColorFore
    'Cor do HText Browse
    Private EleRecebedor As XElement
    Private drAcesso As DataRow
    Private dtItens As DataTable 'DataTable com a ParamQuery de Itens para popular FGrade
    ''' <summary>
    ''' Contract data copied from dtTeclado when a contract is accepted. CriarPedidoVenda reads its
    ''' first row to fill the sales order, so it must be set before an order is created.
    ''' </summary>
    Private dtContrato As DataTable
    Private dtContratoIO As DataTable
    Private dtItemIO As DataTable
    ''' <summary>
    ''' Grid layout template read once in SetComps. InitGrade works on a copy, so repeated searches
    ''' start from the same template.
    ''' </summary>
    Private xmlgrade As XElement
    Private clsReport As New List(Of AGEClass.Reportcls)
    Dim clsTables As New AGETables.PopTables
    Dim clsImage As New AGEFileIO.ControlFile
    Dim clsForm As New AGEForms.AGEForm
    Dim clsCtrls As New AGEForms.FormControls
    Dim clsKeyb As New AGEForms.KeyBoard
    Dim clsCellType As New Keyb.DGCellType
    Dim clsAcesso As AGEClass.Acessocls
    Dim clsRotina As New QSQL.UserApl
    Dim clsDGV As New AGEGrid.DGV
    Dim clsGetTable As New AGETables.GetTables
    Dim clsValue As New AGEForms.AGEValue
    Dim TTipForm As ToolTip
    ''' <summary>
    ''' Bloquer o Flicker do Form
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' Setting WS_EX_COMPOSITED (0x02000000) makes Windows paint the form and its child
            ' controls bottom-up with double buffering.
            Dim cp As System.Windows.Forms.CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' ProcessComandKey: Para Bloquear Setinhas e Tratar o  F10
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <param name="keyData"></param>
    ''' <returns></returns>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message,
                  ByVal keyData As Keys) As Boolean
        Const WM_KEYDOWN As Integer = &H100
        Const WM_SYSKEYDOWN As Integer = &H104
        ' Select Case True takes the first branch whose condition holds, so function keys are
        ' handled before any control-specific rule.
        Select Case True
            ' Unmodified F1 to F9 go to TeclasAcao and are always consumed. F10 is excluded by the
            ' upper bound and reaches the per-control rules below; keys with modifiers also fall
            ' outside this range.
            Case (keyData >= Keys.F1 And keyData < Keys.F10)
                TeclasAcao(keyData)
                Return True
            ' Backspace and Delete always get default processing, so no control-specific rule can
            ' swallow them.
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = Keys.Delete
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else
                ' The dispatch is on the exact type of the focused control. A control derived from
                ' TextBox or DataGridView does not match these branches and gets default
                ' processing.
                Dim CtlAtv As Control = Control.FromHandle(msg.HWnd)
                Dim Ty As System.Type = CtlAtv.GetType()
                Select Case Ty
                    Case Is = GetType(TextBox)
                        Dim TB As System.Windows.Forms.TextBox = CType(CtlAtv, System.Windows.Forms.TextBox)
                        Select Case keyData
                            ' In a single-line box, Tab and Enter both move forward to the next
                            ' tab stop, wrapping at the end. In a multiline box they fall through
                            ' to default processing.
                            Case Keys.Tab, Keys.Enter
                                If Not TB.Multiline Then
                                    Mula.key = Keys.Enter
                                    CtlAtv.Parent.SelectNextControl _
                                    (TB, True, True, False, True)
                                    Return True
                                End If
                            ' Down arrow opens the field's browse list when Keyb.Num.Brw is True;
                            ' otherwise it is processed normally.
                            Case Keys.Down 'A
                                If Keyb.Num.Brw Then
                                    clsCtrls.ClickBrowse(TB, EventArgs.Empty)
                                    Return True
                                Else
                                    Return MyBase.ProcessCmdKey(msg, keyData)
                                End If
                            ' KeybTxtBox decides the remaining keys: True lets the key through to
                            ' default processing, False swallows it.
                            Case Else
                                '13 02 2022
                                Dim Res As Boolean = clsKeyb.KeybTxtBox(TB, New KeyEventArgs(keyData)) 'trata teclas
                                Return If(Res, MyBase.ProcessCmdKey(msg, keyData), True) 'Tratar
                        End Select
                    Case Is = GetType(DataGridViewTextBoxEditingControl)
                        Select Case keyData
                            ' In a grid cell editor, Tab and Enter are always consumed.
                            ' CellTabEnter handles the move and its result is kept in
                            ' Mula.Sucesso.
                            Case Keys.Tab, Keys.Enter
                                Mula.key = Keys.Enter
                                Dim dgv As DataGridView = CType(CtlAtv, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                                Mula.Sucesso = clsDGV.CellTabEnter(dgv.CurrentCell, New KeyEventArgs(keyData))
                                Return True
                            ' Keys.F10 And Keyb.Num.Brw evaluates to F10 when the flag is True
                            ' (True is -1) and to Keys.None when it is False, so this branch
                            ' catches F10 only while Keyb.Num.Brw is True.
                            Case Keys.F10 And Keyb.Num.Brw
                                Dim dgv As DataGridView = CType(CtlAtv, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                                clsDGV.CellBrowse(dgv, New KeyEventArgs(keyData))
                                Return True
                            ' KeybTxtBox's result is stored inverted in Mula.Sucesso: a False
                            ' result swallows the key, True lets default processing run.
                            Case Else
                                '13 02 2022 Sucesso retorna Falso para deixar digitar decimal
                                Mula.Sucesso = Not clsKeyb.KeybTxtBox(CtlAtv, New KeyEventArgs(keyData)) 'Tratar Teclas
                                Return If(Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData)) 'Modo veio de ProcessCmdKey
                        End Select
                    Case Is = GetType(DataGridView)
                        Select Case True
                            ' Enter on a check-box cell, in a grid whose tag has notifybw="1",
                            ' runs ExitCell with that column's header tag and is consumed. Any
                            ' other Enter matches this case without being consumed and gets
                            ' default processing.
                            Case keyData = Keys.Enter
                                Dim TagHeader As XElement = XElement.Parse(CtlAtv.Tag)
                                If TagHeader.@notifybw = "1" Then
                                    If TypeOf CType(CtlAtv, DataGridView).CurrentCell Is DataGridViewCheckBoxCell Then
                                        'Avisa Coluna Tag notifybw
                                        Dim AColumn As String = CType(CtlAtv, DataGridView).CurrentCell.OwningColumn.Name
                                        Dim xElm As XElement = XElement.Parse(CType(CtlAtv, DataGridView).Columns(AColumn).HeaderCell.Tag)
                                        clsDGV.ExitCell(xElm, CType(CtlAtv, DataGridView).CurrentCell, False)
                                        Return True
                                    End If
                                End If
                            ' Mula.key = -27 is set by fgBrowse_PreviewKeyDown on Tab. While it is
                            ' set, a key other than Enter arriving with the grid itself focused is
                            ' swallowed once and the marker is reset to 0.
                            Case Mula.key = -27
                                Mula.key = 0
                                Return True
                        End Select
                    Case Is = GetType(CheckBox)
                        ' Enter on a check box moves to the next tab stop, the same way Tab does.
                        If keyData = Keys.Enter Then
                            CtlAtv.Parent.SelectNextControl(CtlAtv, True, True, False, True)
                            Return True
                        End If
                End Select
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            ' F1 is the only key with an action: it opens the support search in the default
            ' browser, using the form caption as the search term with spaces turned into +.
            Case Keys.F1
                Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
        End Select
    End Sub

    Private Sub PlanEntrega_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetWindowText(tbForms.Rows(0)(0), Handle)
        If clsAcesso Is Nothing Then drAcesso = clsRotina.GetAcesso(AGEClass.APLcls.APLNr, Name, EPC.UserNr, clsAcesso)
        MenuBotoes(0, 0, 1, 0, 0, 0)
        SetCurDecimal(1)
    End Sub

    Private Sub PlanEntrega_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If Debugger.IsAttached Then Programador.DDE.Text = Name & "," & Name & ","
    End Sub

    Private Sub PlanEntrega_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The cached form query is removed by form name before the references below are dropped
        ' and the form is disposed.
        clsGetTable.DelFormQuery(Name)
        TTipForm = Nothing
        fgBrowse.DataSource = Nothing
        BackgroundImage = Nothing
        drAcesso = Nothing
        clsRotina = Nothing
        clsDGV = Nothing
        dtItens = Nothing
        dtItemIO = Nothing
        dtContrato = Nothing
        dtContratoIO = Nothing
        clsReport = Nothing
        clsTables = Nothing
        clsAcesso = Nothing
        clsImage = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing
        ExitForm(Handle.ToInt32)
        MyBase.Dispose()
    End Sub

    Private Sub PlanEntrega_Load(sender As Object, e As EventArgs) Handles Me.Load
        tbForms.Rows.Add(Handle)
        ' If the database connection, background image or XML layouts are missing, the form closes
        ' at once.
        If Not SetComps() Then Close() : Exit Sub
        ' GetParametros must run before PreSerie, because it stores the default series in the
        ' Serie tag that PreSerie reads.
        GetParametros()
        FGrade.BringToFront()
        lbCaption.SendToBack()
        PreSerie(CType(Controls("Serie"), TextBox), XElement.Parse(Controls("Serie").Tag))
    End Sub

    ''' <summary>
    ''' Returns the value for the cell's ReadOnly flag, so True means locked. Columns whose header
    ''' tag has lock="1", every cell while no contract is loaded, and the total column are always
    ''' locked. Any other cell is locked only when its number is negative: -5 is locked, while 12,
    ''' 0, an empty cell or text that does not parse (read as 0) stay editable.
    ''' </summary>
    Private Function LiberaCelula(nRow As Integer, nCol As Integer) As Boolean
        Dim [Lib] As Boolean = True 'Leave
        Dim xElem As XElement = XElement.Parse(FGrade.Columns(nCol).HeaderCell.Tag)
        Dim Saldo As Decimal = 0
        Select Case True
            Case xElem.@lock = "1" 'Sai
            Case Controls("ContratoNr").Text = "" 'Sai
            Case FGrade.Columns(nCol).HeaderText.ToLower = "total"
            Case Else
                Decimal.TryParse(FGrade.Rows(nRow).Cells(nCol).EditedFormattedValue, Saldo)
                [Lib] = Saldo < 0
        End Select
        Return [Lib]
    End Function

    ''' <summary>
    ''' Runs for every cell entered, and through CellMouseClick for every click. It relocks the cell
    ''' and, for a day column, highlights the header and decides whether a sales order can be
    ''' created.
    ''' </summary>
    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter
        Dim Grade As DataGridView
        Grade = FGrade
        If e.RowIndex > -1 Then
            clsDGV.CellEnter(sender, e)
            nRowChange = e.RowIndex
            Grade.CurrentCell.ReadOnly = LiberaCelula(e.RowIndex, e.ColumnIndex)
            ElemColTag(Grade.Columns(e.ColumnIndex))
            ' Day columns run from nColPeriodo up to, but not including, the last column. With 11
            ' columns, indexes 7, 8 and 9 qualify, while 10, the total, does not.
            If e.ColumnIndex >= nColPeriodo And e.ColumnIndex < Grade.Columns.Count - 1 Then
                Grade.Columns(e.ColumnIndex).HeaderCell.Style.BackColor = Color.FromArgb(88, 117, 150)
                Grade.Columns(e.ColumnIndex).HeaderCell.Style.ForeColor = Color.White
                Dim dvm As String = Grade.Columns(e.ColumnIndex).Name
                ' Day columns are named yyyyMMdd, so comparing the name with today's yyyyMMdd
                ' string orders them by date. The date test does not depend on the row, so a
                ' column for a past day counts 0 and disables the order button whatever its cells
                ' hold. For today or later, any non-empty cell enables it.
                Dim Cont As Integer = (From r As DataGridViewRow In FGrade.Rows Where Not r.Cells(dvm).FormattedValue = "" AndAlso dvm >= Now.ToString("yyyyMMdd")).Count
                cmdCriarPedido.Enabled = Cont > 0
            Else
                cmdCriarPedido.Enabled = False
            End If
        End If
        Grade = Nothing
    End Sub

    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        clsDGV.CellLeave(sender, e)
        ' Leaving a day column restores the header colours from column 0, undoing the highlight
        ' set in FGrade_CellEnter.
        If e.ColumnIndex >= nColPeriodo And e.ColumnIndex < FGrade.Columns.Count - 1 Then
            FGrade.Columns(e.ColumnIndex).HeaderCell.Style.BackColor = FGrade.Columns(0).HeaderCell.Style.BackColor
            FGrade.Columns(e.ColumnIndex).HeaderCell.Style.ForeColor = FGrade.Columns(0).HeaderCell.Style.ForeColor
        End If
    End Sub

    Private Sub FGrade_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles FGrade.CellMouseClick
        ' Clicking re-runs the enter logic, so a click on the already-current cell still refreshes
        ' its lock and the order button. Header clicks (row -1) are ignored there.
        FGrade_CellEnter(sender, New DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))
    End Sub

    Private Sub FGrade_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles FGrade.DataError
        ' Having this handler keeps the grid from showing its default error dialog; each error is
        ' marked cancelled.
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Saves the quantity typed into a day cell. The quantity may not exceed the row's current
    ''' Saldo: with Saldo 70, 80 is refused (returns False, nothing written) and 70 is accepted. One
    ''' transaction first updates the unlinked plan row (PedidoNr -1) for this series, contract,
    ''' product and day, and inserts a new row only if none was updated. Returns True when a row was
    ''' written, after the row's total and balance are recomputed.
    ''' </summary>
    Private Function PosQtde(curCell As DataGridViewCell, elem As XElement) As Boolean
        Dim Qtde As Decimal = 0
        Dim Saldo As Decimal = 0
        Decimal.TryParse(FGrade.Rows(curCell.RowIndex).Cells("Saldo").FormattedValue, Saldo)
        Decimal.TryParse(curCell.EditedFormattedValue, Qtde)
        If Saldo < Qtde Then Return False
        With FGrade.Rows(curCell.RowIndex)
            Dim Where As String = "Where Serie=@Serie And ContratoNr=@ContratoNr
 And ProdutoNr=@ProdutoNr And Dia=@Dia and PedidoNr=-1"
            Dim S As String = String.Format("UPDate ContratoVPlan Set Qtde={0},UserAlt={1},Atualizado='{2:yyyyMMdd HH:mm:ss.fff}' {3}",
                                             DBNumber(Qtde), ETL.Global.keyUserNr, Now, Where)
            Dim Res As (Retorno As Integer, Msg As String, Log As String) = (0, "", "")
            Using TransGR = ETL.Global.SQLConnect.BeginTransaction
                Try
                    Dim cmd As New SqlCommand : cmd.CommandText = S : cmd.Connection = ETL.Global.SQLConnect : cmd.Transaction = TransGR
                    Using cmd
                        ' The day is passed as the column name, the yyyyMMdd text that the grid
                        ' columns carry.
                        cmd.Parameters.AddWithValue("@Serie", Controls("Serie").Text)
                        cmd.Parameters.AddWithValue("@ContratoNr", CDec(Controls("ContratoNr").Text))
                        cmd.Parameters.AddWithValue("@ProdutoNr", .Cells("ProdutoNr").Value)
                        cmd.Parameters.AddWithValue("@Dia", curCell.OwningColumn.Name)
                        Res.Retorno = cmd.ExecuteNonQuery
                        ' No unlinked row exists for that day yet. The same command, with its
                        ' parameters kept, is reused to insert one with an empty order series and
                        ' PedidoNr -1.
                        If Res.Retorno = 0 Then

                            S = String.Format("Insert Into ContratoVPlan (Serie,ContratoNr,ProdutoNr,Dia,Qtde,SeriePedido,PedidoNr,UserCad,Cadastrado)
 Values(@Serie,@ContratoNr,@ProdutoNr,@Dia,
 {0},'',-1, {1},'{2:yyyyMMdd HH:mm:ss.fff}')",
                                         DBNumber(Qtde), ETL.Global.keyUserNr, Now)
                            cmd.CommandText = S
                            Res.Retorno = cmd.ExecuteNonQuery
                            If Res.Retorno = 0 Then
                                Throw New AGEClass.DataException("Não foi possível gravar lançamento")
                            End If
                        End If
                    End Using
                    TransGR.Commit()
                Catch ex As AGEClass.DataException
                    ' Both kinds of failure roll back. Only unexpected errors get a log entry, and
                    ' for those the user sees a generic message.
                    TransGR.Rollback() : Res.Retorno = 0 : Res.Msg = ex.Message
                Catch ex As Exception
                    TransGR.Rollback() : Res.Retorno = 0 : Res.Msg = "Não foi possível gravar lançamento" : Res.Log = String.Format("{0}-PosQtde{1}{2}", Name, vbCr, ex.Message)
                End Try
            End Using
            If Res.Log <> "" Then AGESaveLog(String.Format("{0}-PosxQtde", Name), Res.Msg, Res.Log)
            If Res.Retorno = 0 Then
                MessageBox.Show(Res.Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Else
                ' On success, the total and Saldo are recomputed from the edited values.
                SumColTotalSaldo(curCell.RowIndex)
            End If
            Return Res.Retorno > 0
        End With
    End Function

    ''' <summary>
    ''' Removes every ContratoVPlan row for this series, contract, product and day, with no PedidoNr
    ''' condition and outside a transaction. Deleting zero rows counts as failure and shows a
    ''' message. Success empties the cell and recomputes the row.
    ''' </summary>
    Private Function PosxQtde(curCell As DataGridViewCell, elem As XElement) As Boolean
        ' A DBNull cell had nothing loaded for that day, so there is nothing to delete and
        ' clearing counts as done. Mono keeps an emptied cell's text ("") as its value.
        If IsDBNull(curCell.Value) OrElse CStr(curCell.Value) = "" Then Return True
        Dim Where As String = "Where Serie=@Serie And ContratoNr=@ContratoNr
 And ProdutoNr=@ProdutoNr And Dia=@Dia"
        Dim S As String = String.Format("Delete From ContratoVPlan {0}", Where)
        Dim Res As (Retorno As Integer, Msg As String, Log As String) = (0, "", "")
        Try
            Dim cmd As New SqlCommand : cmd.CommandText = S : cmd.Connection = ETL.Global.SQLConnect
            Using cmd
                cmd.Parameters.AddWithValue("@Serie", Controls("Serie").Text)
                cmd.Parameters.AddWithValue("@ContratoNr", CDec(Controls("ContratoNr").Text))
                cmd.Parameters.AddWithValue("@ProdutoNr", FGrade.Rows(curCell.RowIndex).Cells("ProdutoNr").Value)
                cmd.Parameters.AddWithValue("@Dia", curCell.OwningColumn.Name)
                Res.Retorno = cmd.ExecuteNonQuery
                If Res.Retorno = 0 Then
                    Throw New AGEClass.DataException("Não foi possível limpar lançamento")
                End If
            End Using
        Catch ex As AGEClass.DataException
            Res.Retorno = 0 : Res.Msg = ex.Message
        Catch ex As Exception
            Res.Retorno = 0 : Res.Msg = "Não foi possível gravar lançamento" : Res.Log = String.Format("{0}-PosQtde{1}{2}", Name, vbCr, ex.Message)
        End Try
        If Res.Log <> "" Then AGESaveLog(String.Format("{0}-PosxQtde", Name), Res.Msg, Res.Log)
        If Res.Retorno = 0 Then
            MessageBox.Show(Res.Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        Else
            ' The cleared cell holds nothing to delete when the grid validates it again on leaving.
            curCell.Value = DBNull.Value
            SumColTotalSaldo(curCell.RowIndex)
        End If
        Return Res.Retorno > 0
    End Function

#Region "FGBrowse"
    ''' <summary>
    ''' A double-click is forwarded to DGVNavKeyDown as an Enter key.
    ''' </summary>
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus
        ' The browse grid's tag names, in datafield, the control it serves. Only a TextBox target
        ' gets its Leave handler attached.
        Dim ElemBrowse As XElement = XElement.Parse(sender.tag)
        Select Case True
            Case TypeOf (Controls(ElemBrowse.@datafield)) Is TextBox
            Case Else
                Exit Sub
        End Select
        ' Removing before adding keeps repeated focus from attaching TxtLost more than once.
        RemoveHandler CType(Controls(ElemBrowse.@datafield), TextBox).Leave, AddressOf clsCtrls.TxtLost
        AddHandler CType(Controls(ElemBrowse.@datafield), TextBox).Leave, AddressOf clsCtrls.TxtLost
    End Sub

    ''' <summary>
    ''' When the browse grid serves a grid, Tab and Shift+Tab put the cell's stored value back into
    ''' the editor and set Mula.key to Escape. Plain Tab then refocuses the editor and sets Mula.key
    ''' to -27, the marker that ProcessCmdKey's grid branch consumes.
    ''' </summary>
    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim NxtCtrl As Boolean = False
        Select Case e.KeyData
            Case Keys.Tab 'OK
                NxtCtrl = True 'Marcador para tratar quando entra novamente no campo
            Case Keys.Tab Or Keys.Shift
                NxtCtrl = True
        End Select
        If NxtCtrl Then
            Dim ElemBrowse As XElement = XElement.Parse(fgBrowse.Tag)
            Select Case True
                Case TypeOf (Controls(ElemBrowse.@datafield)) Is DataGridView
                Case Else
                    Exit Sub
            End Select
            With CType(Controls(ElemBrowse.@datafield), DataGridView)
                .EditingControl.Text = .CurrentCell.Value
                Mula.key = Keys.Escape
                If e.KeyData = Keys.Tab Then
                    .EditingControl.Focus()
                    Mula.key = -27
                End If
            End With
        End If
    End Sub
#End Region
#Region "FGRADE"
    ''' <summary>
    ''' Fills Serie with the defaultvalue from its tag only when Serie is empty, so a series already
    ''' typed is kept. Always returns True.
    ''' </summary>
    Private Function PreSerie(sender As TextBox, Elem As XElement) As Boolean
        Dim PreConfirmou As Boolean = True
        Controls("Serie").Text = IIf(Controls("Serie").Text = "", Elem.@defaultvalue, Controls("Serie").Text)
        Return PreConfirmou
    End Function

#End Region
    ''' <summary>
    ''' Resets the form for a new contract. It abandons any pending cell edit, drops the loaded
    ''' items, clears the controls SelectControls picks from ContratoNr onward, restores the default
    ''' series, empties the grid, re-enables the header and returns focus to ContratoNr.
    ''' </summary>
    Private Sub CancelInput()
        If FGrade.IsCurrentCellDirty Then FGrade.CancelEdit()
        dtItens = Nothing
        Dim ctrls As IEnumerable(Of Control) = clsForm.SelectControls _
        (Me.Controls, Controls("contratonr").Name, Controls.Count - 1, "notify", "~")
        clsCtrls.ClearCtrls(ctrls)
        clsCtrls.MCControls(ctrls)
        PreSerie(CType(Controls("Serie"), TextBox), XElement.Parse(Controls("Serie").Tag))
        With FGrade
            .Rows.Clear()
            .Columns.Clear()
        End With
        EnabledHeader(True)
        Controls("ContratoNr").Focus()
    End Sub

    ''' <summary>
    ''' Prepares the form and returns False when there is no database connection, no background
    ''' image (width 0), the XML controls fail to load, or the GRPlanEntrega layout is missing. The
    ''' form takes the image's size and is centred in mdiRect. The close label sits 2 pixels in from
    ''' the top-right corner, and the caption label fills the rest of the top strip.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim TemElem As Boolean = False
        If CheckBDConect() Then
            Dim bkImage As Size = New Size
            BackgroundImage = clsForm.FormImage(Name & ".png", bkImage)
            If bkImage.Width = 0 Then Return TemElem
            ' With a 1000-wide area and an 800-wide image, the form's left edge is at 100.
            Location = New Point((mdiRect.Width - bkImage.Width) / 2, (mdiRect.Height - bkImage.Height) / 2)
            lbClose.Location = New Point(bkImage.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Point(2, 2)
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
            Size = bkImage
            SetDecimais()
            TemElem = clsCtrls.InitXmlCtrls(Me.Controls, Name, New Size(16, 16), 1)
            If TemElem Then
                xmlgrade = OpenXElement("GRPlanEntrega") 'Grade
                TemElem = xmlgrade IsNot Nothing
                If TemElem Then
                    GradeStyle(FGrade, "Blue")
                    ' fgBrowse is styled with the form's font by swapping that font into the
                    ' shared DGVBlue style and restoring the previous font right after, so later
                    ' users of DGVBlue keep its own font.
                    Dim Font As Font = AGEClass.DGVBlue.Font
                    AGEClass.DGVBlue.Font = Me.Font
                    GradeStyle(fgBrowse, "Blue")
                    AGEClass.DGVBlue.Font = Font
                    TTipForm = New ToolTip
                    TTipForm.AutoPopDelay = 5000
                    TTipForm.InitialDelay = 1000
                    TTipForm.ReshowDelay = 500
                    TTipForm.ShowAlways = True
                    TTipForm.IsBalloon = True
                    lbCaption.SendToBack()
                    FGrade.BringToFront()
                End If
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        Return TemElem
    End Function

    ''' <summary>
    ''' Builds FGrade's columns from the query's columns, using a copy of the layout template. The
    ''' template's last node describes a day column. For each day column from nColPeriodo to the one
    ''' before last, its caption becomes the date as dd/MM/yyyy, datafield and focusfound become the
    ''' column name, and it is appended. With 11 query columns, the loop covers 7 to 9.
    ''' </summary>
    Private Function InitGrade(dtCols As DataColumnCollection) As Boolean
        Dim ok As Boolean = True
        With FGrade
            .Rows.Clear()
            .Columns.Clear()
            ' Cells are locked one by one on entering (CellEnter); Mono keeps every cell of a
            ' read-only row read-only whatever the cell says, so rows start editable.
            .ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
            Dim xElem As XElement = New XElement(xmlgrade)
            Dim Last As Integer = xElem.Nodes().Count - 1
            Dim elemt As XElement = xElem.Nodes(Last)
            Dim UCol As Integer = dtCols.Count - 1
            Dim nCol As Integer = 0
            For nCol = nColPeriodo To UCol - 1
                Dim D As Date = Date.ParseExact(dtCols(nCol).ColumnName, "yyyyMMdd", CultureInfo.InvariantCulture)
                elemt.@caption = D.ToString("dd/MM/yyyy")
                elemt.@datafield = dtCols(nCol).ColumnName
                elemt.@focusfound = elemt.@datafield
                ' elemt already has a parent, so each Add appends a copy holding the attributes
                ' set in this pass.
                xElem.Add(elemt)
            Next
            ' After the loop, nCol is one past its end (10 in the example), the last query column.
            ' That column becomes the total and keeps its raw name as caption.
            elemt.@caption = dtCols(nCol).ColumnName
            elemt.@datafield = dtCols(nCol).ColumnName
            elemt.@focusfound = elemt.@datafield
            xElem.Add(elemt)
            ' The template node is removed only after all copies have been made from it.
            xElem.Nodes(Last).Remove()
            ' The node at nColPeriodo - 1 gets the caption "< " plus the first day's date, marking
            ' quantities before the period.
            elemt = xElem.Nodes(nColPeriodo - 1)
            Dim D1 As Date = Date.ParseExact(dtCols(nColPeriodo).ColumnName, "yyyyMMdd", CultureInfo.InvariantCulture)
            elemt.@caption = "< " & D1.ToString("dd/MM/yyyy")
            'Grade Somente Leitura
            ok = clsDGV.XmlDGV(FGrade, xElem, 1, DataGridViewColumnSortMode.NotSortable, 0)
            'Torna visiveis os controles da Grade
            clsCtrls.VisibleControls(clsForm.SelectCtrls(Controls, "relation", {"FG"}), True)
        End With
        Return ok
    End Function

    ''' <summary>
    ''' Adds one empty row per loaded item. Freezing Produto keeps it, and every column to its left,
    ''' in view while the day columns scroll.
    ''' </summary>
    Private Sub InitGradeRows(nRows As Integer)
        With FGrade
            .Rows.Clear()
            .Rows.Add(nRows)
            .Columns("Produto").Frozen = True
            .ClearSelection()
        End With
    End Sub

    Private Sub GetParametros()
        ' The default series is the Serie of the Contadores row with PVendaNr 0 and Doc
        ' 'ContratoVenda'. It is stored as defaultvalue in the Serie tag for PreSerie.
        Dim Elem As XElement = XElement.Parse(Controls("Serie").Tag)
        Elem.@defaultvalue = EXECSQL("Select Serie From Contadores Where PVendaNr=0 And Doc='ContratoVenda'", Nothing, "")
        Controls("Serie").Tag = Elem.ToString
    End Sub

    ''' <summary>
    ''' Passes the selected fgBrowse row's report and params, joined by a tab, to FReport through
    ''' Mula.argReport. It then clears the value so the next report starts without them.
    ''' </summary>
    Private Sub ProcReport()
        With fgBrowse
            Mula.argReport = .CurrentRow.Cells("report").FormattedValue & vbTab & .CurrentRow.Cells("params").FormattedValue
        End With
        Cursor.Current = Cursors.WaitCursor
        FReport.MontarReport(Controls, Nothing, "", 1, "")
        Mula.argReport = ""
        FReport.Dispose()
    End Sub

    ''' <summary>
    ''' Sets the planning period for the contract just accepted and loads its grid. De starts as
    ''' today, or becomes Inicio if today is past TerminoP. Ate is TerminoP when that is at most 366
    ''' days after De, otherwise De plus 365 days: a 400-day remainder gives De + 365, a 366-day one
    ''' gives TerminoP. The header then stays disabled until CancelInput re-enables it.
    ''' </summary>
    Private Function PosContratoNr(sender As TextBox, elem As XElement) As Boolean
        Dim bo As Boolean = True
        ' dtTeclado is copied, so later changes to it do not affect the contract data used by
        ' CriarPedidoVenda.
        dtContrato = dtTeclado.Copy
        Controls("De").Text = Now.ToShortDateString
        Dim nDias As Integer = DateDiff("d", CDate(Controls("De").Text), CDate(Controls("TerminoP").Text))
        If nDias < 0 Then Controls("De").Text = Controls("Inicio").Text
        If DateDiff("d", CDate(Controls("De").Text), CDate(Controls("TerminoP").Text)) > 366 Then
            Controls("Ate").Text = DateAdd(DateInterval.Day, 365, CDate(Controls("De").Text)).ToShortDateString
        Else
            Controls("Ate").Text = CDate(Controls("TerminoP").Text).ToShortDateString
        End If
        GetItens()
        clsCtrls.DGVActiveCell(FGrade, 0, "Saldo")
        EnabledHeader(False)
        Return bo
    End Function

    Private Sub EnabledHeader(bo As Boolean)
        ' Every control whose TabIndex lies between Serie's and TerminoP's, both included, is
        ' switched. The ordering does not change the result.
        For Each Ctl As Control In From C As Control In Controls Where C.TabIndex >= Controls("Serie").TabIndex And C.TabIndex <= Controls("TerminoP").TabIndex Order By C.TabIndex
            Ctl.Enabled = bo
        Next
    End Sub

    ''' <summary>
    ''' Dropping dtContrato leaves CriarPedidoVenda without contract data until a contract is
    ''' accepted again.
    ''' </summary>
    Private Function PosxContratoNr(sender As TextBox, elem As XElement) As Boolean
        Dim bo As Boolean = True
        dtContrato = Nothing
        Return bo
    End Function

    ''' <summary>
    ''' Accepts De only with a contract loaded and when De is not before Inicio. The first failing
    ''' rule shows its message and returns False.
    ''' </summary>
    Private Function PosDe(sender As TextBox, elem As XElement) As Boolean
        Dim bo As Boolean = True
        Select Case True
            Case Controls("ContratoNr").Text = ""
                MessageBox.Show("Necessário Informar Contrato.", Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                bo = False
            Case CDate(sender.Text) < CDate(Controls("Inicio").Text)
                MessageBox.Show("Data Inicial de Planejamento deve ser maior que Início do Contrato", Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                bo = False
        End Select
        Return bo
    End Function

    ''' <summary>
    ''' Accepts Ate only with a contract loaded, a period of at most 366 days from De (367 is
    ''' refused) and Ate not after TerminoP, checked in that order.
    ''' </summary>
    Private Function PosAte(sender As TextBox, elem As XElement) As Boolean
        Dim bo As Boolean = True
        Select Case True
            Case Controls("ContratoNr").Text = ""
                MessageBox.Show("Necessário Informar Contrato.", Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                bo = False
            Case DateDiff("d", CDate(Controls("De").Text), CDate(Controls("Ate").Text)) > 366
                MessageBox.Show("Período de Planejamento deve ser menor ou igual a 366 dias", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                bo = False
            Case CDate(sender.Text) > CDate(Controls("TerminoP").Text)
                MessageBox.Show("Data Final de Planejamento deve ser menor que Previsão de Término do Contrato", Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                bo = False
        End Select
        Return bo
    End Function

    ''' <summary>
    ''' Loads the plan for the chosen period. The query comes from the form query named by
    ''' cmdPesquisar's tag; control placeholders are filled from the form's controls, then :ptCols:
    ''' with the day columns. Returns False, leaving the export button hidden, when no query is
    ''' found or the query fails or returns no rows. Otherwise it rebuilds the grid, copies each
    ''' row, computes its total and Saldo, and shows export.
    ''' </summary>
    Private Function GetItens() As Boolean
        Dim ok As Boolean = True
        Controls("cmdExportar").Visible = False
        Dim xElmC As XElement = XElement.Parse(cmdPesquisar.Tag)
        Dim fQuery As String() = clsGetTable.GetFormQuery(Name, xElmC.@<get>, xElmC.@getcodigo)
        If fQuery(0) = "" Then Return Not ok
        Dim strParamQuery As String = clsValue.ReplaceCtrlString(Controls, fQuery(0), fQuery(1), 1, ":")
        strParamQuery = MountPTCols(strParamQuery)
        dtItens = RetDataTable(strParamQuery, Nothing, Nothing, 1, True, True)
        If dtItens Is Nothing Then Return Not ok
        If dtItens.Rows.Count = 0 Then Return Not ok
        ok = InitGrade(dtItens.Columns)
        InitGradeRows(dtItens.Rows.Count)
        Dim i As Integer = 0
        For Each row As DataRow In dtItens.Rows
            ' ISaldo keeps the balance as loaded (the contract less what is planned after the
            ' period). It must be filled before the row is copied to the grid, because
            ' SumColTotalSaldo shows Saldo as ISaldo less the row's total.
            row("ISaldo") = row("Saldo")
            dtrowTodgrow(row, FGrade.Rows(i))
            SumColTotalSaldo(i)
            i += 1
        Next
        Controls("cmdExportar").Visible = True
        Return ok
    End Function

#Region "Comandos"

    ''' <summary>
    ''' Checks contract, De and Ate in that order, giving each missing field its own message and
    ''' focus. Only with all three filled is the plan reloaded.
    ''' </summary>
    Private Sub cmdPesquisar_Click(sender As Object, e As EventArgs) Handles cmdPesquisar.Click
        Select Case True
            Case Controls("ContratoNr").Text = ""
                MessageBox.Show("Necessário Informar Contrato.", Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Controls("ContratoNr").Focus()
            Case Controls("De").Text = ""
                MessageBox.Show("Necessário Informar Data Inicial do Planejamento", Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Controls("De").Focus()
            Case Controls("Ate").Text = ""
                MessageBox.Show("Necessário Informar Data Final do Planejamento", Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Controls("Ate").Focus()
            Case Else
                GetItens()
        End Select
    End Sub

    ''' <summary>
    ''' Writes into the total column the sum of the absolute values of the day cells, plus the
    ''' signed value of the column before the period. It works like SumColTotalSaldo but does not
    ''' touch Saldo.
    ''' </summary>
    Private Sub SumColTotal(nRow As Integer)
        Dim nColT As Integer = FGrade.Columns.Count - 1
        Dim Total As Decimal = 0
        Dim Val As Decimal = 0
        For i = nColPeriodo To nColT - 1
            Decimal.TryParse(FGrade.Rows(nRow).Cells(i).EditedFormattedValue, Val)
            Total += Math.Abs(Val)
        Next
        Decimal.TryParse(FGrade.Rows(nRow).Cells(nColPeriodo - 1).EditedFormattedValue, Val)
        Total += Val
        FGrade.Rows(nRow).Cells(nColT).Value = Total
    End Sub

    ''' <summary>
    ''' Total is the sum of each day cell's absolute value plus the before-period value as it is;
    ''' Saldo = ISaldo - Total. With ISaldo 100, 20 before the period and day cells 10 and -5, the
    ''' total is 35 and Saldo is 65. Empty or non-numeric cells count as 0.
    ''' </summary>
    Private Sub SumColTotalSaldo(nRow As Integer)
        Dim nColT As Integer = FGrade.Columns.Count - 1
        Dim Total As Decimal = 0
        Dim Val As Decimal = 0
        For i = nColPeriodo To nColT - 1
            Decimal.TryParse(FGrade.Rows(nRow).Cells(i).EditedFormattedValue, Val)
            Total += Math.Abs(Val)
        Next
        Decimal.TryParse(FGrade.Rows(nRow).Cells(nColPeriodo - 1).EditedFormattedValue, Val)
        Total += Val
        FGrade.Rows(nRow).Cells(nColT).Value = Total
        Decimal.TryParse(FGrade.Rows(nRow).Cells("ISaldo").EditedFormattedValue, Val)
        FGrade.Rows(nRow).Cells("Saldo").Value = (Val - Total)
    End Sub

    ''' <summary>
    ''' Replaces every :ptCols: placeholder, ignoring case, with the day-column list PTAnoMesDia
    ''' builds for De to Ate.
    ''' </summary>
    Private Function MountPTCols(StrQry As String) As String
        StrQry = Replace(StrQry, ":ptCols:", PTAnoMesDia(CDate(Controls("De").Text), CDate(Controls("Ate").Text)), 1, -1, CompareMethod.Text)
        Dim n As Integer = DateDiff("d", Controls("De").Text, Controls("Ate").Text) + 1
        Return StrQry
    End Function

    Private Sub cmdCriarPedido_Click(sender As Object, e As EventArgs) Handles cmdCriarPedido.Click
        Cursor = Cursors.WaitCursor
        CriarPedidoVenda()
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Builds a sales order for the day of the current grid column. It reuses an open PedidoVenda
    ''' form or opens one owned by this form's owner, clears it, fills this form's EmitidoEm,
    ''' PrevisaoEntrega and ContratoSerie, then copies header fields and dtContrato's first row to
    ''' same-named controls on the order. Default keys are resolved through GetKeysControls, and any
    ''' failed lookup clears the order and stops. CriarPedido then runs with UpdateCaller attached.
    ''' </summary>
    Private Sub CriarPedidoVenda()
        Dim cPV As PedidoVenda = CType(Application.OpenForms.Cast(Of Form).Where(Function(x) x.Name = PedidoVenda.Name).FirstOrDefault, PedidoVenda)
        If cPV Is Nothing Then cPV = New PedidoVenda : cPV.Show(Owner)
        PositionForm(Handle, cPV.Handle)
        cPV.LimparPedido(False)
        FGrade.Focus()
        Controls("EmitidoEm").Text = Now.ToString("dd/MM/yyyy")
        ' The current column's yyyyMMdd name becomes the expected delivery date, so the current
        ' cell must be in a day column; the order button is only enabled there.
        Controls("PrevisaoEntrega").Text = CStr(Date.ParseExact(FGrade.CurrentCell.OwningColumn.Name, "yyyyMMdd", CultureInfo.InvariantCulture))
        Controls("ContratoSerie").Text = Controls("Serie").Text
        'Modifica Controles Cabeçalho
        Dim lControls As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "notify", {".pv."}, "[")
        For Each Ctrl As Control In lControls
            cPV.Controls(Ctrl.Name).Text = Ctrl.Text
        Next
        'Copia Dados dtContrato para Pedido
        For Each col As DataColumn In dtContrato.Columns
            ' Columns without a same-named control on the order are skipped.
            If cPV.Controls(col.ColumnName) IsNot Nothing Then cPV.Controls(col.ColumnName).Text = dtContrato.Rows(0)(col.ColumnName).ToString
        Next
        With cPV
            Dim LKPDefault As New List(Of Control) From {.Controls("OperacaoNr"), .Controls("UsoNr"), .Controls("TransacaoNr"),
                .Controls("PVendaNr"), .Controls("ColaboradorNr")}
            ' The contract's seller, price table, transport, plan and payment fields are filled
            ' only after the operation-level keys resolve. They are resolved themselves before the
            ' delivery panel is filled.
            If GetKeysControls(LKPDefault) Then
                Dim strFields As String() = {"VendedorNr", "TabelaPrecoNr", "DTransporte",
                        "Transporte", "Plano", "FormaPagtoNr"}
                For Each fld As String In strFields
                    .Controls(fld).Text = dtContrato.Rows(0)(fld).ToString
                Next
                Dim LKPlano As New List(Of Control) From {.Controls("VendedorNr"), .Controls("TabelaPrecoNr"), .Controls("Plano"), .Controls("FormaPagtoNr")}
                If GetKeysControls(LKPlano) Then
                    Dim Entrega As Panel = CType(.Controls("dkEntrega").Controls("BEntrega"), Panel)
                    For Each ctrl As Control In Entrega.Controls
                        If dtContrato.Columns().Contains(ctrl.Name) Then ctrl.Text = dtContrato.Rows(0)(ctrl.Name).ToString
                    Next
                Else  'Para VendedorNr, etc...
                    cPV.LimparPedido(False)
                    Exit Sub
                End If
            Else 'Para OperacaoNr, PVendaNr, etc...
                cPV.LimparPedido(False)
                Exit Sub
            End If
        End With

        ' The current cell is remembered so the selection and position can be restored after
        ' CriarPedido. All rows are selected before the grid is passed to it.
        Dim nRow As Integer = FGrade.CurrentCell.RowIndex
        Dim nCol As Integer = FGrade.CurrentCell.ColumnIndex
        For Each row As DataGridViewRow In FGrade.Rows
            row.Selected = True
        Next
        ' A delegate built anew for the same method and instance compares equal, so the
        ' RemoveHandler below detaches the handler added here.
        AddHandler cPV.UpdateCompleted, New PedidoVenda.UpdateHandler(AddressOf UpdateCaller)
        Dim res As (Retorno As Integer, Msg As String, Nome As String) = cPV.CriarPedido(Handle, FGrade, FGrade.CurrentCell.OwningColumn.Name)
        RemoveHandler cPV.UpdateCompleted, New PedidoVenda.UpdateHandler(AddressOf UpdateCaller)
        If res.Msg <> "" Then MessageBox.Show(res.Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        FGrade.ClearSelection()
        FGrade.Rows(nRow).Selected = True
        FGrade.CurrentCell = FGrade(nCol, nRow)
        cPV.LimparPedido(False)
        FGrade.Focus()
        If FGrade.EditingControl IsNot Nothing Then FGrade.EditingControl.Select()
    End Sub

    ''' <summary>
    ''' Runs with the transaction it is given. It takes the order's PrevisaoEntrega as the day
    ''' column and, for each grid row with a value there, links the still unlinked plan row (empty
    ''' SeriePedido, PedidoNr -1) to the new order's series and number. If any row cannot be
    ''' updated, the whole transaction rolls back. When all rows succeed, it commits here and
    ''' reloads the plan.
    ''' </summary>
    Private Sub UpdateCaller(Hwnd As IntPtr, Trans As SqlTransaction, ByRef res As (Retorno As Integer, Msg As String, Log As String))
        Dim cPV As Form = CType(Control.FromHandle(Hwnd), Form)
        Dim dPrevEntrega As Date = CDate(cPV.Controls("PrevisaoEntrega").Text)
        Dim sColI As String = dPrevEntrega.ToString("yyyyMMdd")
        ' A delivery date outside the loaded period has no column. The message is set, and the
        ' transaction is neither committed nor rolled back here.
        If dtItens.Columns(sColI) Is Nothing Then
            res.Msg = String.Format("Não encontrado dia {0}", sColI)
            Exit Sub
        End If
        Dim S As String = String.Format("UPDate ContratoVPlan Set SeriePedido=@SeriePedido,PedidoNr=@PedidoNr,UserAlt={0},
Atualizado='{1:yyyyMMdd HH:mm:ss.fff}' Where Serie=@Serie And ContratoNr=@ContratoNr And ProdutoNr=@ProdutoNr And Dia=@Dia And SeriePedido='' And PedidoNr=-1", ETL.Global.keyUserNr, Now)
        Try
            Dim cmd As New SqlCommand : cmd.CommandText = S : cmd.Connection = ETL.Global.SQLConnect
            cmd.Transaction = Trans
            Using cmd
                For Each nRow As DataGridViewRow In FGrade.Rows
                    If nRow.Cells(sColI).FormattedValue = "" Then Continue For 'Não buscar porque não tem valor na Planilha
                    cmd.Parameters.AddWithValue("@SeriePedido", cPV.Controls("Serie").Text)
                    cmd.Parameters.AddWithValue("@PedidoNr", CDec(cPV.Controls("PedidoNr").Text))
                    cmd.Parameters.AddWithValue("@Serie", Controls("Serie").Text)
                    cmd.Parameters.AddWithValue("@ContratoNr", DBNumber(Controls("ContratoNr").Text))
                    cmd.Parameters.AddWithValue("@ProdutoNr", nRow.Cells("ProdutoNr").Value)
                    cmd.Parameters.AddWithValue("@Dia", dPrevEntrega)
                    ' Parameters are cleared after each row so AddWithValue can add them again for
                    ' the next one.
                    res.Retorno = cmd.ExecuteNonQuery : cmd.Parameters.Clear()
                    If res.Retorno = 0 Then
                        Throw New AGEClass.DataException(String.Format("Não foi possível Editar Planejamento Produto {0}", nRow.Cells("Produto").FormattedValue))
                    End If
                Next
            End Using
            ' The commit happens here, so the transaction is finished before control returns to
            ' the caller.
            Trans.Commit()
            res.Msg = String.Format("Pedido gerado com o nº {0}-{1}", cPV.Controls("Serie").Text, cPV.Controls("PedidoNr").Text)
            ' Reloading re-reads the plan through cmdPesquisar's checks, so the grid shows the
            ' rows now linked.
            RefreshPlanejamento()
        Catch ex As AGEClass.DataException
            Trans.Rollback() : res.Retorno = 0 : res.Msg = ex.Message
        Catch ex As Exception
            Trans.Rollback() : res.Retorno = 0 : res.Msg = "Não foi possível Editar Planejamento." : res.Log = String.Format("{0}-UpdatePlanejamento{1}{2}", Name, vbCr, ex.Message)
        End Try
        If res.Log <> "" Then AGESaveLog(String.Format("{0}-UpdateCaller", Name), res.Msg, res.Log)
    End Sub

    Private Sub RefreshPlanejamento()
        cmdPesquisar_Click(cmdPesquisar, EventArgs.Empty)
    End Sub

#End Region

#Region "Controles-Sistema"
    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Double-clicking the caption recentres the form in mdiRect.
        Location = New Point((mdiRect.Width - Width) / 2, (mdiRect.Height - Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' The offset is the negated click point. With a click at (30, 10) and the cursor at screen
        ' (500, 300), the form moves to (470, 290).
        mouseOffset = New Point(-e.X, -e.Y) 'Pega referências de Coordenadas
        isMouseDown = True 'Ativa status de MouseDown
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y) 'Pega Novas Coordenadas
            Location = mousePos 'Move Form
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False 'Desativa status do MouseDown
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' Validation handlers are detached first, so losing focus while the form closes does not
        ' run field or cell validation.
        If TypeOf Me.ActiveControl Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If
        RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating
        Close()
    End Sub
#End Region

    Private Sub cmdExportar_Click(sender As Object, e As EventArgs) Handles cmdExportar.Click
        ' The export title names the series, the contract and the planned period.
        Dim Title As String = "Contrato " & Controls("Serie").Text & " - " & Controls("ContratoNr").Text & " | Planejamento de " & Controls("de").Text & " a " & Controls("ate").Text
        ExpExcelFull(FGrade, Title, "", 0, Nothing)
    End Sub

    Private Sub XBrowse()
        ' Re-reads the XML-defined controls for this form.
        clsCtrls.InitXmlCtrls(Me.Controls, Name, New Size(16, 16), 1)
    End Sub
    Private Sub cmdCriarPedido_GotFocus(sender As Object, e As EventArgs) Handles cmdCriarPedido.GotFocus
    End Sub

End Class
