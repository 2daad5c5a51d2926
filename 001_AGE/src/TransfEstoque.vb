' Moves stock of products from one local to another as a single transfer document. Loading checks
' access, the selector, the 'Transferência de Local' operation and the stock series, then builds
' the item grid. The grid's Pos/Esc/Release/Get handlers fill rows, and each one runs CalcLinha,
' which works out QtdeMov, cost, weight, balances and the Alerta flag. Saving (F5) runs
' UPDateForm, which validates and then calls InsertForm. InsertForm uses one transaction to write
' the header, the origin items and stock decrease, then the destination items and stock increase.
' Any failure rolls back all of it.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text

Public Class TransfEstoque
    ''' <summary>
    ''' Starting width of the Produto column, taken in InitGrade. ResetLastCol adds the scrollbar
    ''' offset to this value.
    ''' </summary>
    Dim widthLastCol As Integer
    Dim SerieEstoque As String = ""

    Dim drAcesso As DataRow
    Dim clsAcesso As AGEClass.Acessocls = New AGEClass.Acessocls()
    Dim clsFator As AGE.Comercial.Estoque = New AGE.Comercial.Estoque()

    ''' <summary>
    ''' Item rows for bulk copy. SetComps rebuilds this table from the grid columns, PopdtItens
    ''' fills it, and its TableName is used as the SqlBulkCopy destination.
    ''' </summary>
    Dim dtItens As New DataTable("MVEstoqueItem")

    Private FGrade As MeGrid.Grid
    Private lbCaption As Galdenix.Label
    Private lineFocus As Label

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' Starts from the base class parameters and ORs one extra extended window style bit
            ' into ExStyle, so the base styles are kept.
            Dim cp = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or (&H2000000)
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean

        ' Keys F1 to F11 are consecutive values, so this range sends them to TeclasAcao and marks
        ' them handled. F12 is outside it. Alt+F4 carries the Alt modifier bit, which puts its
        ' value far above F12, so it falls through to its own branch.
        If keyData >= Keys.F1 And keyData < Keys.F12 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = (Keys.Alt Or Keys.F4) Then
            ' Alt+F4 goes through MeClose so the active control's validation handlers are detached
            ' before the form closes.
            MeClose(CType(Controls("MeClose"), Galdenix.Button))
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ' ********* define Ações para as Keys
    ' *********************************************
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a help search in the default browser, using the form caption with spaces
                ' replaced by plus signs as the search term.
                Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F5
                ' Saving is only allowed when the user's Gravar permission equals 1.
                If clsAcesso.Gravar = 1 Then UPDateForm()
            Case Keys.F11
                ' This branch only does something while a debugger is attached.
                If Debugger.IsAttached Then
                    Dim A As New ETL.Programador
                    With A
                        .Controls("DDE").Text = Name & "," & Name & ","
                    End With
                End If
            ' F2 and F4 are listed with no action, but ProcessCmdKey still reports them as
            ' handled, so the base form never sees them.
            Case Keys.F2
            Case Keys.F4
        End Select
    End Sub

    Private Sub CancelInput(Optional ByVal boFocus As Boolean = True)
        ' Ends any pending cell edit first, so clearing the rows does not commit or validate a
        ' half-typed value.
        ResetCell(FGrade)
        OForm.ext.LoadMoment(Me, True)

        'matar event de validação
        FGrade.EnterLeave = False
        FGrade.Rows.Clear()
        ' The grid always keeps one blank row to type into, the same as after InitGrade.
        FGrade.Rows.Add()
        ' PosPVendaNr and PosPVenda pass False here because they fill the header controls
        ' immediately afterwards.
        If boFocus Then Controls("PVendaNr").Focus()
    End Sub
    Private Sub TransfEstoque_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this window's handle through the MDI DDE field. The menu buttons are then
        ' enabled according to the loaded Gravar and Excluir permissions.
        AGEMDI.DDE.Text = Me.Handle
        MenuBotoes(Me.clsAcesso.Gravar, 1, 1, Me.clsAcesso.Excluir, 0, 0)
    End Sub
    Private Function FormAcessos() As Boolean
        Dim qrpAcesso = New QSQL.UserApl
        ' Fills clsAcesso with this user's permissions for this form name and returns the access
        ' row, or Nothing.
        drAcesso = qrpAcesso.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, clsAcesso)

        ' Access needs both an access row and at least one of the read, write or delete
        ' permissions. The non-short-circuit And evaluates both sides.
        FormAcessos = drAcesso IsNot Nothing And
            (clsAcesso.Ler + clsAcesso.Gravar + clsAcesso.Excluir) > 0
    End Function
    Private Sub TransfEstoque_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The gates run in order and each failure closes the form: permissions, then the selector
        ' check, then SetComps, which also needs the operation and the series to exist.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
        ElseIf Not OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then
            Me.Close()
        ElseIf Not SetComps() Then
            Close()
        End If
    End Sub

#Region "Code Machine"
    Private Function ShowBrowse(ByVal sender As Control) As Boolean
        'pega parametros Browse em GridStyle e no Tab busca variável do programa
        Dim xeElem As XElement = New XElement(XElement.Parse(CStr(Controls("GridStyle").Tag)))
        Using A As New ETL.ETLBrowse
            A.ShowInTaskbar = False
            A.ShowBrowse(sender, xeElem, Nothing)
        End Using
        ' The browse result is read back from this form's own Tag, which must parse as XML. The
        ' selection counts only when its choice attribute is exactly "true".
        Dim xeGetTAB As XElement = New XElement(XElement.Parse(Tag.ToString))
        Return xeGetTAB.Attribute("choice").Value = "true"
    End Function
    Private Function ShowCellBrowse(ByVal sender As DataGridViewTextBoxEditingControl) As Boolean
        'pega parametros Browse em GridStyle e no Tab busca variável do programa
        Dim xeElem As XElement = New XElement(XElement.Parse(CStr(CType(Controls("GridStyle"), Label).Tag)))
        ' Same as ShowBrowse, but for a cell being edited in the grid. It goes through
        ' OGrid.Funcs.ShowBrowse.
        OGrid.Funcs.ShowBrowse(sender, xeElem, Nothing)
        Dim xeGetTAB As XElement = XElement.Parse(Tag.ToString)
        Return xeGetTAB.Attribute("choice").Value = "true"
    End Function
#End Region

    Private Sub SetUSer()
        For Each sCtrl As String In {"UsuarioNr", "UserCad", "UserAlt"}
            ' UsuarioNr, UserCad and UserAlt all start with the current user number.
            Controls(sCtrl).Text = ETL.Global.keyUserNr
        Next
        SetDataAudit()
    End Sub
    Private Sub SetDataAudit()
        ' Each field takes its own Now call, to the millisecond. UPDateForm calls this again just
        ' before saving, so both fields hold the save time.
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    Private Function SetComps() As Boolean
        ' set operações e Documento, até então existe somente um documenta TRANSFERENCIA DE LOCAL
        SetUSer()

        ' Gets the form's controls by name. The grid is searched recursively because it can be
        ' nested inside a container.
        lbCaption = CType(Controls("Caption"), Galdenix.Label)
        lineFocus = CType(Controls("LineFocus"), Label)
        FGrade = CType(Controls.Find("dgDados", True).FirstOrDefault, MeGrid.Grid)
        ' The grid columns have to exist before SelectCols and ColsCreateTable read them below.
        InitGrade()

        'Adiciona handle
        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating

        ' Picks the grid columns whose insert marker contains ".it.". These become the columns of
        ' the item table.
        Dim dgColumn = OGrid.Funcs.SelectCols(FGrade, "insert", {".it."})

        dtItens = OGrid.Funcs.ColsCreateTable(dgColumn, True)
        ' The name is set again after the table is rebuilt, because InsertForm uses it as the bulk
        ' copy destination table.
        dtItens.TableName = "MVEstoqueItem"

        'busca operação para transferência
        Dim sSql As String = "Select TOP 1 OperacaoNr,Mov,DocsNr from operacaocvp where Operacao='Transferência de Local' and MovimentoNr=-1"
        Dim dt As New DataTable

        Using da As SqlDataAdapter = New SqlDataAdapter(sSql, ETL.Global.SQLConnect)
            da.Fill(dt)
        End Using
        If dt.Rows.Count = 0 Then
            MessageBox.Show("Nenhum Documento atrelado a operação 'Transferência de Local'", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If
        Controls("OperacaoNr").Text = dt.Rows(0).Item("OperacaoNr")
        ' The origin movement is always stored as -1. InsertForm multiplies QtdeMov by this value
        ' when it updates origin stock, and SetMov maps it to 1.
        Controls("Mov").Text = -1
        Controls("DocsNr").Text = dt.Rows(0).Item("DocsNr")

        'Serie e doc 
        Dim qry As New QSQL.Personal
        Dim drSerie As DataRow = qry.NSeries("Estoque")
        If drSerie Is Nothing Then
            MessageBox.Show("Não encontrado Série Estoque", "Menu Tabela/Contadores", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If

        ' Without a stock series the document number cannot be generated, so Load closes the form.
        SerieEstoque = drSerie.Item("Estoque")

        Return True
    End Function
    Private Sub InitGrade()
        With FGrade
            ' Events are switched off while XERowColumns builds the columns from the
            ' "GRTransfEstoque" layout. They are switched back on once the first blank row exists.
            .EnterLeave = False
            OGrid.Funcs.XERowColumns(FGrade, "GRTransfEstoque", 1, 0)
            ' Freezing Codigo keeps the product code visible while the grid scrolls sideways.
            .Columns("Codigo").Frozen = True
            .Rows.Add()

            .EnterLeave = True
            widthLastCol = .Columns("Produto").Width
        End With
    End Sub
    Private Sub ResetLastCol()
        Dim vsb As VScrollBar = FGrade.Controls.OfType(Of VScrollBar)().SingleOrDefault()

        ' In VB a True Boolean converts to -1 in arithmetic. With a visible 17-pixel scrollbar
        ' this gives -17, and with a hidden one it gives 0.
        Dim heightScrollBar As Integer = vsb.Width * (vsb.Visible)

        ' Produto gives up the space the vertical scrollbar takes. Example: a stored width of 300
        ' becomes 283 while a 17-pixel scrollbar is visible.
        FGrade.Columns("Produto").Width = widthLastCol + heightScrollBar

    End Sub

    Private Function PosQtde(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        PosQtde = True
        Dim Linha As Integer = dgr.Index
        Dim Qtde As Decimal = 0
        ' Text that does not parse leaves Qtde at 0, which always passes the check below.
        Decimal.TryParse(sender.Text, Qtde)
        With FGrade.Rows(Linha)
            ' Rejects a quantity above the physical stock shown in the row. Example: with
            ' EstoqueFisico 10, a typed 12 returns False and the row is not recalculated.
            If Qtde > CDec(.Cells("EstoqueFisico").FormattedValue) Then
                PosQtde = False
                Exit Function
            End If
            CalcLinha(Linha)
        End With
    End Function
    Private Function PosPVendaNr(ByVal sender As TextBox, ByVal dt As DataTable) As Boolean
        ' Clears the grid before loading, so no items remain from a previous document.
        CancelInput(False)

        ' Only columns of the result that have a form control of the same name are copied. Other
        ' columns are skipped.
        Dim VControls As List(Of Control) = dt.Columns.Cast(Of DataColumn)() _
                                                .Where(Function(T) Not IsNothing(Controls(T.ColumnName))) _
                                                .Select(Function(T) Controls(T.ColumnName)).ToList
        ' Copies the first row of the lookup result into those controls.
        OForm.Funcs.DROfControls(VControls, dt.Rows(0))

        Return True
    End Function
    Private Function PosPVenda(ByVal sender As TextBox, ByVal dgr As DataGridViewRow) As Boolean
        CancelInput(False)

        For Each Cell As DataGridViewCell In dgr.Cells
            ' Each cell of the chosen browse row goes into the form control that has its column's
            ' name.
            Controls(Cell.OwningColumn.Name).Text = Cell.FormattedValue
        Next

        Return True
    End Function
    Private Function PosLocal(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        ' Changing the origin local clears the destination, so a destination chosen for a previous
        ' origin is not kept.
        Controls("LocalNrD").Text = ""
        Controls("LocalD").Text = ""
        Return True
    End Function
    Private Sub GetSaldo(ByVal sender As Label, ByVal elem As XElement)
        Dim dgr As DataGridViewRow = FGrade.CurrentRow
        ' A quantity must already be typed before the row can be recalculated.
        If Not dgr.Cells("Qtde").EditedFormattedValue = "" Then
            Dim xeElem As XElement = XElement.Parse(FGrade.Columns(dgr.Cells("nLote").ColumnIndex).HeaderCell.Tag)
            Dim Qtde As Decimal = CDec(dgr.Cells("Qtde").EditedFormattedValue)
            ' Writes the parsed quantity back into the active editor, so the cell shows the
            ' normalised number before CalcLinha reads it.
            FGrade.EditingControl.Text = Qtde
            CalcLinha(dgr.Index)
        Else
            MessageBox.Show("Necessário informar Qtde.", "Leitura de Saldo", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
    End Sub

    Private Sub FGrade_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs)
        e.Cancel = False
    End Sub

    'Grade
    Private Function PosCodigo(ByVal sender As Control, ByVal dt As DataTable) As Boolean
        'tem a mesma tag com parametro de busca, dados copiados no control
        Dim boError As Boolean = FindCodigo(CStr(dt.Rows(0).Item("Codigo")), dt.Rows(0).Item("nLote"), FGrade.CurrentRow.Index)

        If boError Then
            Return Not boError
        End If

        For Each Column As DataColumn In dt.Columns
            ' Every column of the lookup result is copied into the current row's cell of the same
            ' name.
            FGrade.CurrentRow.Cells(Column.ColumnName).Value = dt.Rows(0).Item(Column.ColumnName)
        Next

        CalcLinha(FGrade.CurrentRow.Index)

        Return Not boError
    End Function
    Private Function GetCodigo(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean

        ' Typing a code is checked for duplicates against rows with no lot. OGrid.Funcs.ReadTable
        ' then does the actual read.
        Dim boError As Boolean = FindCodigo(CStr(dgr.Cells("Codigo").EditedFormattedValue), "", FGrade.CurrentRow.Index)

        If boError Then Return False

        Return OGrid.Funcs.ReadTable(sender, FGrade)

    End Function
    Private Function EscProduto(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        ' Here boError is True when the product is already in the grid. Later in this method the
        ' same variable is reused to mean the opposite: a matching row was found.
        Dim boError As Boolean = FindCodigo(CStr(dgr.Cells("Codigo").FormattedValue), "", FGrade.CurrentRow.Index)
        If boError Then Return Not boError

        'elimina handles controls para não acionar posCodigo
        Dim Codigo As String = CStr(FGrade.CurrentRow.Cells("Codigo").FormattedValue)
        FGrade.CurrentRow.Cells("Codigo").Value = dgr.Cells("Codigo").Value

        ' A throwaway TextBox named Codigo carries the Codigo header Tag. The query settings are
        ' read from it, and it stands in for the cell's value.
        Dim txtFake As New TextBox
        With txtFake
            .Name = "Codigo"
            .Text = CStr(dgr.Cells("Codigo").Value)
            .Tag = FGrade.Columns.Item("Codigo").HeaderCell.Tag
        End With

        Dim dt As New DataTable
        Dim xeGet As XElement = XElement.Parse(CStr(txtFake.Tag)).Element("Get")
        ' GetQuery returns the query text in the first element. An empty string means no query is
        ' configured, so the selection is rejected.
        Dim Afterguid() As String = DBSQL.Funcs.GetQuery(Name, xeGet.@query, xeGet.@number)
        If Afterguid(0) = "" Then
            Return False
        End If

        Afterguid(0) = DBSQL.Funcs.DoisPontosToParameters(Afterguid(0))

        Dim LParameter As New List(Of SqlParameter)
        ' Parameters come from the header controls. CDec throws if any of them is still empty.
        LParameter.Add(New SqlParameter("@PVendaNr", CDec(Controls("PVendaNr").Text)))
        LParameter.Add(New SqlParameter("@LocalNr", CDec(Controls("LocalNr").Text)))
        LParameter.Add(New SqlParameter("@LocalNrD", CDec(Controls("LocalNrD").Text)))
        LParameter.Add(New SqlParameter("@Mov", CDec(Controls("Mov").Text)))
        LParameter.Add(New SqlParameter("@UUnConsumo", CDec(Controls("UUnConsumo").Text)))
        LParameter.Add(New SqlParameter("@Codigo", txtFake.Text))

        Using daQry As New SqlDataAdapter(Afterguid(0), ETL.Global.SQLConnect)
            daQry.SelectCommand.Parameters.AddRange(LParameter.ToArray)
            daQry.Fill(dt)
        End Using

        ' Returns True only when the query found a matching row. If it found none, the saved code
        ' is put back in the cell.
        boError = dt.Rows.Count > 0

        If Not boError Then
            FGrade.CurrentRow.Cells("Codigo").Value = Codigo
        Else

            For Each Column As DataColumn In dt.Columns
                FGrade.CurrentRow.Cells(Column.ColumnName).Value = dt.Rows(0).Item(Column.ColumnName)
            Next
        End If
        Return boError
    End Function
    Private Sub PosProduto(ByVal hwnd As IntPtr, ByVal e As DataGridViewCellEventArgs)
        Dim grd As MeGrid.Grid = Control.FromHandle(hwnd)

        ' An empty code clears the product name and leaves the row as it is.
        If grd.Rows(e.RowIndex).Cells("Codigo").FormattedValue = "" Then
            grd.Rows(e.RowIndex).Cells("Produto").Value = ""
            Exit Sub
        End If

        CalcLinha(FGrade.CurrentRow.Index)

        ' Once the last row gets a product, a new blank row is added, so there is always an empty
        ' row at the bottom.
        If grd.Rows.Count - 1 = e.RowIndex Then grd.Rows.Add(1)

    End Sub



    Private Function FindCodigo(ByVal pCodigo As String, ByVal pLote As String, ByVal pRow As Integer) As Boolean
        Dim boErr As Boolean
        ' Compares formatted values of every grid row. Example: a row with Codigo "A1" and an
        ' empty nLote matches pCodigo "A1" with pLote "", so the call returns True.
        Dim dr = From r As DataGridViewRow In FGrade.Rows
                 Where r.Cells("Codigo").FormattedValue = pCodigo _
                    And r.Cells("nLote").FormattedValue = pLote
                 Select r Distinct

        ' True means a duplicate exists. Callers treat True as a reason to reject the entry.
        boErr = dr.Count > 0
        Return boErr
    End Function
    Private Function EscLote(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        ' When a lot is chosen, the row is rejected if this code and lot pair is already in the
        ' grid.
        Dim boError As Boolean = FindCodigo(CStr(FGrade.CurrentRow.Cells("Codigo").FormattedValue), CStr(dgr.Cells("nLote").FormattedValue), FGrade.CurrentRow.Index)

        If Not boError Then
            ' Copies every cell of the chosen lot row into the current row by column name, then
            ' recalculates.
            For Each Cell As DataGridViewCell In dgr.Cells
                FGrade.CurrentRow.Cells(Cell.OwningColumn.Name).Value = Cell.Value
            Next
            CalcLinha(FGrade.CurrentRow.Index)
        End If

        Return Not boError
    End Function
    Private Function PosLote(ByVal sender As Control, ByVal dt As DataTable) As Boolean
        ' Same duplicate check and copy as EscLote, but the lot comes from the first row of a
        ' lookup table.
        Dim boError As Boolean = FindCodigo(CStr(FGrade.CurrentRow.Cells("Codigo").FormattedValue),
                                            CStr(dt.Rows(0).Item("nLote")), FGrade.CurrentRow.Index)
        If Not boError Then
            For Each Column As DataColumn In dt.Columns
                FGrade.CurrentRow.Cells(Column.ColumnName).Value = dt.Rows(0).Item(Column.ColumnName)
            Next
            CalcLinha(FGrade.CurrentRow.Index)
        End If

        Return Not boError
    End Function
    Private Sub DG_NewRow(ByVal hwnd As IntPtr, ByVal e As DataGridViewCellEventArgs)
        Dim grd As MeGrid.Grid = Control.FromHandle(hwnd)

        ' Only editing the last row adds a new one. The last column is then resized because the
        ' extra row may bring in the vertical scrollbar.
        If grd.Rows.Count - 1 = e.RowIndex Then
            grd.Rows.Add(1)
            ResetLastCol()
        End If

    End Sub
    Private Function ReleaseDel(ByVal sender As DataGridViewRow) As Boolean
        ' Returns True when the row has no product number.
        Return sender.Cells("ProdutoNr").FormattedValue = ""
    End Function
    Private Function ReleaseCodigo(ByVal sender As DataGridViewRow) As Boolean
        Dim Valid As Boolean = (sender.Cells("ProdutoNr").FormattedValue <> "")
        ' Also scrolls back to the left edge, so the Codigo column is visible.
        FGrade.HorizontalScrollingOffset = 0

        Return Valid
    End Function
    Private Function ReleaseProduto(ByVal sender As DataGridViewRow) As Boolean
        Dim Valid As Boolean = (sender.Cells("ProdutoNr").FormattedValue <> "")

        Return Valid
    End Function
    Private Function ReleaseQtde(ByVal sender As DataGridViewRow) As Boolean
        ' Returns True when the row has no product number.
        Dim boError As Boolean = (sender.Cells("ProdutoNr").FormattedValue = "")

        Return boError
    End Function

    Private Sub CalcLinha(ByVal nRow As Integer)
        Dim iLastRow As Integer = FGrade.Rows.Count - 1
        With FGrade.Rows(nRow)

            ' The number of decimals for each result comes from the decimal attribute in the
            ' column's header Tag XML. ShowItens writes that attribute.
            Dim EDecimals As Integer = XElement.Parse(CStr(.Cells("Qtde").OwningColumn.HeaderCell.Tag)).@<decimal>
            Dim TTDecimals As Integer = XElement.Parse(CStr(.Cells("TTPesoBruto").OwningColumn.HeaderCell.Tag)).@<decimal>
            Dim CTDecimals As Integer = XElement.Parse(CStr(.Cells("CustoTotal").OwningColumn.HeaderCell.Tag)).@<decimal>
            Dim PCDecimals As Integer = XElement.Parse(CStr(.Cells("PrecoCusto").OwningColumn.HeaderCell.Tag)).@<decimal>

            Dim Qtde As Decimal = 0.0
            Dim EstoqueFisico As Decimal = 0.0
            Dim EstoqueFisicoD As Decimal = 0.0
            Dim PrecoCusto As Decimal = 0.0
            Dim FatorConsumo As Decimal = 0.0
            Dim QtdeMov As Decimal = 0.0
            Dim ConteudoU As Decimal = 0.0
            ' Values that cannot be parsed stay 0. FatorConsumo is read from the stored Value,
            ' while the other figures are read from the edited text.
            Decimal.TryParse(.Cells("Qtde").EditedFormattedValue, Qtde)
            Decimal.TryParse(.Cells("EstoqueFisico").EditedFormattedValue, EstoqueFisico)
            Decimal.TryParse(.Cells("EstoqueFisicoD").EditedFormattedValue, EstoqueFisicoD)
            Decimal.TryParse(.Cells("PrecoCusto").EditedFormattedValue, PrecoCusto)
            Decimal.TryParse(.Cells("ConteudoU").EditedFormattedValue, ConteudoU)

            Decimal.TryParse(.Cells("FatorConsumo").Value, FatorConsumo)

            ' The alert is reset on every recalculation. Only conditions that still hold set it
            ' again, here and in VDCurrentRow.
            .Cells("Alerta").Value = False
            .Cells("Alerta").ToolTipText = ""
            ' Origin balance is stock minus quantity, and destination balance is stock plus
            ' quantity. Example: EstoqueFisico 10, Qtde 12 gives Saldo -2, which raises 'Saldo
            ' Insuficiente'. EstoqueFisicoD 5 gives SaldoD 17.
            .Cells("Saldo").Value = FormatNumber(EstoqueFisico - Qtde, EDecimals)

            If EstoqueFisico - Qtde < 0 Then
                .Cells("Alerta").Value = True
                .Cells("Alerta").ToolTipText = "Saldo Insuficiente"
            End If
            .Cells("SaldoD").Value = FormatNumber(EstoqueFisicoD + Qtde, EDecimals)

            'CALCULO DE QTDE MOV X LOCAL - Mediada consumo como Local x Produto

            QtdeMov = Qtde / FatorConsumo

            ' Cost and gross weight both use QtdeMov. Example: QtdeMov 2 at PrecoCusto 2.50 gives
            ' CustoTotal 5.00, and PesoBruto 1.2 gives TTPesoBruto 2.4.
            Dim CustoTotal As Decimal = QtdeMov * PrecoCusto
            .Cells("CustoTotal").Value = FormatNumber(CustoTotal, CTDecimals)
            .Cells("TTPesoBruto").Value = FormatNumber(CDec(.Cells("PesoBruto").FormattedValue) * QtdeMov, TTDecimals)

            ' QtdeMov is stored unrounded. PopdtItens and the stock updates in InsertForm use this
            ' value.
            .Cells("QtdeMov").Value = QtdeMov

        End With

        ' Adds the date and lot alerts on top of the balance alert set above.
        VDCurrentRow(FGrade.CurrentRow)

    End Sub

    Private Function PosComprovanteNr(ByVal sender As TextBox, ByVal dt As DataTable) As Boolean
        ' Runs when the document number lookup finds an existing entry. It shows that entry's
        ' operation and occurrence and always rejects the number.
        MessageBox.Show("Documento já lançado com Operação " & dt.Rows(0).Item("Operacao").ToString &
                        " - Ocorrência nº " & dt.Rows(0).Item("OcorrenciaNr").ToString &
                        vbCr & vbCr & "Para saber detalhes sobre o lançamento, utilize a Gestão de Estoque!",
                        "Validação", MessageBoxButtons.OK, MessageBoxIcon.None)
        Return False
    End Function
    Private Function PosDia(ByVal sender As TextBox) As Boolean
        Dim Valid As Boolean = True
        ' Today is compared as a date only, so any time today is accepted and tomorrow is
        ' rejected.
        If CDate(sender.Text) > CDate(Now.ToShortDateString()) Then
            MessageBox.Show("Data de Lançamento não deve ser maior que Hoje.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Valid = False
        End If
        Return Valid
    End Function
    Private Function SetMov() As Integer
        Dim sMov As String = Controls("Mov").Text
        Select Case sMov
            ' A Mov of "-1" maps to 1, and anything else maps to 0. ShowItens uses the result to
            ' choose the dec or edec attribute.
            Case "-1" : Return 1
            Case Else : Return 0
        End Select
    End Function

    Private Function UPDateForm(Optional ByVal boCancel As Boolean = True) As Boolean

        ' The index of the first row without a product. This is the blank row at the end. Example:
        ' products in rows 0 to 2 and a blank row 3 give 3. When no row is blank, FirstOrDefault
        ' gives 0.
        Dim lastRow As Integer = FGrade.Rows().Cast(Of DataGridViewRow)().
                        Where(Function(r) r.Cells("ProdutoNr").FormattedValue = "").
                        Select(Function(r) r.Index).FirstOrDefault

        Dim boError As Boolean = False

        ' Saving with a cell still being edited would miss its value, so the user has to finish
        ' the edit first.
        If FGrade.IsCurrentCellDirty Then
            MsgBox("Termine a edição da célula atual e solicite gravação.", vbInformation, "Movimentação de Estoque")
            Exit Function
        End If

        ' Checks run in order and any failure returns False without saving: required header
        ' fields, row alerts up to the blank row, then at least one product.
        If ExistNullValue() Then Exit Function
        If Not VDGrade(lastRow) Then Exit Function
        If FGrade.Rows.Item(0).Cells("ProdutoNr").FormattedValue = "" Then
            MsgBox("Necessário informar pelo menos um Item na Grade de Produtos.", vbInformation, "Movimentação de Estoque")
            Exit Function
        End If

        Cursor = Cursors.WaitCursor

        SetDataAudit()

        Dim LError As (Boolean, String, String) = (False, "", "")
        ' Passes the index of the last filled row. In the example above, rows 0 to 2 are saved.
        LError = InsertForm(lastRow - 1)

        Cursor = Cursors.Default

        ' The message (Item2) is shown to the user. The technical detail (Item3) is only written
        ' to the log.
        If Not LError.Item2 = "" Then
            MessageBox.Show(LError.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If

        If Not LError.Item3 = "" Then
            DGCodes.AGESaveLog($"{Name} - UPDateForm", LError.Item2, LError.Item3)
        End If

        If boCancel Then
            ' After a successful save the form is reset for the next transfer, unless the caller
            ' passed False.
            If LError.Item1 Then CancelInput()
        End If
        Return LError.Item1

    End Function
    Private Function InsertForm(ByVal lastRow As Integer) As (Boolean, String, String)
        ' Item1 holds the occurrence number here. When returned as a Boolean, any nonzero number
        ' becomes True, for example 57 becomes True and 0 becomes False.
        Dim LError As (Integer, String, String) = (0, "", "")
        Dim LParameter As New List(Of SqlParameter)

        ' Builds the counter query for the next @OcorrenciaNr from the stock series and adds its
        ' parameters to LParameter.
        Dim strBulkQuery As String = DBSQL.Funcs.BulkQueryContadores("@OcorrenciaNr", {"@Empresa",
                                                                "@DocSerie", "@Doc", "@Contar"},
                                                                {0, SerieEstoque, "Estoque", 1},
                                                                LParameter)

        'delimita controls
        Dim tiposInsert As Type() = {GetType(TextBox), GetType(Label), GetType(Galdenix.Check)}
        ' Header controls take part when they are exactly a TextBox, Label or Galdenix.Check and
        ' their Tag has a non-empty insert attribute.
        Dim dgm As IEnumerable(Of Control) = Controls.Cast(Of Control)().Where(Function(c)
                                                                                   Dim xeTag As XElement = XElement.Parse(CStr(c.Tag))
                                                                                   Return tiposInsert.Contains(c.GetType) AndAlso
                                                                                       Not String.IsNullOrEmpty(xeTag?.Attribute("insert")?.Value)
                                                                               End Function)

        'controls mestre
        Dim dgr As IEnumerable(Of Control) = dgm.Where(Function(c)
                                                           ' Header controls marked ".et-" become key
                                                           ' conditions and key values of the Estoque row.
                                                           Return XElement.Parse(CStr(c.Tag)).Attribute("insert").Value.Contains(".et-")
                                                       End Function)

        'controls itemizado
        Dim dtc = FGrade.Columns.Cast(Of DataGridViewColumn)().
                        Where(Function(col) OGrid.XECol.Attribute(col, "insert").Contains(".et.")).
                        Select(Function(col) col.Index)

        Dim iItemIns As List(Of Integer) = dtc.ToList()

        Dim dtr = FGrade.Columns.Cast(Of DataGridViewColumn)().
                        Where(Function(col) OGrid.XECol.Attribute(col, "insert").Contains(".et-")).
                        Select(Function(col) col.Index)

        Dim iMovIns As List(Of Integer) = dtr.ToList()

        ' Added only to the origin update, so a row that would leave negative stock is not
        ' updated. That affects 0 rows and causes the rollback below.
        Dim qtdLiq As String = " And EstoqueFisico-@QtdeMov>=0"

        ' update estoque
        Dim sqlUpdate As New StringBuilder()
        With sqlUpdate
            ' Stock changes by QtdeMov times @Mov: -1 subtracts at the origin and 1 adds at the
            ' destination. Only rows with Ano=0 are updated.
            .Append("Update Estoque Set EstoqueFisico=EstoqueFisico+(@QtdeMov*@Mov),")
            .Append(String.Join(",", iItemIns.Select(Function(i) $"{OGrid.XECol.AliasIns(FGrade.Columns(i))}=@{FGrade.Columns(i).Name}")))
            .Append($" Where Ano=0 And {String.Join(" And ", dgr.Select(Function(c) $"{OForm.XETag.AliasIns(c)}=@{c.Name}"))} And ")
            .Append($"{String.Join(" And ", iMovIns.Select(Function(i) $"{OGrid.XECol.AliasIns(FGrade.Columns(i))}=@{FGrade.Columns(i).Name}"))}")
        End With

        Dim sqlInsert As New StringBuilder()
        With sqlInsert
            ' Runs only when the update before it matched no row. It creates the Estoque row with
            ' QtdeMov times @Mov as its first stock, so a destination without stock yet is
            ' created.
            .AppendLine($"{Chr(13)}If @@ROWCOUNT=0 Begin")
            .Append("Insert Into Estoque(Ano,EstoqueFisico,")
            .Append($"{String.Join(",", dgr.Select(Function(c) $"{OForm.XETag.AliasIns(c)}"))}")
            .Append($",{String.Join(",", iMovIns.Select(Function(i) $"{OGrid.XECol.AliasIns(FGrade.Columns(i))}"))}")
            .Append($",{String.Join(",", iItemIns.Select(Function(i) $"{OGrid.XECol.AliasIns(FGrade.Columns(i))}"))})")
            .Append(" Values(0,@QtdeMov*@Mov,")
            .Append($"{String.Join(",", dgr.Select(Function(c) $"@{c.Name}"))}")
            .Append($",{String.Join(",", iMovIns.Select(Function(i) $"@{FGrade.Columns(i).Name}"))}")
            .AppendLine($",{String.Join(",", iItemIns.Select(Function(i) $"@{FGrade.Columns(i).Name}"))})")
            .Append("End")
        End With

        ' update form
        Dim LControl02 As IEnumerable(Of Control)
        LControl02 = dgm
        ' The header parameters come from controls marked ".mv.", ".mv-" or ".u-".
        ' AGEControls.QryInsert builds the MVEstoque insert from them.
        Dim lInts = OForm.Controls.HandlesListControls(LControl02,
                                                        "insert", {".mv.", ".mv-", ".u-"})
        DBSQL.Funcs.HandlesParameters(lInts, LParameter)

        Dim LSql As String = AGEControls.QryInsert("MVEstoque", lInts)
        Dim strSQLInsert As New StringBuilder(1024)
        With strSQLInsert
            .AppendLine($"{strBulkQuery}")
            ' The header is inserted only if the counter step affected a row. The batch's single
            ' scalar is then either the new number or a text message that is not a number.
            .AppendLine($"If @@ROWCOUNT>0 Begin")
            .AppendLine($"{LSql}")
            .AppendLine($"Select @OcorrenciaNr as Contador{Chr(13)}end")
            .AppendLine($"else Begin Select concat('Não foi possível contar',@Doc) as Contador end")
        End With

        ' The item table is filled before the transaction starts, with origin items carrying
        ' negative quantities.
        PopdtItens(lastRow)

        Try
            ' Every command and bulk copy below uses this one transaction on the shared
            ' connection, so nothing stays in the database unless Commit is reached.
            Using sqlTransaction As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()

                Try

                    Dim sqlCommand As New SqlCommand

                    sqlCommand.CommandText = strSQLInsert.ToString()
                    sqlCommand.Connection = ETL.Global.SQLConnect
                    sqlCommand.Transaction = sqlTransaction

                    Using sqlCmdInsert As SqlCommand = sqlCommand

                        sqlCmdInsert.Parameters.AddRange(LParameter.ToArray)

                        Dim res As Object = sqlCmdInsert.ExecuteScalar()
                        sqlCmdInsert.Parameters.Clear()

                        ' This branch runs exactly when the batch returned a numeric occurrence number.
                        If IsNumeric(res) Then
                            ' This occurrence number links the header and every item row. It is
                            ' also shown in the OcorrenciaNr control.
                            LError.Item1 = CDec(res)
                            Controls("OcorrenciaNr").Text = LError.Item1
                            ' The item column that takes the occurrence number is named by the
                            ' insert alias of the OcorrenciaNr control.
                            Dim nameKeyId As String = OForm.XETag.AliasIns(Controls("OcorrenciaNr"))

                            For Each dr As DataRow In dtItens.Rows
                                dr(nameKeyId) = LError.Item1
                            Next

                            Using sqlBulk As New SqlBulkCopy(ETL.Global.SQLConnect, SqlBulkCopyOptions.Default, sqlTransaction)

                                sqlBulk.DestinationTableName = dtItens.TableName

                                For Each column As DataColumn In dtItens.Columns
                                    ' Columns are mapped by name, so the order of dtItens columns
                                    ' does not have to match the table.
                                    sqlBulk.ColumnMappings.Add(column.ColumnName, column.ColumnName)
                                Next

                                sqlBulk.WriteToServer(dtItens)

                            End Using

                            LParameter.Clear()

                            ' Key parameters come from the header controls marked ".et-". @Mov
                            ' takes the origin value from the Mov control.
                            DBSQL.Funcs.HandlesParameters(dgr.Select(Function(X) X.Handle), LParameter)

                            LParameter.Add(New SqlParameter("@Mov", CInt(Controls("Mov").Text)))

                            Dim sqlMov As New SqlCommand
                            sqlMov.CommandText = $"{sqlUpdate}{qtdLiq}"
                            sqlMov.Connection = ETL.Global.SQLConnect
                            sqlMov.Transaction = sqlTransaction

                            Using sqlCmdMov As SqlCommand = sqlMov

                                For i As Integer = 0 To lastRow
                                    ' Each row adds its own column parameters and @QtdeMov. They
                                    ' are cleared after execution so the next row does not add the
                                    ' same names again.
                                    OGrid.Funcs.ColsParameters(FGrade.Rows(i), iItemIns.Concat(iMovIns).ToList, LParameter)
                                    sqlCmdMov.Parameters.AddRange(LParameter.ToArray)
                                    sqlCmdMov.Parameters.AddWithValue("@QtdeMov", FGrade.Rows(i).Cells("QtdeMov").Value)

                                    Dim rowsAffected As Integer
                                    rowsAffected = sqlCmdMov.ExecuteNonQuery()
                                    sqlCmdMov.Parameters.Clear()
                                    ' Zero rows means there is no stock row, or stock would go
                                    ' below zero. The product code goes into the exception
                                    ' message.
                                    If rowsAffected = 0 Then
                                        Throw New AGEClass.DataException($"Não foi possível atualizar Estoque de {FGrade.Rows(i).Cells("Codigo").FormattedValue}")
                                    End If

                                Next

                            End Using

                            'define efeito estoque 
                            For Each dr As DataRow In dtItens.Rows
                                ' The same item rows are reused for the destination: LocalNr
                                ' becomes LocalNrD and the quantity sign flips. Example: an origin
                                ' item with Qtde -2 becomes a destination item with 2.
                                dr("LocalNr") = CDec(Controls("LocalNrD").Text)
                                dr("Qtde") *= -1
                            Next

                            'inserting DEST

                            Using sqlBulk As New SqlBulkCopy(ETL.Global.SQLConnect, SqlBulkCopyOptions.Default, sqlTransaction)

                                sqlBulk.DestinationTableName = dtItens.TableName

                                For Each column As DataColumn In dtItens.Columns
                                    sqlBulk.ColumnMappings.Add(column.ColumnName, column.ColumnName)
                                Next

                                sqlBulk.WriteToServer(dtItens)

                            End Using

                            LParameter.Clear()

                            DBSQL.Funcs.HandlesParameters(dgr.Select(Function(X) X.Handle), LParameter)

                            LParameter.Add(New SqlParameter("@Mov", 1))

                            ' The @LocalNr key is pointed at the destination, and @Mov is 1, so
                            ' the same update now adds stock.
                            Dim ldcLocalDest As SqlParameter = LParameter.FirstOrDefault(Function(p) p.ParameterName = "@LocalNr")
                            ldcLocalDest.Value = CDec(Controls("LocalNrD").Text)

                            Dim sqlNotMov As New SqlCommand
                            ' The destination uses update-or-insert and has no negative-balance
                            ' check.
                            sqlNotMov.CommandText = $"{sqlUpdate.ToString}{sqlInsert.ToString}"
                            sqlNotMov.Connection = ETL.Global.SQLConnect
                            sqlNotMov.Transaction = sqlTransaction

                            Using sqlCmdMov As SqlCommand = sqlNotMov

                                For i As Integer = 0 To lastRow
                                    OGrid.Funcs.ColsParameters(FGrade.Rows(i), iItemIns.Concat(iMovIns).ToList, LParameter)
                                    sqlCmdMov.Parameters.AddRange(LParameter.ToArray)
                                    sqlCmdMov.Parameters.AddWithValue("@QtdeMov", FGrade.Rows(i).Cells("QtdeMov").Value)

                                    Dim rowsAffected As Integer
                                    rowsAffected = sqlCmdMov.ExecuteNonQuery()
                                    sqlCmdMov.Parameters.Clear()
                                    If rowsAffected = 0 Then
                                        Throw New AGEClass.DataException($"Não foi possível atualizar Estoque de {FGrade.Rows(i).Cells("Codigo").FormattedValue}")
                                    End If

                                Next

                            End Using
                            LParameter.Clear()
                        Else
                            ' A result that is not a number is the counter's text message.
                            ' Throwing it as a DataException rolls back and shows that text.
                            Throw New AGEClass.DataException(res.ToString)
                        End If
                    End Using

                    ' Commit is reached only after the header, both sets of items and every stock
                    ' update have succeeded.
                    sqlTransaction.Commit()

                Catch ex As AGEClass.DataException
                    sqlTransaction.Rollback()
                    LError.Item1 = 0
                    LError.Item2 = ex.Message
                    ' OcorrenciaNr is cleared so the screen does not show a number whose records
                    ' were rolled back.
                    Controls("OcorrenciaNr").Text = ""

                Catch ex As Exception
                    sqlTransaction.Rollback()
                    LError.Item1 = 0
                    LError.Item2 = "Não foi possível gravar Estoque"
                    LError.Item3 = $"{Name}-InsertForm{Chr(13)}{ex.Message}"
                    Controls("OcorrenciaNr").Text = ""

                End Try

            End Using

        Catch ex As Exception
            LError.Item1 = 0
            LError.Item2 = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
            LError.Item3 = $"{Name}-InsertForm{Chr(13)}{ex.Message}"

        End Try

        Return (LError.Item1, LError.Item2, LError.Item3)

    End Function

    Private Sub PopdtItens(ByVal lastRow As Integer)
        dtItens.Rows.Clear()

        For iRow As Integer = 0 To lastRow
            ' LocalNr and Item are written into the grid first, so they reach dtItens through the
            ' general case. Item is numbered from 1, so row 0 becomes item 1.
            FGrade.Rows(iRow).Cells("LocalNr").Value = CDec(Controls("LocalNr").Text)
            FGrade.Rows(iRow).Cells("Item").Value = iRow + 1

            Dim drNew As DataRow = dtItens.NewRow()
            For Each column As DataColumn In dtItens.Columns
                Select Case column.ColumnName
                    Case "Valor"
                        ' Valor takes CustoTotal. Qtde takes QtdeMov with its sign flipped,
                        ' because the origin items record stock leaving.
                        drNew(column.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows(iRow).Cells("CustoTotal"))
                    Case "Qtde"
                        drNew(column.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows(iRow).Cells("QtdeMov"))
                        drNew(column.ColumnName) *= -1
                    Case Else
                        drNew(column.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows(iRow).Cells(column.ColumnName))
                End Select
            Next

            dtItens.Rows.Add(drNew)
        Next

    End Sub
    Private Sub RemoveRow(ByVal sender As DataGridViewCheckBoxCell, ByVal dgr As DataGridViewRow)
        ' Only a checked box asks for confirmation.
        If Not sender.Value Then Exit Sub
        If MessageBox.Show("Confirma a exclusão do Produto?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
            ' On No the box is unchecked and the editor refreshed, so the cell shows it unchecked.
            sender.Value = False
            FGrade.RefreshEdit()
        Else
            FGrade.Rows.Remove(dgr)
            ResetLastCol()
            With FGrade
                ' After the row is removed, the selection moves to the same column of the row that
                ' is now current, and focus returns to the grid.
                Dim iCol As Integer = FGrade.CurrentCell.ColumnIndex
                .LeaveCell = True
                .CurrentCell = FGrade.Item(iCol, .CurrentRow.Index)
                .CurrentCell.Selected = True
                .Focus()
            End With
        End If
    End Sub

    Private Function ShowItens(ByVal sender As Galdenix.Button) As Boolean
        If ExistNullValue() Then Return False

        Dim Mov As Integer = SetMov()

        ' SetMov chooses which column attribute supplies the decimal settings: dec when it returns
        ' 1, edec when it returns 0.
        Dim dec As String = IIf(Mov = 0, "edec", "dec")

        Dim rgCols As List(Of Integer) = (From col As DataGridViewColumn In FGrade.Columns
                                          Where OGrid.XECol.Attribute(col, dec) <> ""
                                          Select col.Index).ToList()

        For Each iCol As Integer In rgCols
            Dim dgColumn As DataGridViewColumn = FGrade.Columns(iCol)
            Dim atr As String = OGrid.XECol.Attribute(dgColumn, dec)
            ' The attribute value is a key into ETL.Global.drDecimal. The number found there is
            ' written to the decimal attribute that CalcLinha reads, and used as the display
            ' format. Example: 3 becomes "N3".
            Dim decs As Integer = CInt(ETL.Global.drDecimal(atr))
            Dim fmtDecs As String = $"N{decs}"
            OGrid.XECol.SetAttribute(dgColumn, "decimal", CStr(decs))
            FGrade.Columns(iCol).DefaultCellStyle.Format = fmtDecs
        Next


        ' Bloqear Controls antes
        Dim Controls = From c As Control In Me.Controls
                       Where c.TabIndex < FGrade.TabIndex

        For Each ctrl In Controls
            ' Locks the header text boxes and the cmdItens button, so the header stays fixed once
            ' items are entered.
            If TypeOf ctrl Is TextBox Then
                ctrl.Enabled = False
            ElseIf TypeOf ctrl Is Galdenix.Button And ctrl.Name = "cmdItens" Then
                ctrl.Enabled = False
            End If
        Next

        FGrade.Enabled = True
        FGrade.LeaveCell = True
        ' Moves input to the Codigo cell of the first row.
        FGrade.CurrentCell = FGrade.Item(FGrade.Columns.Item("Codigo").Index, 0)
        Return True


    End Function

    Private Sub RemoveAlerta(ByVal cell As DataGridViewCell, ByVal startItem As String)
        ' Lines that start with the given prefix are removed. The alert flag then stays on only
        ' while some message text is left. Example: removing "Lançamento" while "Saldo
        ' Insuficiente" remains keeps it True.
        Dim L As New List(Of String)(cell.ToolTipText.Split(vbCrLf))
        For i As Integer = L.Count - 1 To 0 Step -1
            If L(i).StartsWith(startItem) Then L.RemoveAt(i)
        Next
        cell.ToolTipText = String.Join(vbCr, L).Trim(vbCrLf)
        cell.Value = cell.ToolTipText <> ""
    End Sub
    Private Sub AlertAddToolTip(ByVal cell As DataGridViewCell, ByVal startItem As String, ByVal toolMsg As String)
        Dim L As New List(Of String)(cell.ToolTipText.Split(vbCrLf))
        For i As Integer = L.Count - 1 To 0 Step -1
            ' The message is added only when no line with this prefix exists, so repeated
            ' CalcLinha calls do not pile up copies.
            If L(i).StartsWith(startItem) Then Exit Sub
        Next
        cell.ToolTipText &= $"{Chr(13)}{toolMsg}"
        cell.ToolTipText = cell.ToolTipText.Trim(vbCrLf)
    End Sub
    ' Validação Celulas Grade e found
    Private Sub VDCurrentRow(ByVal dgr As DataGridViewRow)
        With dgr
            ' Two independent alerts, each with its own tooltip prefix: the entry date must not be
            ' earlier than the last inventory, and products under validity control need a lot.
            If Not .Cells("UInventario").FormattedValue = "" AndAlso CDate(Controls("Dia").Text) < CDate(.Cells("UInventario").FormattedValue) Then
                .Cells("Alerta").Value = True
                AlertAddToolTip(.Cells("Alerta"), "Lançamento", $"Lançamento deve ser maior que data de último Inventário({.Cells("UInventario").FormattedValue})")
            Else
                RemoveAlerta(.Cells("Alerta"), "Lançamento")
            End If
            If .Cells("ControlaValidade").FormattedValue = "1" And .Cells("nLote").FormattedValue = "" Then
                .Cells("Alerta").Value = True
                AlertAddToolTip(.Cells("Alerta"), "Controle", $"Controle de Validade, necessário informar Lote")
            Else
                RemoveAlerta(.Cells("Alerta"), "Controle")
            End If
        End With
    End Sub
    Private Function ExistNullValue() As Boolean
        ExistNullValue = False

        Dim tgc As IEnumerable(Of Control)
        ' Picks the TextBoxes that OForm.XETag.ControlsEntry selects for the nullvalue attribute.
        ' The first empty one among them stops the save.
        tgc = OForm.XETag.ControlsEntry(Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[")

        Dim ctrlFound As Control = tgc.Where(
                                            Function(X)
                                                Return X.Text = ""
                                            End Function).FirstOrDefault
        ExistNullValue = ctrlFound IsNot Nothing
        If ExistNullValue Then
            ' The message title is the caption of the empty field, and focus moves to that field.
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(ctrlFound), MessageBoxButtons.OK, MessageBoxIcon.None)
            AGEControls.SetFocusFound(ctrlFound)
        End If
    End Function
    Private Function VDGrade(ByVal lastRow As Integer) As Boolean
        VDGrade = True
        With FGrade
            For i As Integer = 0 To lastRow
                ' Stops at the first row with an alert and shows its product, lot and alert text.
                If CBool(.Rows(i).Cells("Alerta").Value) Then
                    MessageBox.Show($"Produto {.Rows(i).Cells("Codigo").FormattedValue} Lote {.Rows(i).Cells("nLote").FormattedValue}, {.Rows(i).Cells("Alerta").ToolTipText}" _
                                , Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    VDGrade = False
                    Exit For
                End If
            Next

        End With
    End Function

    ' ********* Liberar Off Focus *****************
    Private Sub ResetCell(ByVal obGrid As MeGrid.Grid)
        If obGrid.CurrentCell IsNot Nothing Then
            If obGrid.CurrentCell.IsInEditMode Then
                ' CancelEdit then EndEdit throws away the uncommitted value and takes the cell out
                ' of edit mode.
                obGrid.CancelEdit()
                obGrid.EndEdit()
            End If
        End If
    End Sub
    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing
        Select Case ActiveControl.GetType
            Case GetType(TextBox)
                ' The validation handlers are detached from the active text box, so its validation
                ' does not run while the form closes.
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return ActiveControl
            Case GetType(DataGridViewTextBoxEditingControl)
                ResetCell(FGrade)
        End Select
        Return Nothing
    End Function
    Private Function MeClose(ByVal sender As Galdenix.Button) As Boolean
        Try
            ' Any error while detaching handlers is ignored, so the form closes anyway.
            CheckExitForm()
        Catch ex As Exception

        End Try
        Me.Close()
        Return True
    End Function
    Private Sub TransfEstoque_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Cleanup on close: the form's query entry is removed, references are released and all
        ' menu buttons are switched off before the final ExitForm call.
        OForm.Funcs.DelFormquery(Name.ToString)

        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        MenuBotoes(0, 0, 0, 0, 0, 0)
        Dispose()
        OForm.Funcs.ExitForm()

    End Sub


End Class
