' Runs a form for entering, saving, starting, closing and deleting production orders, each with a
' grid of supply items (FGrade) and a grid of resources (fgRecursos). Header controls and both
' grids are built from XML tags, and lookups use query templates fetched by GetFormQuery, whose
' colon-delimited placeholders are filled from control and cell values before the SQL runs.
' dtInsumos and dtRecursos mirror the grid data rows, with table index equal to grid row minus
' nRowItens. Every quantity or lookup change recomputes the row 0 totals through SumRowsCols and
' then the cost fields through CalcOP. Saving goes through UPDateForm: it validates, then
' InsertForm or EditForm writes the header and both grids inside one SqlTransaction. The shared
' Mula.key flag links keyboard saves and focus moves to the Deactivate validation.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports AGE.AGEDeclares
Imports AGE.DGCodes
Imports AGE.AGEForms
Imports AGE.AGETables
Imports Keyb
Imports AGE.AGEClass
Imports AGE.AGEFileIO
Imports ETL

Public Class OrdemProducao
    ''' <summary>
    ''' Drag state for moving the window by its caption label: MouseDown sets it, MouseMove reads it
    ''' and MouseUp clears it.
    ''' </summary>
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    ''' <summary>
    ''' First data row of both grids: row 0 holds the totals and row 1 stays empty, as the locked
    ''' rows of CellEnter and the row - 2 of the data tables take it.
    ''' </summary>
    Private nRowItens As Integer = 2
    ''' <summary>
    ''' Grid row of the last cell entered in either grid. InitDefault resets it to nRowItens, and
    ''' ActiveCell reactivates FGrade at this row.
    ''' </summary>
    Private nRowChange As Integer
    Private ColQtde As Integer
    Private ColorTip As Color = Color.Red
    Private ColorText As Color = Keyb.BoxText.ColorFore
    ''' <summary>
    ''' Two-slot caches used by cmdApoio, indexed by the element's defaultvalue (0 or 1). The
    ''' support image and XML are loaded on first use and reused afterwards.
    ''' </summary>
    Private imgApoio(1) As Image
    Private xeleApoio(1) As XElement
    ''' <summary>
    ''' Permission row and object, loaded once in Activated. Gravar = 1 allows the F5 save; Excluir
    ''' = 1 allows F7 deletion and the Delete key on supply rows.
    ''' </summary>
    Private drAcesso As DataRow
    Private dtOP As DataTable
    ''' <summary>
    ''' Data tables behind the supply and resource grids. Table row i is shown in grid row i +
    ''' nRowItens, so code indexes them with gridRow - 2. Nothing means no rows have been loaded.
    ''' </summary>
    Private dtInsumos As DataTable
    Private dtRecursos As DataTable
    Private clsTables As New AGETables.PopTables
    Private clsImage As New AGEFileIO.ControlFile
    Private clsForm As New AGEForms.AGEForm
    Private clsCtrls As New AGEForms.FormControls
    Private clsKeyb As New AGEForms.KeyBoard
    Private clsCellType As New Keyb.DGCellType
    Private clsAcesso As AGEClass.Acessocls
    Private clsRotina As New QSQL.UserApl
    Private clsDGV As New AGEGrid.DGV
    Private clsGetTable As New AGETables.GetTables
    Private clsValue As New AGEForms.AGEValue
    Private TTipForm As ToolTip

#Region " Teclas de Atalho "

    ''' <summary>
    ''' Adds the &amp;H2000000 bit to the extended window style. Because it is set in CreateParams,
    ''' it takes effect when the handle is created and stays for the window's life.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Intercepts keys before controls see them. F1 to F9 go to TeclasAcao. F10 and above, and any
    ''' function key with Shift, Ctrl or Alt, fail the range test because modifiers add high bits to
    ''' keyData: Shift+F1 is &amp;H10070, above F10 at &amp;H79. Backspace and Delete go straight to
    ''' default handling. Other keys are treated according to the type of the focused control.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If keyData >= Keys.F1 And keyData < Keys.F10 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = Keys.Delete Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        Else
            ' Control.FromHandle maps the native focus window to its managed control, so the
            ' branches below test the real focused type: text box, grid editor, grid or check box.
            Dim Ctrl As Control = Control.FromHandle(msg.HWnd)
            Dim tipoCtrl As Type = Ctrl.GetType
            If tipoCtrl Is GetType(TextBox) Then
                Dim txtBox As TextBox = CType(Ctrl, TextBox)
                Select Case keyData
                    Case Keys.Tab, Keys.Enter
                        ' Multiline boxes keep Enter and Tab; single-line boxes move to the next
                        ' control, wrapping at the end. Mula.key = Keys.Enter tells Deactivate that focus
                        ' is moving by keyboard.
                        If Not txtBox.Multiline Then
                            Mula.key = Keys.Enter
                            Ctrl.Parent.SelectNextControl(txtBox, True, True, False, True)
                            Return True
                        End If
                    ' With browse mode on (Keyb.Num.Brw), Down opens the box's lookup instead of
                    ' moving the caret.
                    Case Keys.Down
                        If Keyb.Num.Brw Then
                            clsCtrls.ClickBrowse(txtBox, New EventArgs)
                            Return True
                        Else
                            Return MyBase.ProcessCmdKey(msg, keyData)
                        End If
                    ' When KeybTxtBox returns True, the key passes on to default processing; when
                    ' it returns False, the key is swallowed here.
                    Case Else
                        Dim bError As Boolean = clsKeyb.KeybTxtBox(txtBox, New KeyEventArgs(keyData))
                        Return If(bError, MyBase.ProcessCmdKey(msg, keyData), True)
                End Select
                '
            ElseIf tipoCtrl Is GetType(DataGridViewTextBoxEditingControl) Then
                Select Case keyData
                    ' Tab and Enter in a grid editor go to CellTabEnter for the owning grid's
                    ' current cell, and the result is kept in Mula.Sucesso. Mula.key = Enter marks
                    ' keyboard navigation so the Deactivate handler skips its validation.
                    Case Keys.Tab, Keys.Enter
                        Mula.key = Keys.Enter
                        Dim dgv As DataGridView = CType(Ctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        Mula.Sucesso = clsDGV.CellTabEnter(dgv.CurrentCell, New KeyEventArgs(keyData))
                        Return True
                    ' Keys.F10 And Keyb.Num.Brw is a bitwise And, with the Boolean as -1 or 0. The
                    ' case value is therefore F10 while browse mode is on and Keys.None otherwise,
                    ' so F10 opens the cell's browse only in browse mode.
                    Case Keys.F10 And Keyb.Num.Brw
                        Dim dgv As DataGridView = CType(Ctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        clsDGV.CellBrowse(dgv, New KeyEventArgs(keyData))
                        Return True
                    Case Else
                        ' Same KeybTxtBox convention as for text boxes, inverted into
                        ' Mula.Sucesso: True means the key was handled and is swallowed.
                        Mula.Sucesso = Not clsKeyb.KeybTxtBox(CType(Ctrl, TextBox), New KeyEventArgs(keyData))
                        Return If(Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))
                End Select
            ElseIf tipoCtrl Is GetType(DataGridView) Then
                ' On a grid whose tag has notifybw='1', Enter on a check-box cell runs ExitCell
                ' with that column's header XML, so the box value is processed as if the cell were
                ' left.
                If keyData = Keys.Enter Then
                    Dim ele = XElement.Parse(Ctrl.Tag)
                    If (ele.@notifybw = "1") Then
                        If TypeOf DirectCast(Ctrl, DataGridView).CurrentCell Is DataGridViewCheckBoxCell Then
                            Dim xcol As String = DirectCast(Ctrl, DataGridView).CurrentCell.OwningColumn.Name
                            Dim xele = XElement.Parse(DirectCast(Ctrl, DataGridView).Columns(xcol).HeaderCell.Tag)
                            clsDGV.ExitCell(xele, DirectCast(Ctrl, DataGridView).CurrentCell, False)
                            Return True
                        End If
                    End If
                ElseIf Mula.key = -27 Then
                    Mula.key = 0
                    Return True

                End If

            ElseIf tipoCtrl Is GetType(CheckBox) Then
                ' Enter on a check box moves to the next control, wrapping like the text boxes do.
                If keyData = Keys.Enter Then
                    Ctrl.Parent.SelectNextControl(Ctrl, True, True, False, True)
                    Return True
                End If
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function

    ''' <summary>
    ''' Runs the function-key actions. F2, F4, F6, F8 and F9 also arrive here; ProcessCmdKey has
    ''' already consumed them and nothing is done.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens the help search in the default browser with the form title as the search
                ' term, spaces turned into plus signs.
                System.Diagnostics.Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" + Strings.Replace(Me.Text, " ", "+"))

            Case Keys.F3
                Call CancelInput()

            Case Keys.F7
                Call DeleteForm()

            Case Keys.F5
                ' Saving needs Gravar = 1. While Mula.key = F5, the Deactivate handler skips its
                ' own validation, even when message boxes from the save take activation. The
                ' active control must pass VDActiveCtrl before UPDateForm runs, and the flag is
                ' reset afterwards.
                If clsAcesso.Gravar = 1 Then
                    Mula.key = Tecla
                    If clsCtrls.VDActiveCtrl(Me.ActiveControl) Then Call UPDateForm()
                    Mula.key = 0
                End If

        End Select

    End Sub

#End Region

    ''' <summary>
    ''' On every activation, the form's handle is written as text onto the window held in tbForms
    ''' row 0. Access is loaded only the first time, and the menu buttons are set from the
    ''' permissions.
    ''' </summary>
    Private Sub OrdemProducao_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Dim nHwd As IntPtr = tbForms.Rows(0)(0)
        Dim sHwd As String = CInt(Me.Handle)
        SetWindowText(nHwd, sHwd)
        If clsAcesso Is Nothing Then drAcesso = clsRotina.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        ' The last argument is 1 only when Gravar + Excluir equals 2, e.g. both 1. The comparison
        ' is True, which is -1 in arithmetic, and negation gives 1; any other sum gives False,
        ' which is 0.
        Call Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, Abs(-((clsAcesso.Gravar + clsAcesso.Excluir) = 2)))
        SetCurDecimal(1)
    End Sub

    Private Sub OrdemProducao_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        ' Only under a debugger: writes the form name twice, comma separated, into
        ' Programador.DDE.
        If Debugger.IsAttached Then Programador.DDE.Text = Me.Name + "," + Me.Name + ","
    End Sub

    ''' <summary>
    ''' Tear-down: drops the form's stored queries, releases the helpers and tables, calls ExitForm
    ''' with the handle, and disposes. clsDGV and clsCtrls become Nothing here, and the CellEnter,
    ''' CellLeave and Deactivate handlers test for that to stop once the form is closing.
    ''' </summary>
    Private Sub OrdemProducao_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        clsGetTable.DelFormQuery(Me.Name)
        TTipForm = Nothing
        fgBrowse.DataSource = Nothing
        Me.BackgroundImage = Nothing
        drAcesso = Nothing
        clsRotina = Nothing
        clsDGV = Nothing
        dtInsumos = Nothing
        dtRecursos = Nothing
        clsTables = Nothing

        clsAcesso = Nothing
        clsImage = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing
        Call ExitForm(Me.Handle.ToInt32)
        MyBase.Dispose()
    End Sub

    Private Sub OrdemProducao_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The handle is added as a new row of tbForms; Activated reads row 0 of the same table.
        tbForms.Rows.Add(New Object() {Me.Handle})
        ' SetComps builds the controls and grids; when it fails, the form closes before anything
        ' else is set up.
        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If
        Call GetParametros()
        FGrade.BringToFront()
        Me.VisualFind.BringToFront()
        lbCaption.SendToBack()
        ' This is the only call that grows the header height. CancelInput and PosxOPNr call
        ' InitDefault with 0, so repeated resets do not keep enlarging the headers.
        Call InitDefault(3, 3)
        Dim BorderBlue As XElement = OForm.Controls.OpenXElement("BorderBlue", PathXML)
        ' Creates one label per element of the BorderBlue XML, styled from that element. Each tag
        ' sets nullvalue='1', so VDNullValue, which selects controls tagged nullvalue '0', leaves
        ' these labels out.
        For Each elem In BorderBlue.Elements
            Dim lb As New Label With {.Name = elem.@Name, .Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"}
            With lb
                .Parent = Me
                .BringToFront()
            End With
            Call OForm.Funcs.XEControlsProp(lb, elem, True)
        Next
        ' Cell validation goes to the shared grid helper and is removed again in lbClose_Click.
        ' RowPostPaint draws the line under each grid's totals row.
        AddHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating
        AddHandler FGrade.RowPostPaint, AddressOf DG_RowPostPaint
        AddHandler fgRecursos.CellValidating, AddressOf clsDGV.CellValidating
        AddHandler fgRecursos.RowPostPaint, AddressOf DG_RowPostPaint
    End Sub

    ''' <summary>
    ''' Returns True when the cell must be read-only, because FGrade_CellEnter assigns the result
    ''' straight to ReadOnly. Select Case True takes the first matching case. Locked: header rows, a
    ''' finished order (DTTermino filled), and a row whose previous row has no product, so rows fill
    ''' without gaps. An empty Codigo cell in the Codigo column is editable, so a new item can be
    ''' typed. Also locked: other columns of a row without product, and columns with lock='1'.
    ''' Example: row 4 after a filled row 3 opens Codigo.
    ''' </summary>
    Private Function LiberaCelula(nRow As Integer, nCol As Integer) As Boolean
        LiberaCelula = True
        Dim Elem As XElement = XElement.Parse(FGrade.Columns(nCol).HeaderCell.Tag)
        Dim VNegoc As Boolean = Not Me.Controls("DTTermino").Text = ""

        Select Case True
            Case nRow < nRowItens

            Case VNegoc

            Case nRow > nRowItens And
                     FGrade.Rows(nRow - 1).Cells("ProdutoNr").FormattedValue = ""

            Case FGrade.Columns(nCol).Name.ToLower = "codigo" And
                 FGrade.Rows(nRow).Cells("Codigo").FormattedValue = ""
                LiberaCelula = False
            Case FGrade.Rows(nRow).Cells("ProdutoNr").FormattedValue = ""

            Case Elem.@lock = "1"

            Case Else
                LiberaCelula = False

        End Select
    End Function

#Region " Visual Find "

    ''' <summary>
    ''' Hides LineFocus and makes the cell of column sCol in row nRowChange of FGrade the active
    ''' cell.
    ''' </summary>
    Private Sub ActiveCell(ByVal sCol As String)
        Dim nRow As Integer = nRowChange
        Me.LineFocus.Visible = False

        Call clsCtrls.DGVActiveCell(FGrade, nRow, sCol)

    End Sub

    ''' <summary>
    ''' Places the VisualFind button inside the right edge of cell rectangle R, shifted by the grid
    ''' location P. It is shown only for an editable cell with browse mode on. Example: R.X = 100,
    ''' R.Width = 80, P.X = 10 and a 16-pixel button give X = 100 + 10 + 80 - 16 - 1 = 173.
    ''' </summary>
    Private Sub TFVisualFind(ByVal R As Rectangle, ByVal P As Point, ByVal TF As Boolean, ByVal BKColor As Color)
        Dim x As Label = Me.VisualFind
        x.BackColor = BKColor
        x.Height = R.Height - 1
        x.Location = New Point(R.X + P.X + R.Width - x.Width - 1, R.Y + P.Y)
        x.Visible = Not TF And Keyb.Num.Brw
        x.BringToFront()
        x = Nothing
    End Sub

#End Region

#Region " Grade "

    Private Sub FGrade_CellEnter(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles FGrade.CellEnter
        ' Mono moves the focus between the grids while the closed form disposes them (clsDGV gone).
        If clsDGV Is Nothing Then Exit Sub
        ' Records the row, recomputes the lock for the entered cell and moves the browse button
        ' onto it. CellMouseClick also calls this, so clicking the cell that is already current
        ' refreshes the same state.
        Dim DGV As DataGridView = FGrade
        clsDGV.CellEnter(sender, e)
        nRowChange = e.RowIndex
        ' IIf evaluates both branches, so LiberaCelula also runs for rows 0 and 1. It returns True
        ' for them itself, so the result is the same.
        DGV.CurrentCell.ReadOnly = CType(IIf(e.RowIndex < 2, True, LiberaCelula(e.RowIndex, e.ColumnIndex)), Boolean)
        Call TFVisualFind(DGV.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False), DGV.Location, DGV.CurrentCell.ReadOnly, DGV.CurrentRow.DefaultCellStyle.BackColor)
        Call Aplicacao.ElemColTag(DGV.Columns(e.ColumnIndex))
        DGV = Nothing
    End Sub

    Private Sub FGrade_CellLeave(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles FGrade.CellLeave
        ' The null-conditional call does nothing once FormClosed has set clsDGV to Nothing.
        clsDGV?.CellLeave(sender, e)
        VisualFind.Visible = False
    End Sub

    Private Sub FGrade_CellMouseClick(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles FGrade.CellMouseClick

        FGrade_CellEnter(sender, New Windows.Forms.DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))

    End Sub

    Private Sub FGrade_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles FGrade.DataError
        ' Handling DataError stops the grid's default error dialog; Cancel is set to False.
        e.Cancel = False
    End Sub

    ''' <summary>
    ''' Delete on a supply row, with delete permission and Similar checked, removes the item. The
    ''' query template first checks for stock movements. Then the OPInsumo row is deleted and the
    ''' order's CustoPrevisto is reduced by the row's vTotal, all in one transaction.
    ''' </summary>
    Private Sub FGrade_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles FGrade.KeyDown
        Dim DGV As DataGridView = FGrade
        Dim Elem As XElement
        Dim xSoma As Integer
        Select Case e.KeyData
            ' Comparison binds tighter than And, so this is Keys.Delete And (Excluir = 1). That
            ' gives Delete when permission is 1, since True is -1, and Keys.None otherwise, so
            ' without permission the case never matches.
            Case Keys.Delete And clsAcesso.Excluir = 1
                If Convert.ToBoolean(DGV.CurrentRow.Cells("Similar").Value) Then
                    xSoma = DGV.CurrentRow.Index
                    Elem = XElement.Parse(Me.FGrade.Tag)
                    Dim Args() As String = clsGetTable.GetFormQuery(Me.Name,
                                                       Elem.@get,
                                                       Elem.@getcodigo)
                    ' An empty template means no query is configured, and the key does nothing.
                    If Not Args(0) = "" Then
                        Dim imVariacao As Decimal = CDec(Me.FGrade.CurrentRow.Cells("vTotal").FormattedValue)
                        Dim vCusto As Decimal = CDec(Me.Controls("CustoPrevisto").Text)
                        ' New planned cost without this row. Example: CustoPrevisto 1500.00 and
                        ' vTotal 200.00 give 1300.00, rounded to SDec.Total places away from zero.
                        Dim xCusto As Decimal = Round(vCusto - imVariacao, SDec.Total, MidpointRounding.AwayFromZero)
                        ' Colon-delimited placeholders are filled first from form controls, then
                        ' from the current row's cells.
                        Dim Cmd As String = clsValue.ReplaceCtrlString(Me.Controls, Args(0), Args(1), 1, ":")
                        Cmd = clsDGV.ReplaceCellsString(Me.FGrade.CurrentRow, Cmd, Args(1), 1, ":")
                        Mula.var = ""
                        ' The check, the delete and the cost update share one transaction, so the
                        ' grid changes only after Commit.
                        Using Tran As SqlTransaction = SQLConnect.BeginTransaction
                            ' A nonzero result is reported as the number of movements already
                            ' recorded for this item, and it blocks the deletion. The uncommitted
                            ' transaction rolls back when Using disposes it.
                            Dim nErro As Integer = EXECSQL(Cmd, Tran, "0")
                            If nErro = 0 Then
                                Cmd = "Delete From OPInsumo where OPSerie='" + Replace(Me.Controls("OPSerie").Text, "'", "''") +
                                      "' And OPNr=" + DBNumber(Me.Controls("OPNr").Text) +
                                      " And ProdutoNr=" + DBNumber(DGV.CurrentRow.Cells("ProdutoNr").FormattedValue)
                                nErro = moInsertSql(Cmd, Tran, Nothing)
                                ' An empty Mula.var after moInsertSql counts as success. The
                                ' header cost update runs only for an order that already has a
                                ' number.
                                If Mula.var = "" Then
                                    If Not Me.Controls("OPNr").Text = "" Then
                                        Cmd = "UPDate OrdemProducao Set " +
                                              "CustoPrevisto=" + DBNumber(xCusto) +
                                              " Where " +
                                              "OPSerie='" + Replace(Me.Controls("OPSerie").Text, "'", "''") +
                                              "' And OPNr=" + DBNumber(Me.Controls("OPNr").Text)
                                        nErro = moInsertSql(Cmd, Tran, Nothing)
                                    End If
                                    If Mula.var = "" Then
                                        Tran.Commit()
                                        ' The grid row and the data-table row are removed
                                        ' together, so the table index stays at grid row minus 2.
                                        ' xSoma was captured before the removal. Totals and cost
                                        ' fields are then recomputed.
                                        DGV.Rows.Remove(DGV.CurrentRow)
                                        dtInsumos.Rows.Remove(dtInsumos.Rows(xSoma - 2))
                                        Call SumRowsCols(FGrade, dtInsumos)
                                        Call CalcOP()
                                    Else
                                        Tran.Rollback()
                                    End If
                                Else
                                    Tran.Rollback()
                                End If
                            Else
                                Mula.var = "Já existem " + CStr(nErro) + " movimentações deste Insumo."

                            End If
                        End Using
                        ' A failure message set during the transaction is shown once and then
                        ' cleared.
                        If Not Mula.var = "" Then
                            MessageBox.Show(Mula.var, Me.Text,
                                            MessageBoxButtons.OK, MessageBoxIcon.None)
                            Mula.var = ""

                        End If
                        Me.FGrade.Focus()
                    End If
                End If
        End Select
        DGV = Nothing


    End Sub

    ''' <summary>
    ''' Derives the three cost fields from the totals rows. Planned is the supply vTotal plus the
    ''' resource Valor, real is the supply vTotalR, and variation is planned minus real. Variation
    ''' shows red when negative and green otherwise. Example: 100.00 + 50.00 = 150.00 planned
    ''' against 170.00 real gives -20.00 in red. An unparsable total counts as 0, since TryParse
    ''' sets 0 on failure.
    ''' </summary>
    Private Sub CalcOP()
        Dim vInsumos As Decimal
        Dim vRecursos As Decimal
        Dim vTotalR As Decimal
        Dim vVariacao As Decimal
        Decimal.TryParse(FGrade.Rows(0).Cells("vTotal").FormattedValue, vInsumos)
        Decimal.TryParse(FGrade.Rows(0).Cells("vTotalR").FormattedValue, vTotalR)
        Decimal.TryParse(fgRecursos.Rows(0).Cells("Valor").FormattedValue, vRecursos)
        Controls("CustoPrevisto").Text = FormatNumber(vInsumos + vRecursos, SDec.Total)
        Controls("CustoReal").Text = FormatNumber(vTotalR, SDec.Total)
        vVariacao = (vInsumos + vRecursos) - vTotalR
        Controls("CustoVariacao").Text = FormatNumber(vVariacao, SDec.Total)
        If vVariacao < 0 Then
            Controls("CustoVariacao").ForeColor = Color.FromArgb(255, 0, 0)
        Else
            Controls("CustoVariacao").ForeColor = Color.FromArgb(0, 102, 26)
        End If
    End Sub

    ''' <summary>
    ''' Handles a new requested quantity in a supply row. The quantity becomes a unit count through
    ''' FatorConsumo, is priced at PrecoCusto, and the balance still to requisition is stored.
    ''' Example: 10 requested, factor 2, cost 3.50 and 4 already requisitioned give Qtde 5, vTotal
    ''' 17.50 and Saldo 6. The table row is updated and copied to the grid row, then totals and
    ''' costs are recomputed.
    ''' </summary>
    Private Function PosQtdeOP(ByVal curCell As DataGridViewCell, ByVal elem As XElement) As Boolean

        Dim vbSucesso As Boolean = True
        Dim nRow As Integer = curCell.RowIndex
        Dim nCol As Integer = curCell.ColumnIndex
        Dim qPedida As Decimal = curCell.EditedFormattedValue
        Dim pCusto As Decimal = FGrade.Rows(nRow).Cells("PrecoCusto").FormattedValue
        Dim qRequisitada As Decimal = FGrade.Rows(nRow).Cells("Requisitado").FormattedValue
        Dim fConsumo As Decimal = dtInsumos.Rows(nRow - 2).Item("FatorConsumo")
        Dim qOp As Decimal = 0
        Dim ufOp As Decimal = qPedida / fConsumo
        Dim vProduto As Decimal = Round(ufOp * pCusto, SDec.Unitario, MidpointRounding.AwayFromZero)
        qOp = Round(qPedida - qRequisitada, SDec.Qtde, MidpointRounding.AwayFromZero)

        Dim CellName = FGrade.Columns(nCol).Name
        ' The edited column itself receives the typed quantity, whatever its name.
        dtInsumos.Rows(nRow - 2).Item(CellName) = qPedida
        dtInsumos.Rows(nRow - 2).Item("Saldo") = qOp
        dtInsumos.Rows(nRow - 2).Item("vTotal") = vProduto
        dtInsumos.Rows(nRow - 2).Item("Qtde") = ufOp
        Call dtrowTodgrow(dtInsumos.Rows(nRow - 2), FGrade.Rows(nRow))
        Call SumRowsCols(FGrade, dtInsumos)
        Call CalcOP()
        Return vbSucesso

    End Function

    ''' <summary>
    ''' True when any FGrade row shows sValue in column sCol, counting a value still being edited.
    ''' Unused rows show an empty string, so a blank sValue matches them.
    ''' </summary>
    Private Function FindCols(ByVal sCol As String, ByVal sValue As String) As Boolean
        Dim vbSucesso As Boolean = True
        Dim nCount = (From r As DataGridViewRow In FGrade.Rows
                      Where r.Cells(sCol).EditedFormattedValue = sValue).Count
        vbSucesso = nCount > 0
        Return vbSucesso
    End Function

    ''' <summary>
    ''' Takes the code from the row picked in fgBrowse and loads it into the current FGrade row
    ''' through GetCodigo, unless the grid already has that code. A duplicate returns False.
    ''' </summary>
    Private Function EscCodigo(ByVal CurCell As DataGridViewCell, ByVal Elem As XElement) As Boolean
        Dim vbSucesso As Boolean = False
        Dim xEle = XElement.Parse(FGrade.Columns("Codigo").HeaderCell.Tag)
        If Not FindCols("Codigo", fgBrowse.CurrentRow.Cells("Codigo").EditedFormattedValue) Then
            vbSucesso = GetCodigo(fgBrowse.CurrentRow.Cells("Codigo"), xEle)
            Return vbSucesso
        End If
        Return vbSucesso
    End Function

    ''' <summary>
    ''' Looks up one item by CurCell's value and writes it into FGrade's current row. A value
    ''' already in the grid returns False before any query. The column's placeholder is replaced,
    ''' ignoring case, by the plain number for numeric datatypes, or otherwise by a quoted string
    ''' with quotes doubled. A non-numeric value in a numeric column returns False. Remaining
    ''' placeholders come from controls and the row's cells.
    ''' </summary>
    Private Function GetCodigo(ByVal CurCell As DataGridViewCell, ByVal elem As XElement) As Boolean
        Dim vbSucesso As Boolean = False
        If FindCols(CurCell.OwningColumn.Name,
                 CurCell.EditedFormattedValue) Then
            Return vbSucesso
        End If
        Dim Args() As String = clsGetTable.GetFormQuery(Me.Name, elem.@get, elem.@getcodigo)
        If Args(0) = "" Then Return vbSucesso
        Dim Cmd As String
        Cmd = clsValue.ReplaceCtrlString(Me.Controls,
                                                Args(0),
                                                Args(1),
                                                1, ":")
        If elem.@datatype.ToLower = "decimal" Or elem.@datatype.ToLower = "double" Or
                    elem.@datatype.ToLower = "number" Or elem.@datatype.ToLower = "integer" Then
            Dim nValor As Decimal
            If Not Decimal.TryParse(CStr(CurCell.EditedFormattedValue), nValor) Then Return vbSucesso
            Cmd = Regex.Replace(Cmd, ":" + CurCell.OwningColumn.Name + ":",
                                DBNumber(nValor), RegexOptions.IgnoreCase)
        Else
            Cmd = Regex.Replace(Cmd, ":" + CurCell.OwningColumn.Name + ":",
                                "'" & Replace(CStr(CurCell.EditedFormattedValue), "'", "''") & "'", RegexOptions.IgnoreCase)
        End If

        Cmd = clsDGV.ReplaceCellsString(FGrade.CurrentRow, Cmd, Args(1), 1, ":")
        Dim nRow As Integer = FGrade.CurrentRow.Index
        Dim nRowi As Integer = nRow - 2
        Dim dt As DataTable = RetDataTable(Cmd, Nothing, Nothing, 0, False, False)
        ' Success needs at least one result row; only the first one is used.
        vbSucesso = (dt IsNot Nothing AndAlso dt.Rows.Count > 0)
        If vbSucesso Then
            ' Three cases keep the table aligned with the grid. With no table yet, the result is
            ' copied. When the table has no row for this grid row, one is appended. Otherwise
            ' index nRow - 2 is overwritten. Example: grid row 4 with a two-row table gives 2 <=
            ' 2, so the new row becomes index 2. LiberaCelula's gap rule keeps rows contiguous, so
            ' an append lands at that index.
            If dtInsumos Is Nothing Then
                dtInsumos = dt.Copy
            ElseIf (dtInsumos.Rows.Count <= nRow - 2) Then
                Dim newRow = dtInsumos.NewRow
                nRowi = dtInsumos.Rows.Count - 1
                dtrowTodtrow(dt.Rows(0), newRow, True)
                dtInsumos.Rows.Add(newRow)
            Else
                dtrowTodtrow(dt.Rows(0), dtInsumos.Rows(nRowi), True)
            End If
            Call dtrowTodgrow(dt.Rows(0), FGrade.CurrentRow)
            ' The Codigo cell's tooltip is cleared and its fore color reset to the totals row's
            ' color.
            FGrade.CurrentRow.Cells("Codigo").ToolTipText = ""
            FGrade.CurrentRow.Cells("Codigo").Style.ForeColor = FGrade.Rows(0).Cells("Codigo").Style.ForeColor
            vbSucesso = True
            dt.Clear()
            dt = Nothing
            Call SumRowsCols(FGrade, dtInsumos)

            Call CalcOP()
        End If
        Return vbSucesso

    End Function
    ''' <summary>
    ''' Resource counterpart of EscCodigo: checks RecursoNr in fgRecursos and loads the pick through
    ''' GetRecurso.
    ''' </summary>
    Private Function EscRecurso(ByVal CurCell As DataGridViewCell, ByVal Elem As XElement) As Boolean
        Dim vbSucesso As Boolean = False
        Dim xEle = XElement.Parse(fgRecursos.Columns("RecursoNr").HeaderCell.Tag)
        If Not FindColsR("RecursoNr",
                                      fgBrowse.CurrentRow.Cells("RecursoNr").EditedFormattedValue) Then
            vbSucesso = GetRecurso(fgBrowse.CurrentRow.Cells("RecursoNr"), xEle)
            Return vbSucesso
        End If
        Return vbSucesso
    End Function
    ''' <summary>
    ''' Same lookup as GetCodigo, for fgRecursos and dtRecursos. A duplicate RecursoNr returns
    ''' False, and the column placeholder is filled by type. The first result row is appended or
    ''' written over index nRow - 2, then resource totals and costs are recomputed.
    ''' </summary>
    Private Function GetRecurso(ByVal CurCell As DataGridViewCell, ByVal elem As XElement) As Boolean
        Dim vbSucesso As Boolean = False
        If FindColsR(CurCell.OwningColumn.Name,
                 CurCell.EditedFormattedValue) Then
            Return vbSucesso
        End If
        Dim Args() As String = clsGetTable.GetFormQuery(Me.Name, elem.@get, elem.@getcodigo)
        If Args(0) = "" Then Return vbSucesso
        Dim Cmd As String
        Cmd = clsValue.ReplaceCtrlString(Me.Controls,
                                                Args(0),
                                                Args(1),
                                                1, ":")
        If elem.@datatype.ToLower = "decimal" Or elem.@datatype.ToLower = "double" Or
                    elem.@datatype.ToLower = "number" Or elem.@datatype.ToLower = "integer" Then
            Dim nValor As Decimal
            If Not Decimal.TryParse(CStr(CurCell.EditedFormattedValue), nValor) Then Return vbSucesso
            Cmd = Regex.Replace(Cmd, ":" + CurCell.OwningColumn.Name + ":",
                                DBNumber(nValor), RegexOptions.IgnoreCase)
        Else
            Cmd = Regex.Replace(Cmd, ":" + CurCell.OwningColumn.Name + ":",
                                "'" & Replace(CStr(CurCell.EditedFormattedValue), "'", "''") & "'", RegexOptions.IgnoreCase)
        End If

        Cmd = clsDGV.ReplaceCellsString(fgRecursos.CurrentRow, Cmd, Args(1), 1, ":")
        Dim nRow As Integer = fgRecursos.CurrentRow.Index
        Dim nRowi As Integer = nRow - 2
        Dim dt As DataTable = RetDataTable(Cmd, Nothing, Nothing, 0, False, False)
        vbSucesso = (dt IsNot Nothing AndAlso dt.Rows.Count > 0)
        If vbSucesso Then
            If dtRecursos Is Nothing Then
                dtRecursos = dt.Copy
            ElseIf (dtRecursos.Rows.Count <= nRow - 2) Then
                Dim newRow = dtRecursos.NewRow
                nRowi = dtRecursos.Rows.Count - 1
                dtrowTodtrow(dt.Rows(0), newRow, True)
                dtRecursos.Rows.Add(newRow)
            Else
                dtrowTodtrow(dt.Rows(0), dtRecursos.Rows(nRowi), True)
            End If
            Call dtrowTodgrow(dt.Rows(0), fgRecursos.CurrentRow)
            fgRecursos.CurrentRow.Cells("Recurso").ToolTipText = ""
            fgRecursos.CurrentRow.Cells("Recurso").Style.ForeColor = fgRecursos.Rows(0).Cells("Recurso").Style.ForeColor
            vbSucesso = True
            dt.Clear()
            dt = Nothing
            Call SumRowsCols(fgRecursos, dtRecursos)

            Call CalcOP()
        End If
        Return vbSucesso
    End Function

    ''' <summary>
    ''' fgRecursos version of FindCols, with the same match on blank values.
    ''' </summary>
    Private Function FindColsR(ByVal sCol As String, ByVal sValue As String) As Boolean
        Dim vbSucesso As Boolean = True
        Dim nCount = (From r As DataGridViewRow In fgRecursos.Rows
                      Where r.Cells(sCol).EditedFormattedValue = sValue).Count
        vbSucesso = nCount > 0
        Return vbSucesso
    End Function
    ''' <summary>
    ''' Clicking the browse button acts like F10 in the grid editor. It casts ActiveControl, so a
    ''' grid cell must be in edit mode.
    ''' </summary>
    Private Sub VisualFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VisualFind.Click

        Dim Ctrl As DataGridViewTextBoxEditingControl = CType(Me.ActiveControl, DataGridViewTextBoxEditingControl)
        Dim dgv As DataGridView = CType(Ctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
        clsDGV.CellBrowse(dgv, New KeyEventArgs(Windows.Forms.Keys.F10))

    End Sub

    ''' <summary>
    ''' A double-click in the browse list is handled as Enter on its current row.
    ''' </summary>
    Private Sub fgBrowse_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgBrowse.DoubleClick
        Call clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Windows.Forms.Keys.Enter))
    End Sub

    ''' <summary>
    ''' Re-attaches TxtLost to the Leave event of the text box named by the browse grid's datafield.
    ''' Removing it first keeps exactly one subscription, however often the list gets focus.
    ''' </summary>
    Private Sub fgBrowse_GotFocus(sender As Object, e As System.EventArgs) Handles fgBrowse.GotFocus
        Dim elem As XElement = XElement.Parse(sender.tag)
        If TypeOf Controls(elem.@datafield) Is TextBox Then
            RemoveHandler Me.Controls(elem.@datafield).Leave, AddressOf clsCtrls.TxtLost
            AddHandler Me.Controls(elem.@datafield).Leave, AddressOf clsCtrls.TxtLost
        End If
    End Sub

    ''' <summary>
    ''' Fills the totals row 0 of a grid from its data table, column by column, according to the
    ''' header attribute notify: '1' sums, '2' counts non-null values, '3' counts distinct values.
    ''' Example for values 3, 5 and one null: sum 8, count 2, distinct 3, since the null counts as a
    ''' value of its own. On an empty table Compute returns DBNull, and TryParse leaves 0.
    ''' </summary>
    Private Sub SumRowsCols(ByVal obGrade As DataGridView, ByVal dt As DataTable)

        Dim aCols = clsDGV.SelectCols(obGrade, "notify", "1")
        For Each col In aCols
            Dim sumColPay As Decimal = 0
            Decimal.TryParse(dt.Compute("Sum([" + col.Name + "])", "").ToString, sumColPay)
            obGrade.Rows(0).Cells(col.Index).Value = sumColPay
        Next
        aCols = clsDGV.SelectCols(obGrade, "notify", "2")
        For Each col In aCols
            Dim sumColPay As Decimal = 0
            Decimal.TryParse(dt.Compute("Count([" + col.Name + "])", "").ToString, sumColPay)
            obGrade.Rows(0).Cells(col.Index).Value = sumColPay
        Next
        aCols = clsDGV.SelectCols(obGrade, "notify", "3")
        For Each col In aCols
            Dim d As Integer = 0
            Dim sumColPay As Decimal
            Dim distinctValues = dt.AsEnumerable.Select(Function(row) row.Field(Of Object)(col.Name)).Distinct
            sumColPay = CDec(distinctValues.Count)
            obGrade.Rows(0).Cells(col.Name).Value = sumColPay
        Next
    End Sub

    ''' <summary>
    ''' Tab or Shift+Tab in the browse list, when it serves a grid, returns to that grid without
    ''' taking a row. The grid editor gets back the cell's stored value, and Mula.key becomes
    ''' Escape. On plain Tab the editor is refocused, and -27 makes ProcessCmdKey swallow the next
    ''' key the grid receives.
    ''' </summary>
    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim MoveCol = False
        Select Case e.KeyData
            Case Keys.Tab
                MoveCol = True
            Case Keys.Tab Or Keys.Shift
                MoveCol = True
        End Select
        If MoveCol Then
            Dim elem As XElement = XElement.Parse(fgBrowse.Tag)
            If TypeOf Controls(elem.@datafield) Is DataGridView Then
                Dim dgv As DataGridView = Controls(elem.@datafield)
                dgv.EditingControl.Text = dgv.CurrentCell.Value
                Mula.key = Keys.Escape
                If e.KeyData = Keys.Tab Then
                    dgv.EditingControl.Focus()
                    Mula.key = -27
                End If
            End If
        End If

    End Sub

#End Region

#Region " Funções Genéricas "

    ''' <summary>
    ''' Pre-save checks, in order, with the first failure stopping the save. First a cell still
    ''' being edited, then an empty first supply row (the user is asked whether to save without
    ''' supplies), then the database connection. Last, the series default and the required fields
    ''' through VDNullValue.
    ''' </summary>
    Private Function VDUPDate() As Boolean
        VDUPDate = True
        With Me.FGrade
            Select Case True
                Case .IsCurrentCellDirty
                    MessageBox.Show("Termine a edição da célula atual e solicite gravação.", Me.Text,
                                    MessageBoxButtons.OK, MessageBoxIcon.None)
                    Me.FGrade.EditingControl.Focus()
                    VDUPDate = False

                ' AndAlso shows the question only when the first data row has no product.
                ' Answering No puts the cursor on that row's Codigo cell.
                Case .Rows(nRowItens).Cells("ProdutoNr").FormattedValue = "" AndAlso
                     MessageBox.Show($"Nenhum insumo informado.{ControlChars.Cr}{ControlChars.Cr}Confirma a criação da Ordem de Produção sem insumos?", Me.Text,
                                       MessageBoxButtons.YesNo,
                                       MessageBoxIcon.Question) = Windows.Forms.DialogResult.No
                    .CurrentCell = Nothing
                    clsDGV.ActiveCell(FGrade, nRowItens, "Codigo")
                    VDUPDate = False

                Case Not CheckBDConect()
                    VDUPDate = False

                Case Else
                    Call PreSerie(DirectCast(Controls("OPSerie"), TextBox), XElement.Parse(Me.Controls("OPSerie").Tag))

                    VDUPDate = VDNullValue()
            End Select
        End With

    End Function

    ''' <summary>
    ''' Focuses the required control (nullvalue '0') that TextNullValue returns and gives False. A
    ''' hidden or disabled control cannot take focus, so focus goes to the control named by its
    ''' focusfound attribute.
    ''' </summary>
    Private Function VDNullValue() As Boolean
        VDNullValue = True
        Dim ctlFocus As Control
        Dim CtlList = clsForm.SelectTexts(Controls, "nullvalue", "0")
        ctlFocus = clsCtrls.TextNullValue(CtlList)
        If Not ctlFocus Is Nothing Then
            If Not ctlFocus.Visible Or Not ctlFocus.Enabled Then
                Dim ele = XElement.Parse(ctlFocus.Tag)
                Controls(ele.@focusfound).Focus()
            Else
                ctlFocus.Focus()
            End If
            VDNullValue = False
        End If

    End Function

    ''' <summary>
    ''' Resets the form for a new order. It cancels a pending cell edit, clears the notify '~'
    ''' controls selected from index 1 and passes them to MCControls. It also drops both data
    ''' tables, rebuilds the grids without growing the headers, and restores the user number and
    ''' focus.
    ''' </summary>
    Private Sub CancelInput()
        With FGrade
            If .IsCurrentCellDirty Then .CancelEdit()
        End With

        Dim CtlList = clsForm.SelectControls(Controls, 1, Controls.Count - 1, "notify", "~")
        clsCtrls.ClearCtrls(CtlList)
        dtInsumos = Nothing
        dtRecursos = Nothing
        clsCtrls.MCControls(CtlList)
        Call InitDefault()

        Me.Controls("UsuarioNr").Text = EPC.UserNr
        Me.Controls("PVendaNr").Focus()
    End Sub

    Private Sub InitDefault(Optional dyi As Integer = 0, Optional dyr As Integer = 0)
        ' Fixed capacity: 200 supply rows and 50 resource rows. dyi and dyr add pixels to the
        ' header heights, and only Load passes nonzero values.
        InitGradeRowsI(200, dyi)
        Call InitGradeRowsR(50, dyr)
        nRowChange = nRowItens
        Call Aplicacao.GradeCellLeave(Me.FGrade, New DataGridViewCellEventArgs(FGrade.CurrentCell.ColumnIndex, nRowChange))
        Call PreSerie(DirectCast(Controls("OPSerie"), TextBox), XElement.Parse(Me.Controls("OPSerie").Tag))
    End Sub

    ''' <summary>
    ''' Builds the form: background image, centring in mdiRect, caption and close labels, and
    ''' XML-driven controls. It also loads the production operation defaults and the user's stock
    ''' location, then applies grid styles, the tooltip and the grid columns. A False result makes
    ''' Load close the form.
    ''' </summary>
    Private Function SetComps() As Boolean
        SetComps = False
        If CheckBDConect() Then
            Dim Size As New Size
            Me.BackgroundImage = clsForm.FormImage(Me.Name + ".png", Size)
            ' A zero width means no image was returned, and setup stops with False.
            If Size.Width = 0 Then Exit Function
            ' Example: an 800 x 600 MDI area and a 600 x 400 image place the form at (100, 100).
            Me.Location = New Point((mdiRect.Width - Size.Width) / 2, (mdiRect.Height - Size.Height) / 2)
            lbClose.Location = New Point(Size.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Point(2, 2)
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
            Me.Size = Size
            SetDecimais()
            SetComps = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
            If SetComps Then
                Dim Registro As String
                ' The result comes back tab-separated, OperacaoNr then Mov. An empty string means
                ' the operation is missing and setup fails, because Not SetComps is False here.
                Registro = EXECSQL("Select Top 1 OperacaoNr,Mov from operacaocvp where Operacao='Produção' and MovimentoNr=-1", Nothing, "")
                If Registro = "" Then
                    MsgBox("Não encontrada Operação 'Produção'.", MsgBoxStyle.Information, "Ordem de Produção")
                    Return Not SetComps
                End If
                Dim aRegistro() As String = Registro.Split(CChar(vbTab))
                Me.Controls("OperacaoNr").Text = aRegistro(0)
                Me.Controls("Mov").Text = aRegistro(1)
                Dim xeleFieldId = XElement.Parse(Me.Controls("OperacaoNr").Tag)
                Dim xeleFieldMov = XElement.Parse(Me.Controls("Mov").Tag)
                ' Writing the values into each tag's defaultvalue, not only into Text, lets later
                ' resets restore them.
                xeleFieldId.@defaultvalue = aRegistro(0)
                xeleFieldMov.@defaultvalue = aRegistro(1)
                Me.Controls("OperacaoNr").Tag = xeleFieldId.ToString
                Me.Controls("Mov").Tag = xeleFieldMov.ToString
                Me.Controls("UsuarioNr").Text = EPC.UserNr

                ' Looks up the stock location allowed for the current user that matches the
                ' Personalizacao of the joined Personal row. When nothing comes back, the controls
                ' keep their XML defaults.
                Registro = EXECSQL("select EL.LocalNr LocalNrI,EL.Local LocalI " +
                                   "from estoquelocal EL " +
                                   "inner join UsuarioEstLocal UE on UE.LocalNr=EL.LocalNr " +
                                   "and UE.UsuarioNr=" + CStr(CDec(Me.Controls("UsuarioNr").Text)) +
                                   "inner Join Personal PL on PL.PersonalNr=8000 " +
                                   "where EL.LocalNr=PL.Personalizacao", Nothing, "")
                If Registro <> "" Then
                    aRegistro = Registro.Split(CChar(vbTab))
                    Dim xeleLocalNr = XElement.Parse(Me.Controls("LocalNrI").Tag)
                    Dim xeleLocal = XElement.Parse(Me.Controls("LocalI").Tag)
                    xeleLocalNr.@defaultvalue = aRegistro(0)
                    xeleLocal.@defaultvalue = aRegistro(1)
                    Me.Controls("LocalNrI").Text = aRegistro(0)
                    Me.Controls("LocalI").Text = aRegistro(1)
                    Me.Controls("LocalNrI").Tag = xeleLocalNr.ToString
                    Me.Controls("LocalI").Tag = xeleLocal.ToString
                End If

                GradeStyle(FGrade, "Blue")

                ' DGVBlue's font is swapped for the form's font while fgBrowse and fgRecursos are
                ' styled, then restored, so only FGrade gets the style's own font.
                Dim Fnt = DGVBlue.Font
                DGVBlue.Font = Me.Font
                GradeStyle(fgBrowse, "Blue")
                GradeStyle(fgRecursos, "Blue")
                DGVBlue.Font = Fnt
                Me.TTipForm = New ToolTip()
                With TTipForm
                    .AutoPopDelay = 5000
                    .InitialDelay = 1000
                    .ReshowDelay = 500
                    .ShowAlways = True
                    .IsBalloon = True
                    .SetToolTip(VisualFind, "Também F10")
                End With
                lbCaption.SendToBack()
                FGrade.BringToFront()
                SetComps = InitGrade()

            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados",
                            MessageBoxButtons.OK, MessageBoxIcon.None)

        End If
    End Function

    ''' <summary>
    ''' Definir propriedades da grade.
    ''' </summary>
    Private Function InitGrade() As Boolean
        InitGrade = True
        With FGrade
            .Rows.Clear()
            ' Cells are locked one by one on entering (CellEnter); Mono keeps every cell of a
            ' read-only row read-only whatever the cell says, so rows start editable.
            Dim clsDGV As New AGEGrid.DGV
            ' Columns come from the 'GROPInsumos' definition; the resource grid is built only when
            ' this succeeds.
            InitGrade = clsDGV.XmlDGV(FGrade, "GROPInsumos", 1, DataGridViewColumnSortMode.NotSortable, 0)
        End With

        If InitGrade Then
            With fgRecursos
                .Rows.Clear()
                Dim clsDGV As New AGEGrid.DGV
                InitGrade = clsDGV.XmlDGV(fgRecursos, "GROPRecursos", 1, DataGridViewColumnSortMode.NotSortable, 0)
            End With
        End If
    End Function

    Private Sub InitGradeRowsI(nRows As Integer, ByVal dy As Integer)
        With FGrade
            ' Hidden during the rebuild. Row 0 is frozen so the totals stay visible while
            ' scrolling, and Codigo stays fixed on horizontal scroll.
            .Visible = False
            .Rows.Clear()
            .Rows.Add(nRows)
            .Rows(0).Frozen = 1
            .Columns("Codigo").Frozen = True
            .ColumnHeadersHeight = .ColumnHeadersHeight + dy
            .ClearSelection()
            .Visible = True
        End With
    End Sub

    Private Sub InitGradeRowsR(nRows As Integer, ByVal dy As Integer)
        With fgRecursos
            ' Same layout for the resource grid, with the Recurso column frozen.
            .Visible = False
            .Rows.Clear()
            .Rows.Add(nRows)
            .Rows(0).Frozen = 1
            .Columns("Recurso").Frozen = True
            .ColumnHeadersHeight = .ColumnHeadersHeight + dy
            .ClearSelection()
            .Visible = True
        End With
    End Sub

    Private Sub GetParametros()
        Dim a As Integer = 0
        Dim c As Integer = 0
        Dim Elem As XElement = XElement.Parse(Me.Controls("OPSerie").Tag)
        ' Stores the series configured in Contadores as OPSerie's defaultvalue; PreSerie copies it
        ' into a blank OPSerie.
        Elem.@defaultvalue = EXECSQL("Select Serie From Contadores Where PVendaNr=0 And Doc='OrdemProducao'", Nothing, "")
        Me.Controls("OPSerie").Tag = Elem.ToString

    End Sub

    Private Sub ProcReport()
        With fgBrowse
            ' Report and parameters go tab-joined into Mula.argReport for MontarReport and are
            ' cleared after; FReport is then disposed.
            Mula.argReport = .CurrentRow.Cells("report").FormattedValue & vbTab &
                        .CurrentRow.Cells("params").FormattedValue
        End With
        Cursor.Current = Cursors.WaitCursor
        FReport.MontarReport(Me.Controls, Nothing, "", 1, "")
        Mula.argReport = ""
        FReport.Dispose()
    End Sub

    ''' <summary>
    ''' Calls a parameterless non-public instance method of this form by name, ignoring case, and
    ''' returns its Boolean result. An unknown name leaves mInfo as Nothing; that, or any exception
    ''' from the method, ends in the Catch and returns False. Example: 'preiniciar' runs PreIniciar.
    ''' </summary>
    Private Function CallMetodo(Metodo As String) As Boolean
        CallMetodo = True
        Try
            With Me.GetType
                Dim flagsExp As System.Reflection.BindingFlags = Reflection.BindingFlags.IgnoreCase _
                                                     Or Reflection.BindingFlags.Instance _
                                                     Or Reflection.BindingFlags.NonPublic _
                                                     Or Reflection.BindingFlags.InvokeMethod
                Dim mInfo As MethodInfo = .GetMethod(Metodo, flagsExp)
                CallMetodo = mInfo.Invoke(Me, New Object() {})
            End With
        Catch ex As Exception
            CallMetodo = False
        End Try
    End Function

    ''' <summary>
    ''' Opens FApoio for a button. defaultvalue picks cache slot 0 or 1, and an optional
    ''' prevalidated method must return True first. The image and XML are loaded once per slot.
    ''' expressao holds an 'x,y' offset that becomes screen coordinates of the button. Example: a
    ''' button at screen (300, 200) with '10,25' gives '310,225'.
    ''' </summary>
    Private Function cmdApoio(sender As Control, elem As XElement) As Boolean
        cmdApoio = True
        Dim vNum As Integer = elem.@defaultvalue
        If Not elem.@prevalidated = "" Then
            Try
                cmdApoio = CallMetodo(elem.@prevalidated)
            Catch ex As Exception
                cmdApoio = False
                Dim msgEx = ex
            End Try
            If cmdApoio = False Then Exit Function
        End If
        Dim Size As New Size
        If imgApoio(vNum) Is Nothing _
                  Then imgApoio(vNum) = clsForm.FormImage(elem.@brwcodigo, Size)
        If xeleApoio(vNum) Is Nothing _
                  Then xeleApoio(vNum) = DGCodes.OpenXElement(elem.@getcodigo)
        elem.@tag = xeleApoio(vNum).ToString
        Dim expr() As String = elem.@expressao.Split(","c)
        Dim pt As Point = sender.PointToScreen(New Point(0, 0))
        expr(0) = pt.X + CDbl(expr(0))
        expr(1) = pt.Y + CDbl(expr(1))
        elem.@expressao = String.Concat(expr(0), ",", expr(1))
        FApoio.BackDoor(Me.Handle, elem.@tag, imgApoio(vNum), elem.@expressao)
        FApoio.Dispose()
    End Function

    Private Function PreIniciar() As Boolean
        PreIniciar = True
        ' Copies the form title to FApoio's caption; always returns True.
        FApoio.lbCaption.Text = Me.Text
    End Function

    ''' <summary>
    ''' Validates the start date typed in FApoio: it must not precede EmitidoEm or lie after today.
    ''' For a saved order (OPNr filled), UPFApoio writes the start to the database first; an unsaved
    ''' order only updates the screen. On success the start date and hour are copied, the 'CT'
    ''' controls are disabled and the 'IN' controls enabled.
    ''' </summary>
    Private Function FIniciar() As Boolean
        FIniciar = True
        If CDate(FApoio.Controls("Iniciar").Text) < CDate(Me.Controls("EmitidoEm").Text) Then
            MessageBox.Show("início deve ser maior ou igual a emissão", Me.Text,
                              MessageBoxButtons.OK, MessageBoxIcon.Information)
            FIniciar = False
            Exit Function
        End If
        ' CDate of today's short date string has no time part, so a start dated today is accepted.
        If CDate(FApoio.Controls("Iniciar").Text) > CDate(Now.ToShortDateString) Then
            MessageBox.Show("início não deve ser maior do que hoje.", Me.Text,
                              MessageBoxButtons.OK, MessageBoxIcon.Information)
            FIniciar = False
            Exit Function
        End If

        If Not Me.Controls("OPNr").Text = "" Then FIniciar = UPFApoio()
        If FIniciar Then
            Me.Controls("dtInicio").Text = FApoio.Controls("Iniciar").Text
            Me.Controls("hInicio").Text = FApoio.Controls("HIniciar").Text
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Controls, "notify", "CT"), False)
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Controls, "notify", "IN"), True)
        Else
            MessageBox.Show("Não foi possível atualizar Início.", Me.Text,
                              MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Function

    Private Function PreEncerrar() As Boolean
        PreEncerrar = True
        FApoio.lbCaption.Text = Me.Text
    End Function

    ''' <summary>
    ''' Validates the closing date in FApoio. A template from dtTermino's tag must exist, and the
    ''' date must lie between EmitidoEm and today. It must also not precede the date the template
    ''' query returns. On success UPFApoio updates the database, the date and hour are copied, and
    ''' cmdEncerrar, cmdApontar and the 'EC' controls are disabled.
    ''' </summary>
    Private Function FEncerrar() As Boolean
        FEncerrar = True
        Dim xeleValid As XElement = XElement.Parse(Me.Controls("dtTermino").Tag)
        Dim Args() As String = clsGetTable.GetFormQuery(Me.Name,
                                                        xeleValid.@get,
                                                        xeleValid.@getcodigo)
        If Args(0) = "" Then
            MessageBox.Show("Consulta validação de Término, não encontrada.", Me.Text,
                             MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Not FEncerrar
        End If
        If CDate(FApoio.Controls("Encerrar").Text) < CDate(Me.Controls("EmitidoEm").Text) Then
            MessageBox.Show("Encerramento deve ser maior ou igual a emissão", Me.Text,
                              MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Not FEncerrar
        End If
        If CDate(FApoio.Controls("Encerrar").Text) > CDate(Now.ToShortDateString) Then
            MessageBox.Show("Encerramento não deve ser maior do que hoje.", Me.Text,
                              MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Not FEncerrar
        End If
        Dim dtValiddt As Date = CType(FApoio.Controls("Encerrar").Text, Date)
        Dim send As String = clsValue.ReplaceCtrlString(Me.Controls, Args(0), Args(1), 1, ":")
        Dim dtValid As DataTable = clsGetTable.DTReturn(send, Nothing, SQLConnect, False, False, FEncerrar)
        ' Only the first cell of the result is compared, and DBNull passes.
        If IsDBNull(dtValid.Rows(0).Item(0)) OrElse dtValiddt >= dtValid.Rows(0).Item(0) Then
            FEncerrar = UPFApoio()
            If FEncerrar Then
                Me.Controls("dtTermino").Text = FApoio.Controls("Encerrar").Text
                Me.Controls("hTermino").Text = FApoio.Controls("HEncerrar").Text
                cmdEncerrar.Enabled = False
                cmdApontar.Enabled = False
                clsCtrls.EnabledControls(clsForm.SelectCtrls(Controls, "notify", "EC"), False)
            Else
                MessageBox.Show("Não foi possível atualizar Encerramento.", Me.Text,
                                  MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Else
            MessageBox.Show("Encerramento maior que último movimento de estoque(" & dtValiddt & ").", Me.Text,
                             MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Function

    ''' <summary>
    ''' Writes FApoio's controls tagged insert 'op' into the order row identified by the form's
    ''' 'op-' key controls, in its own transaction. The result is True, and the transaction is
    ''' committed, only when at least one row changed.
    ''' </summary>
    Private Function UPFApoio() As Boolean
        UPFApoio = False

        Dim ctrlsChk = clsForm.SelectCtrls(Me.Controls, "insert", "op-")
        Dim ctrlsIns = clsForm.SelectCtrls(FApoio.Controls, "insert", "op")


        Dim sWhere = clsForm.ControlsWhere(ctrlsChk, 0)
        Dim sUpdate = clsForm.ControlsUpdate(ctrlsIns, 1)
        Dim Adendo As String = "UPDate OrdemProducao Set " + sUpdate + " Where " + sWhere
        Using Tran As SqlTransaction = SQLConnect.BeginTransaction
            UPFApoio = moInsertSql(Adendo, Tran, Nothing) > 0
            If UPFApoio Then
                Tran.Commit()
            Else
                Tran.Rollback()
            End If
        End Using
    End Function

    ''' <summary>
    ''' Excluir Cadastro.
    ''' </summary>
    Private Function DeleteForm() As Integer
        DeleteForm = Nothing
        ' Returns the number of rows deleted. Nothing happens without delete permission, for an
        ' order that has already started, or when the user declines.
        If clsAcesso.Excluir = 0 Then Exit Function

        If Not Me.Controls("dtInicio").Text = "" Then
            MessageBox.Show("Ordem de Produção já iniciada, não será possível realizar exclusão.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Function
        End If

        If MessageBox.Show("Deseja realmente excluir a Ordem de Produção?", "Exclusão OP",
                              MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
            Me.Controls("OPNr").Focus()
            Exit Function
        End If

        ' OPSerie is passed as a parameter, while OPNr goes through DBNumber.
        Dim Cmd As String = "Delete From OrdemProducao " +
                                "Where OPSerie=@OPSerie" +
                                " And OPNr=" + DBNumber(Me.Controls("OPNr").Text)
        Dim SQLTransact As SqlTransaction = SQLConnect.BeginTransaction
        Dim SQLCmd As SqlCommand = SQLConnect.CreateCommand
        SQLCmd.Transaction = SQLTransact
        SQLCmd.CommandText = Cmd
        SQLCmd.Parameters.AddWithValue("@OPSerie", Me.Controls("OPSerie").Text)
        Try
            DeleteForm = SQLCmd.ExecuteNonQuery()
            ' The delete is committed only when a row was deleted. Zero rows or an exception roll
            ' back and report, and the result stays 0.
            If DeleteForm > 0 Then
                SQLTransact.Commit()
            Else
                SQLTransact.Rollback()
                MessageBox.Show("Não foi possível excluir Ordem de Produção.", "Excluir OP",
                                MessageBoxButtons.OK)
            End If
        Catch ex As Exception
            SQLTransact.Rollback()
            MessageBox.Show(ex.Message, "Excluir OP",
                MessageBoxButtons.OK)
            DeleteForm = 0
        Finally
            SQLCmd.Dispose()
            SQLTransact.Dispose()
            Cmd = ""
        End Try
        Cmd = ""
        If DeleteForm > 0 Then
            MessageBox.Show("Ordem de Produção Excluída", Me.Text,
                              MessageBoxButtons.OK, MessageBoxIcon.None)

            ' After a successful delete, the form is reset for a new order.
            Call CancelInput()

        End If
        Me.Controls("OPNr").Focus()

    End Function

    ''' <summary>
    ''' Atualizar Cadastro.
    ''' </summary>
    Private Function UPDateForm() As Integer
        ' PreSerie runs first so a blank series gets its default before VDUPDate checks required
        ' fields. A blank OPNr means a new order to insert; otherwise the existing order is
        ' edited. A positive result clears the form.
        Call PreSerie(DirectCast(Controls("OPSerie"), TextBox), XElement.Parse(Me.Controls("OPSerie").Tag))
        If Not VDUPDate() Then
            UPDateForm = 0
            Exit Function
        End If

        If Me.Controls("OPNr").Text = "" Then
            UPDateForm = InsertForm()
            If UPDateForm > 0 Then
                MessageBox.Show("Ordem de Produção gravada com o Nº.: " + Me.Controls("OPNr").Text, Me.Text,
                                MessageBoxButtons.OK, MessageBoxIcon.None)

            End If

        Else
            UPDateForm = EditForm()
        End If

        ' A message left in Mula.var by the save steps is shown and cleared.
        If Not Mula.var = "" Then
            MessageBox.Show(Mula.var, Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.None)
            Mula.var = ""
        End If

        If UPDateForm > 0 Then CancelInput()

    End Function

    ''' <summary>
    ''' Fills a blank OPSerie from the tag's defaultvalue and keeps a series already typed; always
    ''' returns True.
    ''' </summary>
    Private Function PreSerie(ByVal sender As TextBox, ByVal Elem As XElement) As Boolean
        PreSerie = True

        If Me.Controls("OPSerie").Text = "" Then
            Me.Controls("OPSerie").Text = Elem.@defaultvalue
            Exit Function
        End If


    End Function

    ''' <summary>
    ''' Loads an existing order once its number is entered. Both grids are cleared from row 2, then
    ''' supplies and resources are filled from the queries in the cmdInsumos and cmdRecursos tags.
    ''' Both templates must exist, or nothing is loaded. Control groups follow the order's status,
    ''' 'CI' is always enabled, and the costs are recomputed.
    ''' </summary>
    Private Function PosOPNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        PosOPNr = True
        DGCodes.ClearDGV(FGrade, 2, 0, FGrade.Columns("ProdutoNr").Index, -1, -1)
        DGCodes.ClearDGV(fgRecursos, 2, 0, fgRecursos.Columns("RecursoNr").Index, -1, -1)
        Dim ElemI As XElement = XElement.Parse(Me.Controls("cmdInsumos").Tag)
        Dim ElemR As XElement = XElement.Parse(Me.Controls("cmdRecursos").Tag)
        Dim Args() As String = clsGetTable.GetFormQuery(Me.Name,
                                                ElemI.@get,
                                                ElemI.@getcodigo)
        If Args(0) = "" Then Exit Function
        Dim ArgsR() As String = clsGetTable.GetFormQuery(Me.Name, ElemR.@get, ElemR.@getcodigo)
        If ArgsR(0) = "" Then Exit Function

        Dim Cmd As String = clsValue.ReplaceCtrlString(Me.Controls, Args(0), Args(1), 1, ":")
        dtInsumos = RetDataTable(Cmd,
                                     Nothing,
                                     Nothing,
                                     1,
                                     True,
                                     True)

        ' A missing result or no rows leaves the supply grid cleared; resources are still loaded.
        If Not dtInsumos Is Nothing Then
            If dtInsumos.Rows.Count > 0 Then
                ' Rows are written in order from the first data row, keeping table index equal to
                ' grid row minus 2.
                Dim nRowgrd = nRowItens
                With Me.FGrade
                    For Each dr As DataRow In dtInsumos.Rows
                        Call dtrowTodgrow(dr,
                                          .Rows(nRowgrd))
                        nRowgrd += 1
                    Next
                End With
                Call SumRowsCols(FGrade, dtInsumos)
            End If
        End If

        Cmd = clsValue.ReplaceCtrlString(Me.Controls, ArgsR(0), ArgsR(1), 1, ":")
        dtRecursos = RetDataTable(Cmd,
                                     Nothing,
                                     Nothing,
                                     1,
                                     True,
                                     True)

        If Not dtRecursos Is Nothing Then
            If dtRecursos.Rows.Count > 0 Then
                Dim nRowgrd = nRowItens
                With Me.fgRecursos
                    For Each dr As DataRow In dtRecursos.Rows
                        Call dtrowTodgrow(dr,
                                          .Rows(nRowgrd))
                        nRowgrd += 1
                    Next
                End With
                Call SumRowsCols(fgRecursos, dtRecursos)
            End If
        End If

        clsCtrls.EnabledControls(clsForm.SelectControls(Controls, 1, "Notas", "notify", "s."), False)
        Dim Inicio As Boolean = Not Me.Controls("DTInicio").Text = ""
        Dim Termino As Boolean = Not Me.Controls("DTTermino").Text = ""
        ' Select Case True takes the first true case, so a finished order is handled only by the
        ' first branch. A finished order disables 'EC'. A started one disables 'CT' and enables
        ' 'IN'. Otherwise 'CT' is enabled and 'IN' disabled.
        Select Case True
            Case Termino
                clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "EC"), Not Termino)
            Case Inicio
                clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "CT"), Not Inicio)
                clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "IN"), Inicio)
            Case Else
                clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "CT"), True)
                clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "IN"), False)
        End Select
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "CI"), True)

        Call CalcOP()
        ' PosOPNr is still True here, so the explode button is disabled for a loaded order.
        cmdExplodir.Enabled = Not PosOPNr

    End Function

    Private Function PosxOPNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        PosxOPNr = True
        ' Same reset as CancelInput, except that the control selection starts at the sender's
        ' TabIndex instead of 1. A blank number moves focus to Uso.
        Dim CtlList = clsForm.SelectControls(Controls, sender.TabIndex, Controls.Count - 1, "notify", "~")
        clsCtrls.ClearCtrls(CtlList)
        dtInsumos = Nothing
        dtRecursos = Nothing
        clsCtrls.MCControls(CtlList)
        Call InitDefault()
        If sender.Text = "" Then
            Controls("Uso").Focus()

        End If

    End Function

    Private Function PosQtde(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        PosQtde = True

        ' Asks for confirmation when Qtde exceeds Capacidade, for example 120 against 100;
        ' answering No returns False.
        If CDec(Controls("Qtde").Text) > CDec(Controls("Capacidade").Text) Then
            If MessageBox.Show($"Quantidade é maior do que capacidade produtiva.{ControlChars.Cr}{ControlChars.Cr}Confirma quantidade?", Me.Text,
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                PosQtde = False
            End If
        End If

    End Function

    Private Function PosEmitidoEm(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        PosEmitidoEm = True

        ' Rejects a future emission date. Otherwise it clears the controls tagged relation DI or
        ' DT.
        If CDate(sender.Text) > CDate(Now.ToShortDateString) Then
            MessageBox.Show("Data de emissão não deve ser maior do que Hoje.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            PosEmitidoEm = False
            Exit Function
        End If
        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Controls, "relation", "DI", "DT"))
    End Function

    Private Function PosdtInicioP(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        PosdtInicioP = True

        ' The planned start must not precede emission. On success the controls tagged relation DT
        ' are cleared.
        If CDate(sender.Text) < CDate(Controls("EmitidoEm").Text) Then
            MessageBox.Show("Previsão de início deve ser maior ou igual a emissão", Me.Text,
                              MessageBoxButtons.OK, MessageBoxIcon.Information)
            PosdtInicioP = False
            Exit Function
        End If
        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Controls, "relation", "DT"))
    End Function

    Private Function PosdtTerminoP(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        PosdtTerminoP = True

        ' The planned end must not precede the planned start; equal dates pass.
        If CDate(sender.Text) < CDate(Controls("dtInicioP").Text) Then
            MessageBox.Show("Previsão de término deve ser maior ou igual a previsão de início", Me.Text,
                              MessageBoxButtons.OK, MessageBoxIcon.Information)
            PosdtTerminoP = False
            Exit Function
        End If

    End Function

    Private Function PoshTerminoP(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        PoshTerminoP = True

        ' Applies only when start and end fall on the same day. Hours are compared as strings,
        ' which orders correctly for same-width text such as '08:00' < '14:30'.
        If (CDate(Controls("dtInicioP").Text) = CDate(Controls("dtTerminoP").Text) And
                        sender.Text < Controls("hInicioP").Text) Then
            MessageBox.Show("Previsão de término deve ser maior ou igual a previsão de início", Me.Text,
                              MessageBoxButtons.OK, MessageBoxIcon.Information)
            PoshTerminoP = False
            Exit Function
        End If

    End Function

    Private Function PosnLote(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        ' Always reports the lot as already in stock and returns False, setting focusnfound to
        ' 'nLote' on the element.
        PosnLote = False
        MessageBox.Show("Lote " + Controls("nLote").Text + ", já lançado no estoque.", Me.Text,
             MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        elem.@focusnfound = "nLote"

    End Function

    Private Function PreLocalNrI(ByVal sendet As TextBox, ByVal elem As XElement) As Boolean
        PreLocalNrI = True
        ' Restores the default location number and name when LocalNrI or LocalNr is blank; Or
        ' evaluates both tests.
        If Me.Controls("LocalNrI").Text = "" Or Me.Controls("LocalNr").Text = "" Then
            Me.Controls("LocalNrI").Text = elem.@defaultvalue
            Dim elemx As XElement = XElement.Parse(Me.Controls("LocalI").Tag)
            Me.Controls("LocalI").Text = elemx.@defaultvalue
        End If
    End Function

    Private Function VDRegras() As Boolean
        VDRegras = False
        ' A product with Controlavalidade checked needs an nLote. After that, the required-field
        ' check decides the result.
        If CType(Me.Controls("Controlavalidade"), CheckBox).Checked = True And Me.Controls("nLote").Text = "" Then
            MessageBox.Show("Produto exige controle de Lote.", Me.Text,
                              MessageBoxButtons.OK, MessageBoxIcon.None)
            Me.Controls("nLote").Focus()
            Exit Function
        End If
        VDRegras = VDNullValue()
    End Function

    ''' <summary>
    ''' Updates a saved order and its rows in one transaction. OPProdutoNr's insert attribute is
    ''' blanked while the SQL is built, so the 'op+' selection leaves it out of the SET list. It is
    ''' restored to 'op+' afterwards.
    ''' </summary>
    Private Function EditForm() As Integer
        EditForm = Nothing
        Dim Elem As XElement = XElement.Parse(Me.Controls("OPProdutoNr").Tag)
        Elem.@insert = ""
        Me.Controls("OPProdutoNr").Tag = Elem.ToString
        Dim ctrlsChk = clsForm.SelectCtrls(Controls, "insert", "op-")
        Dim ctrlsIns = clsForm.SelectCtrls(Controls, "insert", "op+")
        Dim sWhere = clsForm.ControlsWhere(ctrlsChk, 0)
        Dim sUpdate = clsForm.ControlsUpdate(ctrlsIns, 1)
        Dim Cmd As String = "UPDate OrdemProducao Set " + sUpdate + " Where " + sWhere
        ' The header and all row writes share this transaction; any zero count at the end leaves
        ' it rolled back.
        Using Tran As SqlTransaction = SQLConnect.BeginTransaction
            EditForm = moInsertSql(Cmd, Tran, Nothing)
            If EditForm > 0 Then
                Dim nRow = nRowItens
                Dim nItem As Integer = 0
                Dim ctrlsCells = clsDGV.SelectCols(FGrade, "insert", "opi-")
                Dim ctrlsInsCells = clsDGV.SelectCols(FGrade, "insert", "opi+")
                Dim insCells = clsDGV.SelectCols(FGrade, "insert", "opi")

                ' Reset so the result reflects the row writes rather than the header update.
                EditForm = 0
                With FGrade
                    ' Each supply row is updated by its key columns ('opi-'). When no row changed,
                    ' it is inserted with the 'opi' columns. Items are numbered from 1, and the
                    ' loop stops at the first row without a product. Example: products in rows 2
                    ' to 4 give items 1 to 3.
                    Do
                        nItem += 1
                        .Rows(nRow).Cells("OPSerie").Value = Controls("OPSerie").Text
                        .Rows(nRow).Cells("OPNr").Value = Controls("OPNr").Text
                        .Rows(nRow).Cells("Item").Value = nItem
                        Dim Adendo As String = "UPDate OPInsumo Set " +
                            clsDGV.CellsSqlUpd(.Rows(nRow), ctrlsInsCells, 0) +
                            " Where " + clsDGV.CellsSqlWhere(.Rows(nRow), ctrlsCells)
                        EditForm = moInsertSql(Adendo, Tran, Nothing)
                        If EditForm = 0 Then
                            Adendo = "Insert Into OPInsumo " + clsDGV.CellSqlIns(.Rows(nRow), insCells, 0)
                            EditForm = moInsertSql(Adendo, Tran, Nothing)
                            If EditForm = 0 Then
                                ' Only the first failure message is kept; the loop stops and the
                                ' later zero count rolls the transaction back.
                                Mula.var = IIf(Mula.var = "", "Não foi possível gravar Insumo: " &
                                          .Rows(nRow).Cells("Codigo").FormattedValue, Mula.var)
                                Exit Do
                            Else
                                nRow += 1
                            End If

                        Else
                            nRow += 1
                        End If
                    Loop While Not .Rows(nRow).Cells("ProdutoNr").FormattedValue = ""
                End With
                ' Resources are written the same way, but only when the first resource row has a
                ' RecursoNr; their item numbers restart at 1.
                If (EditForm > 0 And
                   Not fgRecursos.Rows(nRowItens).Cells("RecursoNr").FormattedValue = "") Then
                    nRow = nRowItens
                    nItem = 0
                    With fgRecursos
                        Dim ctrlsCellsr = clsDGV.SelectCols(fgRecursos, "insert", "opr-")
                        Dim ctrlsInsCellsr = clsDGV.SelectCols(fgRecursos, "insert", "opr+")
                        Dim insCellsr = clsDGV.SelectCols(fgRecursos, "insert", "opr")

                        Do
                            nItem += 1
                            .Rows(nRow).Cells("OPSerie").Value = Controls("OPSerie").Text
                            .Rows(nRow).Cells("OPNr").Value = Controls("OPNr").Text
                            .Rows(nRow).Cells("Item").Value = nItem
                            Dim Adendo As String = "UPDate OPRecurso Set " +
                                clsDGV.CellsSqlUpd(.Rows(nRow), ctrlsInsCellsr, 0) +
                                " Where " + clsDGV.CellsSqlWhere(.Rows(nRow), ctrlsCellsr)
                            EditForm = moInsertSql(Adendo, Tran, Nothing)
                            If EditForm = 0 Then
                                Adendo = "Insert Into OPRecurso " + clsDGV.CellSqlIns(.Rows(nRow), insCellsr, 0)
                                EditForm = moInsertSql(Adendo, Tran, Nothing)
                                If EditForm = 0 Then
                                    Mula.var = IIf(Mula.var = "", "Não foi possível gravar Recurso: " &
                                              .Rows(nRow).Cells("Recurso").FormattedValue, Mula.var)
                                    Exit Do
                                Else
                                    nRow += 1
                                End If

                            Else
                                nRow += 1
                            End If
                        Loop While Not .Rows(nRow).Cells("RecursoNr").FormattedValue = ""
                    End With
                End If

                ' Commit happens only when the last write returned a positive count.
                If EditForm > 0 Then
                    Tran.Commit()
                Else
                    Tran.Rollback()
                End If
            Else
                Tran.Rollback()
            End If
        End Using

        Elem.@insert = "op+"
        Me.Controls("OPProdutoNr").Tag = Elem.ToString
        If EditForm = 0 Then
            MessageBox.Show(CStr(IIf(Mula.var = "", "Não foi possível editar Ordem.", Mula.var)), Me.Text,
               MessageBoxButtons.OK, MessageBoxIcon.None)
            Mula.var = ""
        End If
    End Function

    ''' <summary>
    ''' Inserts a new order. The next number comes from Contadores inside the transaction, and a
    ''' non-numeric result rolls back. The number is placed in OPNr, and the controls tagged 'op'
    ''' make up the header insert. Then every supply row from row 2 is inserted, and every resource
    ''' row too when the first resource row is filled.
    ''' </summary>
    Private Function InsertForm() As Integer
        InsertForm = Nothing
        Dim ctrlsIns = clsForm.SelectCtrls(Controls, "insert", "op")
        Using Tran As SqlTransaction = SQLConnect.BeginTransaction
            Dim W As String = Contadores(0, "OrdemProducao", 0, 1, Tran)
            If Not IsNumeric(W) Then
                Tran.Rollback()
            Else
                Controls("OPNr").Text = W
                Dim Cmd = clsForm.ControlsInsert(ctrlsIns, 1)
                ' Cmd(0) holds the column list and Cmd(1) the matching values, both built from the
                ' 'op' controls.
                Dim Adendo As String = "Insert Into OrdemProducao (" + Cmd(0) + ") Values (" + Cmd(1) + ")"
                InsertForm = moInsertSql(Adendo, Tran, Nothing)
                If InsertForm > 0 Then
                    Dim nRow As Integer = nRowItens
                    Dim nItem As Integer = 1
                    Dim ctrlsCells = clsDGV.SelectCols(FGrade, "insert", "opi")
                    InsertForm = 0
                    With FGrade
                        Do
                            .Rows(nRow).Cells("OPSerie").Value = Controls("OPSerie").Text
                            .Rows(nRow).Cells("OPNr").Value = Controls("OPNr").Text
                            .Rows(nRow).Cells("Item").Value = nItem
                            Adendo = "Insert Into OPInsumo " + clsDGV.CellSqlIns(.Rows(nRow), ctrlsCells, 0)
                            InsertForm = moInsertSql(Adendo, Tran, Nothing)
                            If InsertForm = 0 Then
                                Mula.var = IIf(Mula.var = "", "Não foi possível inserir Insumo..: " &
                                         .Rows(nRow).Cells("Codigo").FormattedValue, Mula.var)
                                Exit Do
                            Else
                                nRow += 1
                                nItem += 1
                            End If

                        Loop While Not .Rows(nRow).Cells("ProdutoNr").FormattedValue = ""

                        If (InsertForm > 0 And
                            Not fgRecursos.Rows(nRowItens).Cells("RecursoNr").FormattedValue = "") _
                           Then
                            ' Resource item numbers continue from nItem. Example: three supplies
                            ' take items 1 to 3, then two resources take 4 and 5.
                            nRow = nRowItens
                            Dim ctrlsCellsr = clsDGV.SelectCols(fgRecursos, "insert", "opr")
                            With fgRecursos
                                Do
                                    .Rows(nRow).Cells("OPSerie").Value = Controls("OPSerie").Text
                                    .Rows(nRow).Cells("OPNr").Value = Controls("OPNr").Text
                                    .Rows(nRow).Cells("Item").Value = nItem
                                    Adendo = "Insert Into OPRecurso " + clsDGV.CellSqlIns(.Rows(nRow), ctrlsCellsr, 0)
                                    InsertForm = moInsertSql(Adendo, Tran, Nothing)
                                    If InsertForm = 0 Then
                                        Mula.var = IIf(Mula.var = "", "Não foi possível inserir Recurso..: " &
                                                 .Rows(nRow).Cells("Recurso").FormattedValue, Mula.var)
                                        Exit Do
                                    Else
                                        nRow += 1
                                        nItem += 1
                                    End If

                                Loop While Not .Rows(nRow).Cells("RecursoNr").FormattedValue = ""
                            End With

                        End If
                        ' Committed only when the last insert returned a positive count.
                        If InsertForm > 0 Then
                            Tran.Commit()
                        Else
                            Tran.Rollback()
                        End If

                    End With
                Else
                    Tran.Rollback()
                End If
            End If
        End Using

        If InsertForm = 0 Then

            MessageBox.Show(CStr(IIf(Mula.var = "", "Não foi possível inserir Ordem.", Mula.var)), Me.Text,
               MessageBoxButtons.OK, MessageBoxIcon.None)
            ' On failure OPNr is blanked, so the next save tries an insert again.
            Me.Controls("OPNr").Text = ""
            Mula.var = ""
        End If

    End Function

    Public Sub BackDoor(ByVal Arg As String, ByVal Argx() As String)

        ' Entry point for other code. Only the command 'cancelinput' is recognised, matched
        ' case-insensitively.
        Dim Cmd As String = Arg.ToLower
        Select Case Cmd
            Case "cancelinput"
                Call CancelInput()
        End Select

    End Sub

#End Region

#Region " Explodir "

    Private Sub cmdExplodir_Click(sender As Object, e As EventArgs) Handles cmdExplodir.Click
        ' Once VDRegras passes, explodes the product into supplies and resources and moves to the
        ' first supply's Codigo. It then recomputes totals and costs and disables itself.
        If VDRegras() Then
            Call BoomInsumos()
            FGrade.Rows(nRowItens - 1).Cells("ProdutoNr").Value = 0
            Call BoomRecursos()
            ' Clearing CurrentCell first makes the next assignment a real cell change, even when
            ' the target was already current.
            FGrade.CurrentCell = Nothing
            FGrade.CurrentCell = FGrade(FGrade.Columns("Codigo").Index, nRowItens)
            FGrade.Focus()
            Call SumRowsCols(FGrade, dtInsumos)
            Call SumRowsCols(fgRecursos, dtRecursos)
            Call CalcOP()
            cmdExplodir.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Loads the supplies through the query named in the Get child of cmdExplodir's tag and writes
    ''' them from row 2 down. It returns False when the template is missing or returns no rows, and
    ''' the grid is then left untouched.
    ''' </summary>
    Private Function BoomInsumos() As Boolean
        Dim vbSucesso As Boolean = True
        Dim Elem As XElement = XElement.Parse(cmdExplodir.Tag)
        Dim elemItem = Elem.Element("Get")
        Dim Args() As String = clsGetTable.GetFormQuery(Me.Name,
                                                        elemItem.@query,
                                                        elemItem.@number)
        If Args(0) = "" Then Return Not vbSucesso
        Dim Cmd As String = clsValue.ReplaceCtrlString(Me.Controls, Args(0), Args(1), 1, ":")
        dtInsumos = RetDataTable(Cmd,
                                 Nothing,
                                 Nothing,
                                 1,
                                 True,
                                 True)

        If dtInsumos Is Nothing OrElse dtInsumos.Rows.Count = 0 Then Return Not vbSucesso

        Dim nRow = nRowItens
        With Me.FGrade
            For Each dRow As DataRow In dtInsumos.Rows
                Call dtrowTodgrow(dRow,
                                  .Rows(nRow))
                nRow += 1
            Next
        End With
        Return vbSucesso
    End Function

    ''' <summary>
    ''' Resource counterpart of BoomInsumos, using the GetRecursos child element.
    ''' </summary>
    Private Function BoomRecursos() As Boolean
        Dim vbSucesso As Boolean = True
        Dim Elem As XElement = XElement.Parse(cmdExplodir.Tag)
        Dim elemItem = Elem.Element("GetRecursos")
        Dim Args() As String = clsGetTable.GetFormQuery(Me.Name,
                                                        elemItem.@query,
                                                        elemItem.@number)
        If Args(0) = "" Then Return Not vbSucesso
        Dim Cmd As String = clsValue.ReplaceCtrlString(Me.Controls, Args(0), Args(1), 1, ":")
        dtRecursos = RetDataTable(Cmd,
                                 Nothing,
                                 Nothing,
                                 1,
                                 True,
                                 True)

        If dtRecursos Is Nothing OrElse dtRecursos.Rows.Count = 0 Then Return Not vbSucesso

        Dim nRow = nRowItens
        With Me.fgRecursos
            For Each dRow As DataRow In dtRecursos.Rows
                Call dtrowTodgrow(dRow,
                                  .Rows(nRow))
                nRow += 1
            Next
        End With
        Return vbSucesso
    End Function

#End Region

#Region " Eventos "

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Double-clicking the caption re-centres the form in mdiRect.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' The offset is minus the click point inside the label, so MouseMove places the form at
        ' the pointer minus that point. Example: a click at (40, 10) with the pointer at (500,
        ' 300) gives (460, 290).
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    Private Sub FGrade_Scroll(sender As Object, e As System.Windows.Forms.ScrollEventArgs) Handles FGrade.Scroll
        VisualFind.Visible = False
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' Detaches the active text box's leave and validating handlers, and the grids' cell
        ' validation, before closing, so closing does not start field or cell validation.
        If TypeOf Me.ActiveControl Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If
        RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating
        RemoveHandler fgRecursos.CellValidating, AddressOf clsDGV.CellValidating

        Me.Close()

    End Sub

    Private Sub XBrowse()
        clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
    End Sub

#End Region

    ''' <summary>
    ''' Draws a 2-pixel light-blue line under row 0 of either grid, from the left edge to the start
    ''' of the vertical scroll bar, separating the totals row from the data rows.
    ''' </summary>
    Private Sub DG_RowPostPaint(sender As Object, e As DataGridViewRowPostPaintEventArgs)
        'https://stackoverflow.com/questions/21351191/datagridview-row-line-color-is-removed-when-selection-is-changed
        If e.RowIndex = 0 Then
            Dim grid As DataGridView = CType(sender, DataGridView)
            Dim sb As VScrollBar = grid.Controls.OfType(Of VScrollBar)().SingleOrDefault()
            Dim pn As Pen = New Pen(Color.LightBlue, 2)
            Dim pnt As Point = New Point(0, e.RowBounds.Bottom - 1)
            Dim pntr As Point = New Point(grid.Width - sb.Width, e.RowBounds.Bottom - 1)
            e.Graphics.DrawLine(pn, pnt, pntr)
        End If
    End Sub

    ''' <summary>
    ''' Resource version of LiberaCelula for fgRecursos, keyed on RecursoNr and the Recurso column;
    ''' True means read-only. The lock='1' test comes before the empty-row test here, but both
    ''' return True, so the outcome is the same.
    ''' </summary>
    Private Function LiberaCelulaRecurso(nRow As Integer, nCol As Integer) As Boolean
        LiberaCelulaRecurso = True
        Dim VNegoc As Boolean = Not Me.Controls("DTTermino").Text = ""
        With fgRecursos
            Dim Elem As XElement = XElement.Parse(.Columns(nCol).HeaderCell.Tag)

            Select Case True
                Case nRow < nRowItens

                Case VNegoc

                Case nRow > nRowItens And
                         .Rows(nRow - 1).Cells("RecursoNr").FormattedValue = ""

                Case .Columns(nCol).Name.ToLower = "recurso" And
                     .Rows(nRow).Cells("RecursoNr").FormattedValue = ""
                    LiberaCelulaRecurso = False
                Case Elem.@lock = "1"

                Case .Rows(nRow).Cells("RecursoNr").FormattedValue = ""

                Case Else
                    LiberaCelulaRecurso = False

            End Select
        End With
    End Function

    Private Function IReport(ByVal sender As Control, ByVal elem As XElement) As Boolean
        IReport = True
        ' xmlbrowse is set to defaultvalue only for the ClickBrowse call and cleared after, so the
        ' browse source applies to this click alone.
        elem.@xmlbrowse = elem.@defaultvalue
        sender.Tag = elem.ToString
        clsCtrls.ClickBrowse(sender, New EventArgs)
        elem.@xmlbrowse = ""
        sender.Tag = elem.ToString
    End Function

    Private Sub ShowReport()
        With fgBrowse.CurrentRow
            ' Report fields go tab-joined into Mula.argReport, with an empty third field before
            ' Header; MontarReport receives FGrade's current row.
            Mula.argReport = .Cells("Report").FormattedValue & vbTab &
                        .Cells("Params").FormattedValue & vbTab &
                        "" & vbTab &
                        .Cells("Header").FormattedValue
        End With
        FReport.MontarReport(Me.Controls, FGrade.CurrentRow, "", 1, "")
        Mula.argReport = ""
        FReport.Dispose()
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub ShowEtiqueta()
        With fgBrowse.CurrentRow
            Mula.argReport = .Cells("Report").FormattedValue & vbTab &
                        .Cells("Params").FormattedValue
        End With
        ' Label printing: same hand-over as ShowReport, with 'BoomEtiqueta' passed to
        ' MontarReport.
        FReport.MontarReport(Me.Controls, FGrade.CurrentRow, "BoomEtiqueta", 1, "")
        Mula.argReport = ""
        FReport.Dispose()
        Cursor.Current = Cursors.Default

    End Sub

    ''' <summary>
    ''' Prices a new resource quantity at vUnitario, rounded to SDec.Unitario places away from zero:
    ''' 2.5 at 40.00 gives 100.00. The table row and the grid cell get the value, then totals and
    ''' costs are recomputed.
    ''' </summary>
    Private Function PosQtdeRec(ByVal curCell As DataGridViewCell, ByVal elem As XElement) As Boolean
        PosQtdeRec = True
        Dim nRow As Integer = curCell.RowIndex
        Dim nCol As Integer = curCell.ColumnIndex
        Dim qPedida As Decimal = curCell.EditedFormattedValue
        Dim pCusto As Decimal = fgRecursos.Rows(nRow).Cells("vUnitario").FormattedValue
        Dim vRecurso As Decimal = Round(qPedida * pCusto, SDec.Unitario, MidpointRounding.AwayFromZero)
        Dim CellName = fgRecursos.Columns(nCol).Name
        dtRecursos.Rows(nRow - 2).Item(CellName) = qPedida
        dtRecursos.Rows(nRow - 2).Item("Valor") = vRecurso
        fgRecursos.Rows(nRow).Cells("Valor").Value = vRecurso
        Call SumRowsCols(fgRecursos, dtRecursos)
        Call CalcOP()
    End Function

    Private Sub fgRecursos_CellEnter(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles fgRecursos.CellEnter
        ' Mono moves the focus between the grids while the closed form disposes them (clsDGV gone).
        If clsDGV Is Nothing Then Exit Sub
        ' Same cell-entry handling as FGrade_CellEnter, with locking through LiberaCelulaRecurso.
        Dim DGV As DataGridView = fgRecursos
        clsDGV.CellEnter(sender, e)
        nRowChange = e.RowIndex
        DGV.CurrentCell.ReadOnly = CType(IIf(e.RowIndex < 2, True, LiberaCelulaRecurso(e.RowIndex, e.ColumnIndex)), Boolean)
        Call TFVisualFind(DGV.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False), DGV.Location, DGV.CurrentCell.ReadOnly, DGV.CurrentRow.DefaultCellStyle.BackColor)
        Call Aplicacao.ElemColTag(DGV.Columns(e.ColumnIndex))
        DGV = Nothing

    End Sub

    Private Sub fgRecursos_CellLeave(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles fgRecursos.CellLeave
        clsDGV?.CellLeave(sender, e)
    End Sub

    Private Sub fgRecursos_CellMouseClick(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles fgRecursos.CellMouseClick

        fgRecursos_CellEnter(sender, New Windows.Forms.DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))

    End Sub

    Private Sub fgRecursos_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles fgRecursos.DataError
        e.Cancel = False
    End Sub

    ''' <summary>
    ''' When the form loses activation, the active control is validated. This is skipped while F5 or
    ''' Enter navigation is in progress (Mula.key), when nothing has focus, or once FormClosed has
    ''' released clsCtrls.
    ''' </summary>
    Private Sub FOrdemProducao_Deactivate(sender As Object, e As System.EventArgs) Handles Me.Deactivate
        If Mula.key = Keys.F5 Or Mula.key = Keys.Enter Then
            Exit Sub
        ElseIf Me.ActiveControl Is Nothing Then
            Exit Sub
        ElseIf clsCtrls Is Nothing Then
            Exit Sub
        End If
        Call clsCtrls.VDActiveCtrl(Me.ActiveControl)

    End Sub


End Class
