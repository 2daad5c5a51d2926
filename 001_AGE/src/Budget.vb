Imports System.ComponentModel
Imports System.Data.SqlClient
Imports AGE.AGEClass
Imports AGE.AGEDeclares
Imports AGE.AGEForms
Imports AGE.AGETables
Imports AGE.AGEGrid
Imports AGE.AGEDocs

Public Class Budget

    ''' <summary>
    ''' isMouseDown and mouseOffset hold the title-bar drag: lbCaption_MouseDown sets both,
    ''' lbCaption_MouseMove reads them while the button is held, and lbCaption_MouseUp clears the
    ''' flag.
    ''' </summary>
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    ''' <summary>
    ''' Set by FGrade_CellEnter to the row index of the last grid cell entered.
    ''' </summary>
    Private nRowChange As Integer = 0
    ''' <summary>
    ''' Period columns run from this index up to the one before the last column, which holds the row
    ''' total; the column at nColPeriodo - 1 is added into the totals by SumColTotal and
    ''' SumColTotalSaldo.
    ''' </summary>
    Private nColPeriodo As Integer = 2 'Coluna onde inicia os períodos
    Dim ColorTip As Color = Color.Red
    Dim ColorText As Color = Keyb.BoxText.ColorFore
    Dim EleRecebedor As XElement
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetBudget with the query result that builds the grid, and cleared by CancelInput.
    ''' </summary>
    Dim dtItens As DataTable
    Dim dtContrato As DataTable
    Dim dtContratoIO As DataTable
    Dim dtItemIO As DataTable
    ''' <summary>
    ''' Grid layout loaded once in SetComps; InitGrade works on a copy, so this element keeps its
    ''' original nodes across reloads.
    ''' </summary>
    Dim xmlgrade As XElement
    'Collections
    Dim clsReport As New List(Of Reportcls)
    Dim clsTables As New PopTables
    Dim clsImage As New AGEFileIO.ControlFile
    Dim clsForm As New AGEForms.AGEForm
    Dim clsCtrls As New AGEForms.FormControls
    Dim clsKeyb As New AGEForms.KeyBoard
    Dim clsCellType As New Keyb.DGCellType
    ''' <summary>
    ''' Stays Nothing until Budget_Activated loads the access row; while it is Nothing, PosValor
    ''' does not check write permission.
    ''' </summary>
    Dim clsAcesso As Acessocls
    Dim clsRotina As New QSQL.UserApl
    Dim clsDGV As New DGV
    Dim clsGetTable As New GetTables
    Dim clsValue As New AGEForms.AGEValue
    Private TTipForm As ToolTip

    ''' <summary>
    ''' WS_EX_COMPOSITED has Windows paint the form and all its child controls in one
    ''' double-buffered pass, which keeps the grid from flickering when its columns are rebuilt.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000 ' Turn on WS_EX_COMPOSITED
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Keys are routed here before the focused control sees them; returning True consumes the key,
    ''' and the branch is chosen by the exact type of the control that owns the message handle.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim bResult As Boolean
        Dim Campo As Control = Control.FromHandle(msg.HWnd)
        Select Case True
            ' Modifier keys add high bits to keyData, so Shift+F1 falls outside F1..F9 and only
            ' unmodified F1 to F9 are taken.
            Case keyData >= Keys.F1 And keyData <= Keys.F9
                TeclasAcao(keyData)
                Return True

            ' Back and Delete are passed on here, ahead of the TextBox branch, so KeybTxtBox never
            ' filters them.
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)

            Case keyData = Keys.Delete
                Return MyBase.ProcessCmdKey(msg, keyData)

            ' Exact type comparison: a control derived from TextBox does not match and gets the
            ' default handling.
            Case Campo.GetType Is GetType(TextBox)
                Dim txtBox As TextBox = Campo
                Select Case keyData
                    Case Keys.Enter, Keys.Tab
                        ' A multiline box keeps Enter and Tab for itself.
                        If txtBox.Multiline Then Return MyBase.ProcessCmdKey(msg, keyData)
                        Mula.key = Keys.Enter
                        ' Moves forward to the next tab stop inside the same parent and wraps
                        ' around after the last one.
                        Campo.Parent.SelectNextControl(txtBox, True, True, False, True)
                        Return True
                    Case Keys.Down
                        ' With the browse flag set, Down opens the field's browse list instead of
                        ' moving the caret.
                        If Keyb.Num.Brw Then
                            clsCtrls.ClickBrowse(txtBox, New EventArgs)
                            Return True
                        Else
                            Return MyBase.ProcessCmdKey(msg, keyData)
                        End If
                    Case Else
                        bResult = clsKeyb.KeybTxtBox(txtBox, New KeyEventArgs(keyData))
                        ' KeybTxtBox returns True to let the key through to normal processing;
                        ' False means it was handled and the key is consumed.
                        Return If(bResult, MyBase.ProcessCmdKey(msg, keyData), True)
                End Select

            ' While a grid cell is in edit mode, keystrokes arrive at its editing TextBox, not at
            ' the grid.
            Case Campo.GetType Is GetType(DataGridViewTextBoxEditingControl)
                Select Case keyData
                    Case Keys.Enter, Keys.Tab
                        Mula.key = Keys.Enter
                        Dim GridC As DataGridView = CType(Campo, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        ' Enter and Tab in a cell being edited are committed through CellTabEnter
                        ' for the grid's current cell, and the key never reaches the grid's own
                        ' Enter handling.
                        Mula.Sucesso = clsDGV.CellTabEnter(GridC.CurrentCell, New KeyEventArgs(keyData))
                        Return True
                    Case Keyb.Num.Brw And Keys.F10
                        Dim GridC As DataGridView = CType(Campo, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        clsDGV.CellBrowse(GridC, New KeyEventArgs(keyData))
                        Return True
                    Case Else
                        ' The sense is the reverse of the TextBox branch: Mula.Sucesso holds the
                        ' negated result, so True here consumes the key.
                        Mula.Sucesso = Not clsKeyb.KeybTxtBox(Campo, New KeyEventArgs(keyData))
                        Return If(Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))
                End Select

            Case Campo.GetType Is GetType(DataGridView)
                Select Case True
                    Case keyData = Keys.Enter
                        ' The grid's Tag holds its XML settings; with notifybw="1", Enter on a
                        ' checkbox cell runs ExitCell with the column's header-tag XML instead of
                        ' moving to the next row.
                        Dim XCtrl As XElement = XElement.Parse(Campo.Tag)
                        If XCtrl.@notifybw = "1" Then
                            If TypeOf CType(Campo, DataGridView).CurrentCell Is DataGridViewCheckBoxCell Then
                                Dim sCol As String = CType(Campo, DataGridView).CurrentCell.OwningColumn.Name
                                Dim xCol As XElement = XElement.Parse(CType(Campo, DataGridView).Columns(sCol).HeaderCell.Tag)
                                clsDGV.ExitCell(xCol, CType(Campo, DataGridView).CurrentCell, False)
                                Return True
                            End If
                        End If
                    ' fgBrowse_PreviewKeyDown sets this value after a plain Tab returns focus to
                    ' the grid's editor; exactly one key is swallowed, and the flag is reset to 0.
                    Case Mula.key = -27
                        Mula.key = 0
                        Return True
                End Select

            Case Campo.GetType Is GetType(CheckBox)
                Select Case keyData
                    Case Keys.Enter
                        ' Enter on a checkbox advances to the next control, as in a single-line
                        ' TextBox.
                        Campo.Parent.SelectNextControl(Campo, True, True, False, True)
                        Return True
                End Select

        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' Only F1 does anything: it opens a help search whose term is the form caption with spaces
    ''' replaced by "+", using the shell's default handler; F2 to F9 reach this method and are
    ''' consumed without effect.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                Dim FNome As String = "https://help.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+")
                Process.Start(FNome)
        End Select
    End Sub
    ''' <summary>
    ''' Runs each time the form gains focus; the access row is fetched only while clsAcesso is still
    ''' Nothing, so normally once.
    ''' </summary>
    Private Sub Budget_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetWindowText(tbForms.Rows(0).Item(0), Me.Handle)
        If clsAcesso Is Nothing Then drAcesso = clsRotina.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        MenuBotoes(0, 0, 1, 0, 0, 0)
        SetCurDecimal(1)
    End Sub

    Private Sub Budget_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Only when a debugger is attached, a double-click writes the layout key and the form name
        ' into Programador.DDE.
        If Diagnostics.Debugger.IsAttached Then Programador.DDE.Text = "fmbudget," & Me.Name & ","
    End Sub

    ''' <summary>
    ''' Removes the query stored under this form's name, drops the references the form holds, calls
    ''' ExitForm with its handle, and disposes the form.
    ''' </summary>
    Private Sub Budget_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        clsGetTable.DelFormQuery(Me.Name)
        TTipForm = Nothing
        fgBrowse.DataSource = Nothing
        Me.BackgroundImage = Nothing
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
        ExitForm(Me.Handle.ToInt32)
        MyBase.Dispose()
    End Sub

    Private Sub Budget_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The handle is registered in tbForms before SetComps runs; when SetComps fails, the form
        ' closes at once and the rest of Load is skipped.
        tbForms.Rows.Add(Me.Handle)
        If Not SetComps() Then Me.Close() : Exit Sub
        FGrade.BringToFront()
        lbCaption.SendToBack()

    End Sub

    ''' <summary>
    ''' Returns the ReadOnly value for a cell: the first true case wins, and the empty cases leave
    ''' it True, so a locked column, an empty PVendaNr or Ano, or the Total column stays locked.
    ''' Otherwise the cell is locked only when its current value is negative: "150" gives 150 and
    ''' stays editable, "-20" is locked, and unparsable text parses as 0 and stays editable.
    ''' </summary>
    Private Function LiberaCelula(ByVal nRow As Integer, ByVal nCol As Integer) As Boolean
        Dim bRet As Boolean = True
        Dim xCol As XElement = XElement.Parse(FGrade.Columns(nCol).HeaderCell.Tag)
        Dim nTotTotal As Decimal
        Select Case True
            Case xCol.@lock = "1"
            Case Controls("PVendaNr").Text = ""
            Case Controls("Ano").Text = ""
            Case FGrade.Columns(nCol).HeaderText.ToLower = "total"
            Case Else
                Decimal.TryParse(FGrade.Rows(nRow).Cells(nCol).EditedFormattedValue, nTotTotal)
                bRet = nTotTotal < 0
        End Select
        Return bRet
    End Function
    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter
        With FGrade

            ' RowIndex -1 is the header row, and it is skipped.
            If e.RowIndex > -1 Then
                clsDGV.CellEnter(sender, e)
                nRowChange = e.RowIndex
                ' Lock state is decided each time a cell is entered, not when the grid is built,
                ' so it follows the current PVendaNr and Ano values.
                .CurrentCell.ReadOnly = LiberaCelula(e.RowIndex, e.ColumnIndex)
                ElemColTag(.Columns(e.ColumnIndex))
                ' Only period columns are highlighted; the last column is the total and is
                ' excluded.
                If e.ColumnIndex >= nColPeriodo And e.ColumnIndex < .Columns.Count - 1 Then
                    .Columns(e.ColumnIndex).HeaderCell.Style.BackColor = Color.FromArgb(88, 117, 150)
                    .Columns(e.ColumnIndex).HeaderCell.Style.ForeColor = Color.White
                    Dim sAlias As String = .Columns(e.ColumnIndex).Name
                    Dim nCountItens As Integer = FGrade.Rows.Cast(Of Object).Select(Function(r) CType(r, DataGridViewRow)).Where(Function(r) Not r.Cells(sAlias).FormattedValue = "" AndAlso sAlias >= Now.ToString("yyyyMMdd")).Count
                Else
                End If
            End If
        End With
    End Sub

    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        clsDGV.CellLeave(sender, e)
        ' Restores the header colours by copying column 0's header style, which is never
        ' highlighted.
        If e.ColumnIndex >= nColPeriodo And e.ColumnIndex < FGrade.Columns.Count - 1 Then
            FGrade.Columns(e.ColumnIndex).HeaderCell.Style.BackColor = FGrade.Columns(0).HeaderCell.Style.BackColor
            FGrade.Columns(e.ColumnIndex).HeaderCell.Style.ForeColor = FGrade.Columns(0).HeaderCell.Style.ForeColor
        End If
    End Sub

    Private Sub FGrade_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles FGrade.CellMouseClick
        ' Re-runs the CellEnter logic, so clicking the cell that is already current still
        ' re-evaluates its lock and its header highlight; a click on a row header has ColumnIndex
        ' -1 and is ignored.
        If e.ColumnIndex > -1 Then FGrade_CellEnter(sender, New DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))
    End Sub
    Private Sub FGrade_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEndEdit
        ' Mono keeps the editor's text as the value of a plain grid's cell: an amount goes back as Decimal,
        ' so it shows in the column's format as the loaded ones.
        Dim cell As DataGridViewCell = FGrade.Rows(e.RowIndex).Cells(e.ColumnIndex)
        Dim v As Decimal
        If TypeOf cell.Value Is String AndAlso Decimal.TryParse(CStr(cell.Value), v) Then cell.Value = v
    End Sub

    Private Sub FGrade_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles FGrade.DataError
        ' Handling DataError at all stops the grid's default error dialog; every error is
        ' cancelled here without any message.
        e.Cancel = True
    End Sub
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' A double-click in the browse list acts as Enter on the selected row.
        clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub
    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus
        Dim Xctrl As XElement = XElement.Parse(sender.tag)
        If Controls(Xctrl.@datafield) IsNot Nothing Then
            ' The browse list's datafield names the control it serves; the TxtLost handler is
            ' removed before it is added, so repeated focus never attaches it twice.
            If TypeOf Controls(Xctrl.@datafield) Is TextBox Then RemoveHandler Controls(Xctrl.@datafield).Leave, AddressOf clsCtrls.TxtLost : AddHandler Controls(Xctrl.@datafield).Leave, AddressOf clsCtrls.TxtLost
        End If
    End Sub
    ''' <summary>
    ''' Tab or Shift+Tab leaving the browse list while it serves a grid puts the cell's current
    ''' value back into the editor. A plain Tab also refocuses the editor and sets the one-shot flag
    ''' that ProcessCmdKey consumes.
    ''' </summary>
    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim KeyData As Boolean = False
        Select Case e.KeyData
            Case Keys.Tab
                KeyData = True
            Case Keys.Tab Or Keys.Shift
                KeyData = True
        End Select
        If KeyData Then
            Dim Xctrl As XElement = XElement.Parse(fgBrowse.Tag)
            If Controls(Xctrl.@datafield) IsNot Nothing Then
                If TypeOf Controls(Xctrl.@datafield) Is DataGridView Then
                    Dim GridC As DataGridView = CType(Controls(Xctrl.@datafield), DataGridView)
                    GridC.EditingControl.Text = GridC.CurrentCell.Value
                    Mula.key = Keys.Escape
                    If e.KeyData = Keys.Tab Then GridC.EditingControl.Focus() : Mula.key = -27
                End If
            End If
        End If
    End Sub
    Private Sub CancelInput()
        ' A pending edit is cancelled first, so no half-typed value is committed while the grid is
        ' cleared.
        If FGrade.IsCurrentCellDirty Then FGrade.CancelEdit()
        dtItens = Nothing
        ' SelectControls picks the controls from PVendaNr onward that carry the notify setting;
        ' these are cleared and reset before the grid loses its rows and columns.
        Dim CollControls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, Controls("PVendaNr").Name, Me.Controls.Count - 1, "notify", "~")
        clsCtrls.ClearCtrls(CollControls)
        clsCtrls.MCControls(CollControls)
        With FGrade
            .Rows.Clear()
            .Columns.Clear()
        End With
        Controls("PVendaNr").Focus()
    End Sub
    ''' <summary>
    ''' Loads the budget for the entered year and puts the cursor on row 0 of the Saldo column; it
    ''' returns True whether or not GetBudget found data.
    ''' </summary>
    Private Function PosAno(sender As TextBox, elem As XElement) As Boolean
        Dim bRetorno As Boolean = True
        GetBudget()
        clsCtrls.DGVActiveCell(FGrade, 0, "Saldo")
        Return bRetorno
    End Function
    Private Function SetComps() As Boolean
        Dim bRetorno As Boolean = False
        If CheckBDConect() Then
            Dim FMSize As New Size
            BackgroundImage = clsForm.FormImage(Me.Name & ".png", FMSize)
            ' A zero width means no background image was found; False makes Budget_Load close the
            ' form.
            If FMSize.Width = 0 Then Return bRetorno
            ' Centres the form in mdiRect: for a width of 1200 and an image width of 800, X = 200.
            ' Odd differences round to even, so 401 / 2 = 200.5 gives 200.
            Me.Location = New Point((mdiRect.Width - FMSize.Width) / 2, (mdiRect.Height - FMSize.Height) / 2)
            lbClose.Location = New Point(FMSize.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Point(2, 2)
            ' The caption stretches from the left edge to the close label.
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
            Me.Size = FMSize
            SetDecimais()

            ' Controls are built from the fmbudget layout, and the grid layout grbudget must also
            ' load, or the form does not open.
            bRetorno = clsCtrls.InitXmlCtrls(Me.Controls, "fmbudget", New Size(16, 16), 1)
            If bRetorno Then
                xmlgrade = OpenXElement("grbudget")
                bRetorno = Not xmlgrade Is Nothing
                If bRetorno Then
                    GradeStyle(FGrade, "Blue")
                    Dim CFont As System.Drawing.Font = DGVBlue.Font
                    ' The shared DGVBlue style gets the form's font only while fgBrowse is styled,
                    ' and its font is restored right after, so FGrade and later users keep the
                    ' original.
                    DGVBlue.Font = Me.Font
                    GradeStyle(fgBrowse, "Blue")
                    DGVBlue.Font = CFont
                    TTipForm = New ToolTip With {.AutoPopDelay = 5000, .InitialDelay = 1000, .ReshowDelay = 500, .ShowAlways = True, .IsBalloon = True}
                    lbCaption.SendToBack()
                    FGrade.BringToFront()
                End If
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        Return bRetorno
    End Function

    ''' <summary>
    ''' Builds the grid from a copy of the layout: the fixed nodes come first, and the last node is
    ''' a template for the query's dynamic columns. For 3 layout nodes and 15 query columns, nFixed
    ''' = 2 and nTot = 14; the loop adds columns 2 to 13 and the line after it adds column 14,
    ''' giving 13 added nodes plus the 2 fixed ones.
    ''' </summary>
    Private Function InitGrade(ByVal dtCols As DataColumnCollection) As Boolean
        Dim bRet As Boolean = True
        With FGrade
            .Rows.Clear()
            .Columns.Clear()
            ' Rows stay editable: each cell entered is made read-only or not by LiberaCelula (Mono keeps a
            ' read-only row's cells locked even when a cell is set editable, as .NET does not).
            .ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single

            Dim Grade As XElement = New XElement(xmlgrade)
            Dim nFixed As Integer = Grade.Nodes.Count - 1
            Dim Element As XElement = Grade.Nodes(nFixed)
            Dim nTot As Integer = dtCols.Count - 1
            Dim nCols As Integer = 0
            For nCols = nColPeriodo To nTot - 1
                Element.@caption = dtCols(nCols).ColumnName
                Element.@datafield = dtCols(nCols).ColumnName
                Element.@focusfound = Element.@datafield
                ' An element that already has a parent is cloned by Add, so each call appends a
                ' separate copy that carries the attributes as set at that moment.
                Grade.Add(Element)
            Next
            ' After the loop, nCols equals nTot, so the last query column, the total, is added
            ' last; when there are no period columns, the loop does not run and nCols stays at
            ' nColPeriodo.
            Element.@caption = dtCols(nCols).ColumnName
            Element.@datafield = dtCols(nCols).ColumnName
            Element.@focusfound = Element.@datafield
            Grade.Add(Element)
            ' The template node is dropped once every column has been copied from it.
            Grade.Nodes(nFixed).Remove()
            Element = Grade.Nodes(nColPeriodo - 1)
            bRet = clsDGV.XmlDGV(FGrade, Grade, 1, DataGridViewColumnSortMode.NotSortable, 0)
            Dim ColCtrls As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "relation", "FG")
            ' Controls tagged with the relation FG are shown once the grid has columns.
            clsCtrls.VisibleControls(ColCtrls, True)
        End With
        Return bRet
    End Function

    Private Sub InitGradeRows(ByVal nRows As Integer)
        With FGrade
            .Rows.Clear()
            ' Blank rows are added first and filled by GetBudget row by row in the same order as
            ' the DataTable.
            .Rows.Add(nRows)
            ' The account column stays frozen, so it remains visible while the months are
            ' scrolled.
            .Columns("ContaContabil").Frozen = True
            .ClearSelection()
        End With
    End Sub

    ''' <summary>
    ''' The export button stays hidden unless data loads. The stored query for this form is taken
    ''' from the grid Tag's get and getcodigo keys and filled with values from the form's controls.
    ''' MountPTCols then inserts the period columns; an empty query or result returns False and
    ''' leaves the grid unchanged.
    ''' </summary>
    Private Function GetBudget() As Boolean
        Dim bRet As Boolean = True
        Controls("cmdExportar").Visible = False
        Dim Xtag As XElement = XElement.Parse(FGrade.Tag)                                    'Tag do Grid
        Dim DtQry As String() = clsGetTable.GetFormQuery(Me.Name, Xtag.@get, Xtag.@getcodigo)    'Busca Query Memorizada
        If DtQry(0) = "" Then Return Not bRet
        Dim sSql As String = clsValue.ReplaceCtrlString(Controls, DtQry(0), DtQry(1), 1, ":")
        sSql = MountPTCols(sSql)
        dtItens = RetDataTable(sSql, Nothing, Nothing, 1, True, True)
        If dtItens Is Nothing OrElse dtItens.Rows.Count = 0 Then Return Not bRet
        bRet = InitGrade(dtItens.Columns)
        InitGradeRows(dtItens.Rows.Count)
        Dim nRow As Integer = 0
        For Each row As DataRow In dtItens.Rows
            dtrowTodgrow(row, FGrade.Rows(nRow))
            nRow += 1
        Next
        Controls("cmdExportar").Visible = True
        Return bRet
    End Function

    ''' <summary>
    ''' A month's amount accepted in the grid (the period columns' callfunction): it is kept in Budget for
    ''' the company, year, account and month (an empty or zero amount removes it) and the account's total
    ''' is recomputed with it.
    ''' </summary>
    Private Function PosValor(cell As DataGridViewCell, elem As XElement) As Boolean
        ' The save is refused only when the access row is loaded and Gravar is not 1.
        If clsAcesso IsNot Nothing AndAlso clsAcesso.Gravar <> 1 Then
            MessageBox.Show("Usuário sem permissão para gravar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Dim vValor As Decimal = 0
        ' The editor's text is read because the cell value is not committed yet; unparsable text
        ' counts as 0, which deletes the month.
        Decimal.TryParse(FGrade.EditingControl.Text, vValor)
        ' The account code is the text before the first space of the ContaContabil cell: "3.1.01
        ' Vendas" gives "3.1.01".
        Dim sConta As String = CStr(FGrade.Rows(cell.RowIndex).Cells("ContaContabil").Value).Split(" "c)(0)
        ' One batch deletes the month and inserts the new amount. The insert resolves the account
        ' in PlanoConta with Plano '0' and adds nothing when @Valor is 0 or the account is not
        ' found.
        Using cmd As New SqlCommand("Delete From Budget Where PVendaNr=@PVendaNr And Ano=@Ano And Mes=@Mes And ContaContabilNr=(Select ContaContabilNr From PlanoConta Where Plano='0' And ContaContabil=@Conta);" &
                                    "Insert Into Budget (PVendaNr, Ano, Mes, ContaContabilNr, Valor, UserCad, Cadastrado) Select @PVendaNr, @Ano, @Mes, ContaContabilNr, @Valor, @UserNr, GetDate() From PlanoConta Where Plano='0' And ContaContabil=@Conta And @Valor<>0", ETL.Global.SQLConnect)
            cmd.Parameters.AddWithValue("@PVendaNr", CInt(Controls("PVendaNr").Text))
            ' Dots are removed from the year text, so "2.024" becomes 2024.
            cmd.Parameters.AddWithValue("@Ano", CInt(Replace(Controls("Ano").Text, ".", "")))
            ' The month is the part of the column name before the first "-": a column named "3-x"
            ' gives 3.
            cmd.Parameters.AddWithValue("@Mes", CInt(cell.OwningColumn.Name.Split("-"c)(0)))
            cmd.Parameters.AddWithValue("@Conta", sConta)
            cmd.Parameters.AddWithValue("@Valor", vValor)
            cmd.Parameters.AddWithValue("@UserNr", EPC.UserNr)
            cmd.ExecuteNonQuery()
        End Using
        Dim nTotal As Decimal = 0
        ' The total covers the period columns only. The column being edited contributes the new
        ' amount, since its cell still holds the old one: 100, 0 and 250 with a new 50 give 400.
        For c As Integer = nColPeriodo To FGrade.Columns.Count - 2
            Dim v As Decimal = 0
            If c = cell.ColumnIndex Then v = vValor Else Decimal.TryParse(CStr(FGrade.Rows(cell.RowIndex).Cells(c).FormattedValue), v)
            nTotal += v
        Next
        FGrade.Rows(cell.RowIndex).Cells(FGrade.Columns.Count - 1).Value = nTotal
        Return True
    End Function

    ''' <summary>
    ''' Adds the absolute values of the period cells to the signed value of the column before them,
    ''' and writes the sum in the last column: a base of 10 with periods of -5 and 20 gives 35.
    ''' TryParse sets nTotCol to 0 on failure, so an empty cell adds nothing.
    ''' </summary>
    Private Sub SumColTotal(nRow As Integer)
        Dim nCol As Integer = FGrade.Columns.Count - 1
        Dim nTotRow As Decimal = 0, nTotCol As Decimal = 0
        For c As Integer = nColPeriodo To nCol - 1
            Decimal.TryParse(FGrade.Rows(nRow).Cells(c).EditedFormattedValue, nTotCol)
            nTotRow += Math.Abs(nTotCol)
        Next
        Decimal.TryParse(FGrade.Rows(nRow).Cells(nColPeriodo - 1).EditedFormattedValue, nTotCol)
        nTotRow += nTotCol
        FGrade.Rows(nRow).Cells(nCol).Value = nTotRow
        Return
    End Sub

    ''' <summary>
    ''' Same total as SumColTotal, followed by Saldo = ISaldo minus that total: ISaldo 100 with a
    ''' total of 35 gives 65.
    ''' </summary>
    Private Sub SumColTotalSaldo(nRow As Integer)
        Dim nCol As Integer = FGrade.Columns.Count - 1
        Dim nTotRow As Decimal = 0, nTotCol As Decimal = 0
        For c As Integer = nColPeriodo To nCol - 1
            Decimal.TryParse(FGrade.Rows(nRow).Cells(c).EditedFormattedValue, nTotCol)
            nTotRow += Math.Abs(nTotCol)
        Next
        Decimal.TryParse(FGrade.Rows(nRow).Cells(nColPeriodo - 1).EditedFormattedValue, nTotCol)
        nTotRow += nTotCol
        FGrade.Rows(nRow).Cells(nCol).Value = nTotRow
        Decimal.TryParse(FGrade.Rows(nRow).Cells("ISaldo").EditedFormattedValue, nTotCol)
        FGrade.Rows(nRow).Cells("Saldo").Value = nTotCol - nTotRow
        Return
    End Sub

    Private Function MountPTCols(ByVal StrQry As String) As String
        ' Dots are removed from the year text, and the period bounds are written day first,
        ' "01/01/2024" to "31/12/2024".
        Dim De As String = "01/01/" & Replace(Controls("Ano").Text, ".", "")
        Dim Ate As String = "31/12/" & Replace(Controls("Ano").Text, ".", "")
        ' The :ptCols: placeholder is replaced regardless of case with PTMes's output for those
        ' bounds.
        StrQry = Replace(StrQry, ":ptCols:", PTMes(De, Ate), , , CompareMethod.Text)
        Return StrQry
    End Function

#Region "TitleBar"
    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Double-clicking the caption re-centres the form in mdiRect.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Storing the negated click point keeps the cursor over the same spot of the caption while
        ' the form follows it.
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

    Private Sub lbClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbClose.Click
        If TypeOf Me.ActiveControl Is TextBox Then
            ' The active TextBox's Leave and Validating handlers and the grid's CellValidating are
            ' detached first, so closing does not run them on the field being left.
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If
        RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating
        Me.Close()
    End Sub
#End Region
    Private Sub cmdExportar_Click(sender As Object, e As EventArgs) Handles cmdExportar.Click
        ' The sheet title is "Orçamento", the year and the PVenda text.
        Dim sTitle As String = "Orçamento " & Controls("Ano").Text & " - " & Controls("PVenda").Text
        ExpExcelFull(FGrade, sTitle, "", 0, Nothing)
    End Sub

    Private Sub XBrowse()
        ' Rebuilds the controls from the fmbudget layout with the same call as SetComps; its
        ' result is ignored.
        clsCtrls.InitXmlCtrls(Me.Controls, "fmbudget", New Size(16, 16), 1)
    End Sub
End Class
