' Runs a Windows Forms screen that records a stock movement: a header of typed-in controls plus a
' grid of product rows that are saved together in one database transaction. Access rights and the
' stock series are checked at load, and any failure closes the form. Grid callbacks (the Pos, Esc
' and Release functions) fill rows from lookups, reject duplicate product and lot pairs, and call
' CalcLinha then VDCurrentRow to recompute totals and alerts. On F5, UPDateForm validates the grid
' and calls InsertForm. InsertForm writes the header, bulk-copies the items from dtItens and
' updates one Estoque row per item, rolling everything back on the first failure.
Imports System.Xml.Linq
Imports System.Text
Imports System.Data.SqlClient
Imports ETL.[Global]

Public Class MVEstoque
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Width of the Produto column captured right after the grid layout is built; ResetLastCol
    ''' adjusts it from this base.
    ''' </summary>
    Private widthLastCol As Integer
    ''' <summary>
    ''' Document series used by the counter query in InsertForm; SetComps fills it and closes the
    ''' form when none is found.
    ''' </summary>
    Private SerieEstoque As String = ""
    Private drAcesso As DataRow
    ''' <summary>
    ''' Holds the user's rights; its Gravar value gates F5 saving and is passed to the toolbar in
    ''' Activated.
    ''' </summary>
    Private clsAcesso As New AGEClass.Acessocls
    Private clsFator As New Comercial.Estoque
    ''' <summary>
    ''' Item rows for the bulk copy; SetComps rebuilds its columns from the grid, and PopdtItens
    ''' refills it before each save.
    ''' </summary>
    Private dtItens As New DataTable("MVEstoqueItem")
    Private FGrade As MeGrid.Grid
    Private lbCaption As Galdenix.Label
    Private lineFocus As Label


    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' Adds an extended window style bit to the parameters the base form would use.
            Dim ocp = MyBase.CreateParams
            ocp.ExStyle = ocp.ExStyle Or &H2000000
            Return ocp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            ' F1 to F11 are handled here. F12 and keys held with
            ' Alt fall through to the later cases.
            Case (keyData >= Keys.F1) And (keyData < Keys.F12)
                TeclasAcao(keyData)
                Return True
            ' Backspace goes straight to the base handler, before the Alt+F4 test.
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = (Keys.F4 Or Keys.Alt)
                ' Alt+F4 is routed through MeClose so the active editor is detached before the
                ' form closes.
                MeClose(Me.Controls("MeClose"))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select

    End Function

    Private Sub TeclasAcao(Tecla As Keys)
        With Me

            Select Case Tecla
                Case Keys.F1
                    ' Opens a support search for the form caption, with spaces replaced by plus
                    ' signs.
                    Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" & Replace(.Text, " ", "+"))
                Case Keys.F3
                    CancelInput(True)
                Case Keys.F5
                    ' Saving is allowed only when the access record grants write rights, and the
                    ' form is cleared after a successful save.
                    If clsAcesso.Gravar = 1 Then UPDateForm(True)
                Case Keys.F11
                    ' The developer helper is opened only while a debugger is attached.
                    If Debugger.IsAttached Then
                        Dim oProgramador As New ETL.Programador
                        oProgramador.Controls("DDE").Text = .Name & "," & .Name & ","
                    End If
                Case Keys.F2
                Case Keys.F4
                Case Else
            End Select
        End With
    End Sub

    Private Sub CancelInput(Optional boFocus As Boolean = True)
        ' CheckExitForm must run first: it removes the validation handlers from an active text
        ' box, so clearing the form does not trigger validation.
        Dim tbCancel As Control = CheckExitForm()
        OForm.ext.LoadMoment(Me, True)


        ' Turning EnterLeave off before clearing keeps the row removal from firing the grid's cell
        ' enter and leave logic.
        FGrade.EnterLeave = False
        FGrade.Rows.Clear()
        ' The single empty row is the trailing blank row that UPDateForm uses to find where the
        ' filled rows end.
        FGrade.Rows.Add()

        If tbCancel IsNot Nothing Then Me.RestoreTextValidating(tbCancel)
        If boFocus Then Me.Controls("PVendaNr").Focus()
    End Sub
    Private Sub RestoreTextValidating(sender As TextBox)
        ' Removing before adding keeps Leave attached once. Validating and Validated are only
        ' added here, so this relies on CheckExitForm having removed them.
        RemoveHandler sender.Leave, AddressOf OForm.Funcs.TextLeave
        AddHandler sender.Leave, AddressOf OForm.Funcs.TextLeave
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub

    Private Sub MVEstoque_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Publishes this form's window handle through the main window's DDE control.
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, 0, 0, 0)
    End Sub

    Private Sub MVEstoque_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString) 'ALIMENTA FORMQUERY 
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        ' Disposes the form before OForm.Funcs.ExitForm runs.
        MyBase.Dispose()

        OForm.Funcs.ExitForm()
    End Sub

    Private Function FormAcessos() As Boolean
        Dim clsUserApl As New QSQL.UserApl
        drAcesso = clsUserApl.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, clsAcesso)
        ' Access requires an access row and a positive sum of read, write and delete rights. The
        ' And is not short-circuited, so both sides are always evaluated.
        Return (drAcesso IsNot Nothing And clsAcesso.Ler + clsAcesso.Gravar + clsAcesso.Excluir > 0)

    End Function

    Private Sub MVEstoque_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Each of the three checks closes the form on failure and stops loading.
        If FormAcessos() = False Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then
            Me.Close()
            Exit Sub
        ElseIf SetComps() = False Then
            Me.Close()
            Exit Sub
        End If

    End Sub

    Private Sub SetUSer()

        For Each eCtrlUser As String In {"UsuarioNr", "UserCad", "UserAlt"}
            ' The same user number is written to the user, creator and last-editor controls.
            Me.Controls(eCtrlUser).Text = keyUserNr
        Next

        SetDataAudit()
    End Sub

    Private Sub SetDataAudit()
        ' Both audit stamps use millisecond precision; UPDateForm calls this again just before
        ' saving to refresh them.
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    Private Function SetComps() As Boolean
        SetUSer()
        lbCaption = Me.Controls("Caption")
        lineFocus = Me.Controls("LineFocus")
        FGrade = Me.Controls.Find("dgDados", True).FirstOrDefault

        ' The grid layout must exist before the handler is attached and before item columns are
        ' selected from it.
        InitGrade()
        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating

        ' Columns whose insert attribute contains ".it." become the columns of the item table.
        Dim selCols = OGrid.Funcs.SelectCols(FGrade, "insert", {".it."})
        dtItens = OGrid.Funcs.ColsCreateTable(selCols, True)
        ' The table name is set again because SqlBulkCopy uses it as the destination table in
        ' InsertForm.
        dtItens.TableName = "MVEstoqueItem"


        Dim clsPersonal As New QSQL.Personal
        Dim drSerieEstoque As DataRow = clsPersonal.NSeries("Estoque")
        If drSerieEstoque IsNot Nothing Then
            ' SerieEstoque is taken from the "Estoque" column of the series row.
            SerieEstoque = drSerieEstoque("Estoque")
        Else
            MessageBox.Show("Não encontrado Série Estoque", "Menu Tabela/Contadores", MessageBoxButtons.OK, MessageBoxIcon.None)
            ' Returning False makes MVEstoque_Load close the form.
            Return False
        End If

        clsPersonal = Nothing
        Return True
    End Function

    Private Function ShowBrowse(sender As Control) As Boolean
        ' The browse configuration is the XML stored in the GridStyle control's Tag.
        Dim elemXconfig As New XElement(XElement.Parse(Me.Controls("GridStyle").Tag))
        Using frmBrowser As New ETL.ETLBrowse
            frmBrowser.ShowInTaskbar = False
            frmBrowser.ShowBrowse(sender, elemXconfig, Nothing)
        End Using

        ' The outcome is read from this form's Tag, parsed as XML, after the browse closes; True
        ' only when its choice attribute is "true".
        Dim elemReturn As New XElement(XElement.Parse(Me.Tag.ToString))
        Return elemReturn.Attribute("choice").Value = "true"

    End Function

    Private Function ShowCellBrowse(sender As DataGridViewTextBoxEditingControl) As Boolean
        Dim elemXconfig As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        ' Grid-cell version of ShowBrowse: the same GridStyle configuration and the same Tag-based
        ' result.
        OGrid.Funcs.ShowBrowse(sender, elemXconfig, Nothing)
        Dim elemReturn As XElement = XElement.Parse(Me.Tag.ToString)
        Return elemReturn.Attribute("choice").Value = "true"
    End Function

    Private Sub InitGrade()
        With FGrade
            .EnterLeave = False
            ' Builds columns and rows from the "GRMVEstoque" layout with EnterLeave off, so setup
            ' does not run the cell enter and leave handlers.
            OGrid.Funcs.XERowColumns(FGrade, "GRMVEstoque", 1, 0)
            ' Freezing Codigo keeps the product code visible while the grid scrolls sideways.
            FGrade.Columns("Codigo").Frozen = True
            FGrade.Rows.Add()
            .EnterLeave = True
            widthLastCol = FGrade.Columns("Produto").Width
        End With
    End Sub

    Private Sub ResetLastCol()
        Dim VSB As VScrollBar = Me.FGrade.Controls.OfType(Of VScrollBar).SingleOrDefault()
        ' In VB, CInt(True) is -1, so a visible scrollbar gives a negative amount. For example, a
        ' base width of 300 and a 17-pixel scrollbar gives 283, and a hidden scrollbar leaves 300.
        Dim visible As Integer = VSB.Width * CInt(VSB.Visible)
        FGrade.Columns("Produto").Width = widthLastCol + visible
    End Sub

    Private Function PosQtde(sender As Control, dgr As DataGridViewRow) As Boolean

        Dim Row As Integer = dgr.Index

        Dim qtde As Decimal = 0
        ' Text that does not parse leaves the quantity at 0.
        Decimal.TryParse(sender.Text, qtde)
        Dim newRow = FGrade.Rows(Row)
        Select Case Me.Controls("Mov").Text
            Case "+1"
            Case "-1"
                ' On an exit movement, a quantity above the physical stock is refused; for
                ' example, 12 against a stock of 10 returns False.
                If qtde > CDec(newRow.Cells("EstoqueFisico").FormattedValue) Then Return False
        End Select

        ' CalcLinha clears the alert cell, so VDCurrentRow must run after it to re-add date and
        ' lot alerts.
        CalcLinha(Row)
        VDCurrentRow(FGrade.CurrentRow)

        ' Sets the Qtde column's focusfound attribute: Referencia when the row has no lot, dFab
        ' when it has one.
        Select Case newRow.Cells("nLote").FormattedValue
            Case ""
                OGrid.XECol.SetAttribute(FGrade.Columns("Qtde"), "focusfound", "Referencia") 'RETORNO: Referencia ou dFab
            Case Else
                OGrid.XECol.SetAttribute(FGrade.Columns("Qtde"), "focusfound", "dFab") 'RETORNO: Referencia ou dFab
        End Select

        Return True
    End Function

    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        ' The form is cleared without moving focus before the looked-up values are loaded.
        CancelInput(False)
        ' Only result columns that have a control of the same name on the form are copied.
        Dim listCtrs As List(Of Control) = (From T As DataColumn In dt.Columns
                                            Where Not IsNothing(Me.Controls(T.ColumnName))
                                            Select Me.Controls(T.ColumnName)).ToList

        OForm.Funcs.DROfControls(listCtrs, dt.Rows(0))
        Return True
    End Function

    Private Function PosPVenda(sender As TextBox, dgr As DataGridViewRow) As Boolean

        CancelInput(False)

        ' Every grid column name must match a control on the form, or the lookup returns Nothing
        ' and the assignment fails.
        For Each celView As DataGridViewCell In dgr.Cells
            Me.Controls(celView.OwningColumn.Name).Text = celView.FormattedValue
        Next

        Return True
    End Function

    Private Sub RemoveAlerta(cell As DataGridViewCell, startItem As String)

        ' Alert texts are kept one per line, split on carriage returns, and each is identified by
        ' a leading keyword.
        Dim listaCelItems As List(Of String) = cell.ToolTipText.Split(Chr(13)).ToList
        ' The loop runs backwards so RemoveAt does not shift entries still to be checked.
        For I As Integer = listaCelItems.Count - 1 To 0 Step -1
            If listaCelItems(I).StartsWith(startItem) Then
                listaCelItems.RemoveAt(I)
            End If
        Next

        cell.ToolTipText = String.Join(Chr(13), listaCelItems).Trim(vbCr)
        ' The alert flag stays set only while some message remains. For example, removing
        ' "Controle" from "Lançamento…" plus "Controle…" leaves one line, and the flag stays True.
        cell.Value = (cell.ToolTipText <> "")

    End Sub
    Private Sub AlertAddToolTip(cell As DataGridViewCell, startItem As String, toolMsg As String)

        Dim listaCelItems As List(Of String) = cell.ToolTipText.Split(Chr(13)).ToList

        ' Nothing is added when an entry with the same keyword already exists. This works because
        ' each message starts with its keyword, as in "Lançamento deve…" and "Controle de
        ' Validade…".
        For I As Integer = listaCelItems.Count - 1 To 0 Step -1
            If listaCelItems(I).StartsWith(startItem) Then
                Exit Sub
            End If
        Next

        cell.ToolTipText &= String.Format("{0}{1}", vbCr, toolMsg)
        ' Trimming removes the leading carriage return added when the tooltip was empty.
        cell.ToolTipText = cell.ToolTipText.Trim(vbCr)
    End Sub

    Private Sub VDCurrentRow(dgr As DataGridViewRow)
        With dgr
            ' Rows without an inventory date carry no date alert.
            If Not .Cells("UInventario").FormattedValue = "" Then
                ' A movement dated before the product's last inventory is flagged; for example,
                ' Dia 01/03 against an inventory date of 15/03 raises the alert.
                If CDate(Me.Controls("Dia").Text) < CDate(.Cells("UInventario").FormattedValue) Then
                    .Cells("Alerta").Value = True
                    AlertAddToolTip(.Cells("Alerta"), "Lançamento", $"Lançamento deve ser maior que data de último Inventário({ .Cells("UInventario").FormattedValue})")
                Else
                    RemoveAlerta(.Cells("Alerta"), "Lançamento")
                End If
            Else
                RemoveAlerta(.Cells("Alerta"), "Lançamento")
            End If

            ' Products under expiry control need a lot number, and a missing lot raises the
            ' "Controle" alert.
            If .Cells("ControlaValidade").FormattedValue = "1" And .Cells("nLote").FormattedValue = "" Then
                .Cells("Alerta").Value = True
                AlertAddToolTip(.Cells("Alerta"), "Controle", "Controle de Validade, necessário informar Lote")
            Else
                RemoveAlerta(.Cells("Alerta"), "Controle")
            End If
        End With

    End Sub

    Private Function PosCodigo(sender As Control, dt As DataTable) As Boolean
        ' A duplicate pair is detected by FindCodigo counting the current row itself plus another
        ' row.
        Dim deFound As Boolean = FindCodigo(dt.Rows(0).Item("Codigo"), dt.Rows(0).Item("nLote"), FGrade.CurrentRow.Index)
        If deFound Then
            ' Returns False on a duplicate and True after filling the row, since both branches
            ' return Not deFound.
            Return Not deFound
        Else

            For Each dcolum As DataColumn In dt.Columns
                ' Every result column must exist in the grid under the same name.
                FGrade.CurrentRow.Cells(dcolum.ColumnName).Value = dt.Rows(0).Item(dcolum.ColumnName)
            Next

            CalcLinha(FGrade.CurrentRow.Index)
            VDCurrentRow(FGrade.CurrentRow)
            Return Not deFound
        End If
    End Function

    Private Function GetCodigo(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim deFound As Boolean = FindCodigo(dgr.Cells("Codigo").FormattedValue, "", FGrade.CurrentRow.Index)
        ' A duplicate code with an empty lot returns False without reading; otherwise the result
        ' of the table read is returned.
        Return If(deFound, False, OGrid.Funcs.ReadTable(sender, FGrade))
    End Function

    Private Function EscProduto(sender As Control, dgr As DataGridViewRow) As Boolean

        Dim deFound As Boolean = FindCodigo(dgr.Cells("Codigo").FormattedValue, "", FGrade.CurrentRow.Index)
        If deFound Then Return Not deFound

        ' The previous code is kept so it can be put back if the product query finds nothing.
        Dim OBackCodigo As String = FGrade.CurrentRow.Cells("Codigo").FormattedValue
        Dim LastRow As Integer = FGrade.CurrentRow.Index

        FGrade.CurrentRow.Cells("Codigo").Value = dgr.Cells("Codigo").Value

        ' A temporary text box named Codigo carries the Codigo column's header tag, which holds
        ' the query settings read below.
        Dim tbCodigo As New TextBox With {
            .Name = "Codigo",
            .Text = dgr.Cells("Codigo").Value,
            .Tag = FGrade.Columns("Codigo").HeaderCell.Tag
        }

        Dim dtProduto As New DataTable
        Dim elemItem As XElement = XElement.Parse(tbCodigo.Tag).Element("Get")
        Dim sCommand() As String = DBSQL.Funcs.GetQuery(Me.Name, elemItem.@query, elemItem.@number)

        ' An empty query text stops the lookup with False.
        If sCommand(0) = "" Then Return False

        Dim dotLista As New List(Of SqlParameter)
        ' The header values are converted with CDec, so PVendaNr, LocalNr, Mov and UUnConsumo must
        ' hold numbers when a product is chosen.
        dotLista.Add(New Data.SqlClient.SqlParameter("@PVendaNr", CDec(Me.Controls("PVendaNr").Text)))
        dotLista.Add(New Data.SqlClient.SqlParameter("@LocalNr", CDec(Me.Controls("LocalNr").Text)))
        dotLista.Add(New Data.SqlClient.SqlParameter("@Mov", CDec(Me.Controls("Mov").Text)))
        dotLista.Add(New Data.SqlClient.SqlParameter("@UUnConsumo", CDec(Me.Controls("UUnConsumo").Text)))
        dotLista.Add(New Data.SqlClient.SqlParameter("@Codigo", tbCodigo.Text))

        Using sqlAdapt As New SqlDataAdapter(sCommand(0), SQLConnect)
            sqlAdapt.SelectCommand.Parameters.AddRange(dotLista.ToArray)
            sqlAdapt.Fill(dtProduto)
        End Using

        deFound = dtProduto.Rows.Count > 0

        If deFound = False Then
            ' When nothing is found the old code is restored and False is returned.
            FGrade.CurrentRow.Cells("Codigo").Value = OBackCodigo
        Else
            For Each dcolum As DataColumn In dtProduto.Columns
                ' The first result row is copied into same-named grid cells.
                FGrade.CurrentRow.Cells(dcolum.ColumnName).Value = dtProduto.Rows(0).Item(dcolum.ColumnName)
            Next
            Return deFound
        End If

        Return deFound
    End Function

    Private Sub PosProduto(hwnd As IntPtr, e As DataGridViewCellEventArgs)
        ' The grid is recovered from its window handle.
        Dim sender As MeGrid.Grid = Control.FromHandle(hwnd)

        If sender.Rows(e.RowIndex).Cells("Codigo").FormattedValue = "" Then
            ' Clearing the code also blanks the product name.
            sender.Rows(e.RowIndex).Cells("Produto").Value = ""
            Exit Sub
        Else

            ' Recalculates the current row, not necessarily the row in e.RowIndex.
            CalcLinha(FGrade.CurrentRow.Index)
            VDCurrentRow(FGrade.CurrentRow)

            ' Adds a new blank row when the last row was edited, keeping a trailing empty row.
            If sender.Rows.Count - 1 = e.RowIndex Then
                sender.Rows.Add(1)
            End If
        End If

    End Sub

    Private Function FindCodigo(pCodigo As String, pLote As String, pRow As Integer) As Boolean

        ' Compares edited values, so text still being typed counts. The current row matches
        ' itself, which is why a duplicate means a count above 1; for example, two rows with code
        ' 10 and lot "A" give 2, so True.
        Dim countCelSelect = (From r As DataGridViewRow In FGrade.Rows
                              Where r.Cells("Codigo").EditedFormattedValue = pCodigo _
                              And r.Cells("nLote").EditedFormattedValue = pLote).Count

        Return countCelSelect > 1
    End Function

    Private Function EscLote(sender As Control, dgr As DataGridViewRow) As Boolean
        ' Checks the current row's code together with the chosen lot.
        Dim deFound As Boolean = FindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue, dgr.Cells("nLote").FormattedValue, FGrade.CurrentRow.Index)
        If deFound Then Return Not deFound

        For Each Cel As DataGridViewCell In dgr.Cells
            ' Every column of the lot browse row is copied into the current row by column name.
            FGrade.CurrentRow.Cells(Cel.OwningColumn.Name).Value = Cel.Value
        Next
        CalcLinha(FGrade.CurrentRow.Index)
        VDCurrentRow(FGrade.CurrentRow)
        Return True
    End Function

    Private Function PosLote(sender As Control, dt As DataTable) As Boolean
        ' Same duplicate rule as EscLote, using the lot number returned by the lookup.
        Dim deFound As Boolean = FindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue, dt.Rows(0).Item("nLote"), FGrade.CurrentRow.Index)
        If deFound Then Return Not deFound

        For Each dcolum As DataColumn In dt.Columns
            FGrade.CurrentRow.Cells(dcolum.ColumnName).Value = dt.Rows(0).Item(dcolum.ColumnName)
        Next

        CalcLinha(FGrade.CurrentRow.Index)
        VDCurrentRow(FGrade.CurrentRow)
        Return Not deFound
    End Function

    Private Function PosLoteVazio(dgr As DataGridViewRow) As Boolean

        ' With an empty lot, the check is for another row with the same code and no lot.
        Dim deFound As Boolean = FindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue, "", FGrade.CurrentRow.Index)
        If deFound Then
            ' On a duplicate the edit is cancelled and True is returned.
            FGrade.CancelEdit()
            Return deFound
        End If

        ' The hidden Free control temporarily borrows the Codigo column's query tag to run a
        ' product read, and its own tag is restored afterwards.
        Me.Controls("Free").Text = FGrade.CurrentRow.Cells("Codigo").FormattedValue
        Dim oBackTag As String = Me.Controls("Free").Tag.ToString
        Me.Controls("Free").Tag = FGrade.Columns("Codigo").HeaderCell.Tag

        deFound = OGrid.Funcs.ReadTable(Me.Controls("Free"), FGrade)

        Me.Controls("Free").Tag = oBackTag
        oBackTag = ""

        ' Returns True when the read reports False.
        Return Not deFound
    End Function

    Private Function PosdFab(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim bError As Boolean = True
        ' Select Case True takes the first matching case.
        Select Case True
            ' Returns True for blank, future or unchecked dates, and False only for a future date.
            Case sender.Text = "" 'Se estiver em branco não validamos tag Mandatory
            ' Now.ToShortDateString drops the time, so today is accepted and tomorrow is refused.
            Case CDate(sender.Text) > CDate(Now.ToShortDateString)
                bError = False
            Case dgr.Cells("dVal").EditedFormattedValue = ""
            ' A manufacture date after the expiry date clears the expiry instead of failing; for
            ' example, dFab 10/05 with dVal 01/05 empties dVal.
            Case CDate(sender.Text) > CDate(dgr.Cells("dVal").EditedFormattedValue)
                dgr.Cells("dVal").Value = ""
        End Select

        Return bError
    End Function

    Private Function PosdVal(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim bError As Boolean = True
        Select Case True
            Case sender.Text = "" 'Se estiver em branco não validamos tag Mandatory
            Case dgr.Cells("dFab").EditedFormattedValue = ""
            ' Expiry before manufacture is refused; blank values or a missing dFab pass.
            Case CDate(sender.Text) < CDate(dgr.Cells("dFab").EditedFormattedValue)
                bError = False
        End Select

        Return bError
    End Function

    Private Sub CalcLinha(nRow As Integer)

        ' rowCount is computed but not read afterwards.
        Dim rowCount As Integer = FGrade.Rows.Count - 1
        With FGrade.Rows(nRow)
            ' Decimal places come from each column header's XML tag.
            Dim dColQtde As New XElement(XElement.Parse(.Cells("Qtde").OwningColumn.HeaderCell.Tag))
            Dim dColPesoTTBruto As New XElement(XElement.Parse(.Cells("TTPesoBruto").OwningColumn.HeaderCell.Tag))
            Dim dColCustoTotal As New XElement(XElement.Parse(.Cells("CustoTotal").OwningColumn.HeaderCell.Tag))
            Dim dColPrecoCusto As New XElement(XElement.Parse(.Cells("PrecoCusto").OwningColumn.HeaderCell.Tag))

            Dim qtdeRow As Decimal = 0, estoqueFisico As Decimal = 0, precoCusto As Decimal = 0, fatorConsumo As Decimal = 0, fator As Decimal = 0
            ' Unparsable cells leave their value at 0.
            Decimal.TryParse(.Cells("Qtde").EditedFormattedValue, qtdeRow)
            Decimal.TryParse(.Cells("EstoqueFisico").EditedFormattedValue, estoqueFisico)
            Decimal.TryParse(.Cells("PrecoCusto").EditedFormattedValue, precoCusto)
            Decimal.TryParse(.Cells("FatorConsumo").Value, fatorConsumo)

            ' The alert is reset here, so any caller must run VDCurrentRow afterwards to restore
            ' date and lot alerts.
            .Cells("Alerta").Value = False
            .Cells("Alerta").ToolTipText = ""

            If .Cells("OPEstoque").FormattedValue = "-" Then
                ' An exit operation subtracts; for example, stock 10 and quantity 12 give a
                ' balance of -2 and a "Saldo Insuficiente" alert.
                .Cells("Saldo").Value = FormatNumber(estoqueFisico - qtdeRow, dColQtde.@decimal)

                If estoqueFisico - qtdeRow < 0 Then
                    .Cells("Alerta").Value = True
                    .Cells("Alerta").ToolTipText = "Saldo Insuficiente"
                End If
            Else
                .Cells("Alerta").Value = False
                .Cells("Alerta").ToolTipText = ""
                ' Any other operation adds the quantity to stock.
                .Cells("Saldo").Value = FormatNumber(estoqueFisico + qtdeRow, dColQtde.@decimal)
            End If


            ' Converts the typed quantity by the consumption factor; for example, 12 with a factor
            ' of 6 gives 2, and a cost price of 5 makes CustoTotal 10.
            Dim UPrimeiro As Decimal = qtdeRow / fatorConsumo
            Dim tOperator As Decimal = UPrimeiro
            Dim calcCustoTotal As Decimal = FormatNumber(Math.Abs(tOperator * precoCusto), dColCustoTotal.@decimal)
            .Cells("CustoTotal").Value = FormatNumber(calcCustoTotal, dColCustoTotal.@decimal)

            ' PesoBruto is converted with CDec, so it must hold a number; Math.Abs keeps the
            ' totals positive.
            Dim ttPesoBruto As Decimal = Math.Abs(CDec(.Cells("PesoBruto").FormattedValue) * tOperator)
            .Cells("TTPesoBruto").Value = FormatNumber(ttPesoBruto, dColPesoTTBruto.@decimal)
            ' QtdeMov is the converted quantity that InsertForm sends as @QtdeMov and PopdtItens
            ' stores as the item quantity.
            .Cells("QtdeMov").Value = UPrimeiro
        End With
    End Sub

    Private Function posComprovanteNr(sender As TextBox, dt As DataTable) As Boolean

        ' A match means the document was already posted: the existing operation and occurrence
        ' number are shown, and False is always returned.
        MessageBox.Show($"Documento já lançado com Operação {dt.Rows(0).Item("Operacao").ToString} - Ocorrência nº {dt.Rows(0).Item("OcorrenciaNr").ToString}{vbCr}{vbCr}Para saber detalhes sobre o lançamento, utilize a Gestão de Estoque!", "Validação", MessageBoxButtons.OK, MessageBoxIcon.None)
        Return False

    End Function

    Private Function SetMov() As Integer

        ' Returns 1 for an exit movement ("-1") and 0 for anything else; ShowItens uses it to
        ' choose entry or exit settings.
        Select Case Me.Controls("Mov").Text
            Case "-1"
                Return 1
            Case Else
                Return 0
        End Select

    End Function

    Private Function PosDia(sender As TextBox) As Boolean
        Select Case True
            ' Time is dropped from now, so today's date is accepted.
            Case CDate(sender.Text) > CDate(Now.ToShortDateString)
                MessageBox.Show("Data de Lançamento não deve ser maior que Hoje.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            Case Else
                Return True
        End Select

    End Function

    Private Function UPDateForm(Optional boCancel As Boolean = True) As Boolean
        ' Finds the first row with no product. Because a trailing blank row is kept, rows 0 to
        ' rowIndex-1 are the filled ones; for example, with rows 0 and 1 filled, rowIndex is 2 and
        ' lastRow is 1.
        Dim rowIndex As Integer = (From r As DataGridViewRow In FGrade.Rows
                                   Where r.Cells("ProdutoNr").FormattedValue = ""
                                   Select r.Index).FirstOrDefault

        Select Case True
            ' Saving is refused while a cell has uncommitted edits.
            Case FGrade.IsCurrentCellDirty
                MsgBox("Termine a edição da célula atual e solicite gravação.", MsgBoxStyle.Information, "Movimentação de Estoque")
                FGrade.EditingControl.Focus()
                Return False
            ' A new document needs at least one product in the first row.
            Case Me.Controls("OcorrenciaNr").Text = "" And FGrade.Rows(0).Cells("ProdutoNr").FormattedValue = ""
                MsgBox("Necessário informar pelo menos um Item na Grade de Produtos.", MsgBoxStyle.Information, "Movimentação de Estoque")
                Return False
            ' When VDGrade refuses, focus returns to the grid, re-entering edit mode if needed.
            Case Not (VDGrade(rowIndex - 1))
                FGrade.Focus()

                If FGrade.EditingControl IsNot Nothing Then
                    FGrade.EditingControl.Focus()
                Else
                    FGrade.BeginEdit(True)
                End If

                Return False
        End Select

        Me.Cursor = Cursors.WaitCursor
        SetDataAudit()

        ' Keeps the numeric Mov value read before saving and writes it back after InsertForm, so
        ' the control then holds its integer form.
        Dim iMovSource As Integer = CDec(Me.Controls("Mov").Text)

        ' During the insert, any non-exit movement is written as "1", so the SQL multiplies by +1
        ' or -1.
        If Not Me.Controls("Mov").Text = "-1" Then Me.Controls("Mov").Text = "1"

        Dim oVTupleResultError As (Boolean, String, String) = (False, "", "")

        oVTupleResultError = Me.InsertForm(rowIndex - 1)

        Me.Controls("Mov").Text = iMovSource
        Me.Cursor = Cursors.Default

        If Not oVTupleResultError.Item2 = "" Then MessageBox.Show(oVTupleResultError.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        ' The technical detail is logged only when InsertForm filled the third item, together with
        ' the user message.
        If Not oVTupleResultError.Item3 = "" Then Call DGCodes.AGESaveLog(String.Format("{0} - UPDateForm", Me.Name), oVTupleResultError.Item2, oVTupleResultError.Item3)

        If boCancel Then
            ' On success the form is cleared for the next document.
            If oVTupleResultError.Item1 Then CancelInput()
        End If

        Return oVTupleResultError.Item1

    End Function

    Private Function InsertForm(lastRow As Integer) As (Boolean, String, String)

        Dim result As (EC As Integer, Message As String, eSend As String) = (0, "", "")
        Dim sqlParms As New List(Of SqlParameter)

        ' Builds the counter statement that numbers the document into @OcorrenciaNr and adds its
        ' parameters to sqlParms.
        Dim InsertComprovante As String = DBSQL.Funcs.BulkQueryContadores("@OcorrenciaNr", {"@Empresa", "@DocSerie", "@Doc", "@Contar"}, {0, SerieEstoque, "Estoque", 1}, sqlParms)
        Dim insertIten As String, updateLocal As New StringBuilder

        Dim listTypes() As Type = {GetType(TextBox), GetType(Label), GetType(Galdenix.Check)}
        ' Every control's Tag is parsed as XML, so each control needs a parsable tag. Only
        ' TextBox, Label and the check-box type with a non-empty insert attribute are kept.
        Dim listCtrs = Me.Controls.Cast(Of Control)().Where(Function(c As Control)
                                                                 Dim xTag As XElement = XElement.Parse(c.Tag)
                                                                 Return listTypes.Contains(c.GetType) AndAlso Not String.IsNullOrEmpty(xTag?.Attribute("insert")?.Value)
                                                             End Function)

        ' Header controls marked ".et-" identify the stock row and are used as WHERE keys.
        Dim listEstoque = (From c As Control In listCtrs
                           Where XElement.Parse(c.Tag).Attribute("insert").Value.Contains(".et-"))

        ' Grid columns marked ".et." are written into the stock row; those marked ".et-" below are
        ' further WHERE keys.
        Dim numListETAdd = (From col As DataGridViewColumn In FGrade.Columns.Cast(Of DataGridViewColumn)()
                            Where OGrid.XECol.Attribute(col, "insert").Contains(".et.")
                            Select col.Index).ToList

        Dim numListETSubtract = (From col As DataGridViewColumn In FGrade.Columns.Cast(Of DataGridViewColumn)()
                                 Where OGrid.XECol.Attribute(col, "insert").Contains(".et-")
                                 Select col.Index).ToList

        With updateLocal
            ' Physical stock changes by QtdeMov times Mov, so an exit of 2 lowers it by 2 and an
            ' entry raises it by 2.
            .Append("Update Estoque Set EstoqueFisico=EstoqueFisico+(@QtdeMov*@Mov),")
            .Append(String.Join(",", (From i As Integer In numListETAdd Select $"{OGrid.XECol.AliasIns(FGrade.Columns(i))}=@{FGrade.Columns(i).Name}")))

            .Append($" Where Ano=0 And {String.Join(" And ", (From c As Control In listEstoque Select $"{OForm.XETag.AliasIns(c)}=@{c.Name}"))} And ")
            .Append($"{String.Join(" And ", (From i As Integer In numListETSubtract Select $"{OGrid.XECol.AliasIns(FGrade.Columns(i))}=@{FGrade.Columns(i).Name}"))}")

            Select Case Me.Controls("Mov").Text

                Case "-1"
                    ' On exits the guard leaves the row untouched when stock would go negative, so
                    ' zero rows are affected and the item loop below throws.
                    .AppendLine(" And EstoqueFisico-@QtdeMov>=0")
                Case Else
                    ' On entries, when no stock row matched, a new one is inserted with the
                    ' quantity as its opening physical stock and zero reserved and transferred
                    ' stock.
                    .AppendLine($"{Chr(13)}If @@ROWCOUNT=0 Begin")
                    .Append("Insert Into Estoque(Ano,EstoqueFisico,EstoqueReservado,EstoqueTransf,")
                    .Append($"{String.Join(",", (From c As Control In listEstoque Select $"{OForm.XETag.AliasIns(c)}"))}")
                    .Append($",{String.Join(",", (From i As Integer In numListETSubtract Select $"{OGrid.XECol.AliasIns(FGrade.Columns(i))}"))}")
                    .Append($",{String.Join(",", (From i As Integer In numListETAdd Select $"{OGrid.XECol.AliasIns(FGrade.Columns(i))}"))})")
                    .Append(" Values(0,@QtdeMov*@Mov,0,0,")
                    .Append($"{String.Join(",", (From c As Control In listEstoque Select $"@{c.Name}"))}")
                    .Append($",{String.Join(",", (From i As Integer In numListETSubtract Select $"@{FGrade.Columns(i).Name}"))}")
                    .AppendLine($",{String.Join(",", (From i As Integer In numListETAdd Select $"@{FGrade.Columns(i).Name}"))})")
                    .Append("End")
            End Select

        End With

        ' Header controls marked ".mv.", ".mv-" or ".u-" become the columns and parameters of the
        ' MVEstoque header insert.
        Dim listTopdtDados As List(Of IntPtr) = OForm.Controls.HandlesListControls(listCtrs, "insert", {".mv.", ".mv-", ".u-"})
        DBSQL.Funcs.HandlesParameters(listTopdtDados, sqlParms)

        insertIten = AGEControls.QryInsert("MVEstoque", listTopdtDados)

        Dim insertMov As Text.StringBuilder = New Text.StringBuilder(1024)
        With insertMov
            ' The header is inserted only when the counter statement affected a row. The batch
            ' returns either the new number or a text message as its single value.
            .AppendLine($"{InsertComprovante}")
            .AppendLine("If @@ROWCOUNT>0 Begin")
            .AppendLine($"{insertIten}") 'Sem Chr(13)
            .AppendLine($"Select @OcorrenciaNr as Contador{Chr(13)}end")
            .AppendLine("else Begin Select concat('Não foi possível contar',@Doc) as Contador end")
        End With

        ' Item rows are built from the grid before the transaction opens.
        Call PopdtItens(lastRow)
        Try
            Using adoTransaction As SqlTransaction = SQLConnect.BeginTransaction()
                Try
                    Dim sqlCmd As New SqlCommand With {
                           .CommandText = insertMov.ToString,
                           .Connection = SQLConnect,
                           .Transaction = adoTransaction
                       }

                    Using objCmd As SqlCommand = sqlCmd
                        objCmd.Parameters.AddRange(sqlParms.ToArray)

                        Dim oResult = objCmd.ExecuteScalar
                        ' Clearing detaches the parameters from this command, since an ADO.NET
                        ' parameter cannot belong to two commands at once.
                        objCmd.Parameters.Clear()

                        Select Case True
                            ' A numeric result is the new occurrence number; anything else is the
                            ' counter failure text, raised as a DataException and rolled back.
                            Case IsNumeric(oResult)

                                result.EC = CDec(oResult)
                                Me.Controls("OcorrenciaNr").Text = result.EC
                                Dim fldOcorrenciaNr As String = OForm.XETag.AliasIns(Me.Controls("OcorrenciaNr"))

                                For Each dr As DataRow In dtItens.Rows
                                    ' Each item receives the new document number in the column
                                    ' mapped to the OcorrenciaNr control.
                                    dr(fldOcorrenciaNr) = result.EC
                                Next

                                Using objectBulk As New SqlBulkCopy(SQLConnect, SqlBulkCopyOptions.Default, adoTransaction) With {.DestinationTableName = dtItens.TableName}
                                    For Each column As DataColumn In dtItens.Columns
                                        ' Columns are mapped by identical names, so the item
                                        ' table's columns must exist in the destination table.
                                        objectBulk.ColumnMappings.Add(column.ColumnName, column.ColumnName)
                                    Next

                                    ' The bulk copy joins the same transaction, so a later stock
                                    ' failure also undoes the items.
                                    objectBulk.WriteToServer(dtItens)
                                End Using

                                sqlParms.Clear()
                                ' The stock update reuses the ".et-" header keys plus @Mov,
                                ' rebuilt from scratch after the header parameters.
                                DBSQL.Funcs.HandlesParameters((From X As Control In listEstoque Select X.Handle), sqlParms)
                                sqlParms.Add(New SqlParameter("@Mov", CInt(Me.Controls("Mov").Text)))

                                Dim sqlCmdLC As New SqlCommand With {
                                   .CommandText = updateLocal.ToString,
                                   .Connection = SQLConnect,
                                   .Transaction = adoTransaction
                                }

                                Using objCmdLC As SqlCommand = sqlCmdLC
                                    For Row As Integer = 0 To lastRow
                                        ' Adds this row's ".et." and ".et-" column values to the
                                        ' parameters before they are attached to the command.
                                        OGrid.Funcs.ColsParameters(FGrade.Rows(Row), numListETAdd.Concat(numListETSubtract).ToList, sqlParms)
                                        objCmdLC.Parameters.AddRange(sqlParms.ToArray)
                                        objCmdLC.Parameters.AddWithValue("@QtdeMov", FGrade.Rows(Row).Cells("QtdeMov").Value)

                                        Dim rowsAffected As Integer = objCmdLC.ExecuteNonQuery
                                        ' Parameters are detached after each row so the same
                                        ' objects can be attached again for the next row.
                                        objCmdLC.Parameters.Clear()
                                        ' Zero affected rows, such as an exit blocked by the stock
                                        ' guard, aborts the whole save with the product code in
                                        ' the message.
                                        If rowsAffected = 0 Then
                                            Throw New AGEClass.DataException($"Não foi possível atualizar Estoque de {FGrade.Rows(Row).Cells("Codigo").FormattedValue}")
                                        End If
                                    Next
                                End Using

                            Case Else
                                Throw New AGEClass.DataException(oResult.ToString)
                        End Select

                    End Using

                    ' The commit is reached only when the header, the items and every stock row
                    ' succeeded.
                    adoTransaction.Commit()

                Catch exDtBase As AGEClass.DataException
                    ' Expected failures return their own text to the user and clear the number
                    ' shown on the form.
                    adoTransaction.Rollback()
                    result.EC = 0
                    result.Message = exDtBase.Message
                    Me.Controls("OcorrenciaNr").Text = ""
                Catch ex As Exception
                    adoTransaction.Rollback()
                    result.EC = 0
                    ' Unexpected errors show a generic message; the exception text goes into eSend
                    ' for the log.
                    result.Message = "Não foi possível gravar Estoque"
                    result.eSend = $"{Me.Name}-InsertForm{ Chr(13) }{ ex.Message }"
                    Me.Controls("OcorrenciaNr").Text = ""
                End Try

            End Using
        Catch ex As Exception
            ' This outer catch handles failures outside the inner handler, such as opening the
            ' transaction.
            result.EC = 0
            result.Message = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
            result.eSend = $"{Me.Name}-InsertForm{ Chr(13) }{ ex.Message }"
        End Try

        ' Success is a non-zero document number.
        Return (result.EC <> 0, result.Message, result.eSend)

    End Function

    Private Sub PopdtItens(lastRow As Integer)

        dtItens.Rows.Clear()

        For rowIndex As Integer = 0 To lastRow

            ' The header location and a one-based item number are written into each grid row
            ' before it is copied.
            FGrade.Rows(rowIndex).Cells("LocalNr").Value = CDec(Me.Controls("LocalNr").Text)
            FGrade.Rows(rowIndex).Cells("Item").Value = rowIndex + 1


            Dim drItem As DataRow = dtItens.NewRow

            For Each dcolum As DataColumn In dtItens.Columns
                Select Case dcolum.ColumnName
                    Case "Valor"
                        ' The item value is taken from the row's total cost.
                        drItem(dcolum.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows(rowIndex).Cells("CustoTotal"))

                    Case "Qtde" 'Movimentos de Saída híbridos (SOMA VL NF/SUBTRAI VL Estoque)
                        Dim iOPMov As Integer = CDec(Me.Controls("Mov").Text)
                        drItem(dcolum.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows(rowIndex).Cells("QtdeMov"))
                        ' For example, a QtdeMov of 2 on an exit movement is stored as -2.
                        If iOPMov < 0 Then drItem(dcolum.ColumnName) *= iOPMov

                    Case Else
                        ' All other item columns are read from grid cells of the same name.
                        drItem(dcolum.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows(rowIndex).Cells(dcolum.ColumnName))

                End Select
            Next
            dtItens.Rows.Add(drItem)

        Next
    End Sub

    Private Sub RemoveRow(sender As DataGridViewCheckBoxCell, dgr As DataGridViewRow)
        ' Acts only when the delete box has been ticked.
        If Not sender.Value Then Exit Sub

        Const msgDialog As String = "Confirma a exclusão do Produto?"
        ' "No" is the default button; declining unticks the box and refreshes the editor.
        If MessageBox.Show(msgDialog, Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.No Then
            sender.Value = False
            FGrade.RefreshEdit()
            Exit Sub
        End If

        FGrade.Rows.Remove(dgr)
        ' Removing a row can hide the vertical scrollbar, so the Produto width is recomputed.
        ResetLastCol()
        With FGrade
            Dim iCol As Integer = .CurrentCell.ColumnIndex
            .LeaveCell = True ' Always reset CurrentCell

            ' The current cell is re-selected in the same column on whatever row is now current.
            .CurrentCell = FGrade(iCol, .CurrentRow.Index)
            .CurrentCell.Selected = True
            .Focus()
        End With

    End Sub

    Private Function ShowItens(sender As Galdenix.Button) As Boolean

        ' Every mandatory header field must be filled before item entry starts.
        If ExistNullValue() Then Return False

        Dim dgcolumn As DataGridViewColumn = FGrade.Columns("nLote")

        Dim xRepositorio As New XElement(XElement.Parse(dgcolumn.HeaderCell.Tag))

        Dim nMovSource As Integer = SetMov()

        ' Entry movements set callnfound="true" on the lot lookup, while exits remove it; the
        ' updated XML is written back to the nLote header tag.
        If nMovSource = 0 Then
            xRepositorio.Element("Get").SetAttributeValue("callnfound", "true")
        Else
            If Not xRepositorio.Element("Get").Attribute("callnfound") Is Nothing Then
                xRepositorio.Element("Get").Attribute("callnfound").Remove()
            End If
        End If

        dgcolumn.HeaderCell.Tag = xRepositorio.ToString

        ' Entries read decimal settings from the "edec" attribute, and exits read them from "dec".
        Dim dcf As Integer, sColKey As String = IIf(nMovSource = 0, "edec", "dec")


        Dim listColsMask = (From col As DataGridViewColumn In FGrade.Columns.Cast(Of Object)()
                            Where Not OGrid.XECol.Attribute(col, sColKey) = "")

        Dim listColsKeys = (From col As DataGridViewColumn In listColsMask
                            Select col.Index).ToList

        For Each coKey As Integer In listColsKeys
            Dim oColumn As DataGridViewColumn = FGrade.Columns(coKey)
            Dim aliasColumn As String = OGrid.XECol.Attribute(oColumn, sColKey)
            ' The decimal count comes from drDecimal for the column's alias; for example, 3 gives
            ' the display format "N3" and a decimal attribute of "3".
            dcf = CInt(drDecimal(aliasColumn))
            Dim StringDcf As String = $"N{dcf}"
            OGrid.XECol.SetAttribute(oColumn, "decimal", CStr(dcf))

            FGrade.Columns(coKey).DefaultCellStyle.Format = StringDcf

        Next

        ' Header text boxes placed before the grid in tab order, and the item button, are
        ' disabled, so the header cannot change once item entry begins.
        For Each ControlHeader As System.Windows.Forms.Control In (From c As Control In Me.Controls.Cast(Of Object)()
                                                                    Where c.TabIndex < Me.FGrade.TabIndex)

            If TypeOf ControlHeader Is TextBox Then
                ControlHeader.Enabled = False
            ElseIf TypeOf ControlHeader Is Galdenix.Button And ControlHeader.Name = "cmdItens" Then
                ControlHeader.Enabled = False
            End If
        Next

        FGrade.Enabled = True
        FGrade.LeaveCell = True ' Always reset CurrentCell

        ' Entry starts at the Codigo cell of the first row.
        FGrade.CurrentCell = FGrade(FGrade.Columns("Codigo").Index, 0)

        Return True
    End Function

    Private Sub DG_NewRow(hwnd As IntPtr, e As DataGridViewCellEventArgs)

        Dim sender As MeGrid.Grid = CType(Control.FromHandle(hwnd), MeGrid.Grid)

        ' Editing the last row adds a blank one, keeping the trailing empty row, and re-fits the
        ' Produto column.
        If sender.Rows.Count - 1 = e.RowIndex Then

            sender.Rows.Add(1)
            ResetLastCol()

        End If

    End Sub

    Private Function ReleaseDel(sender As DataGridViewRow) As Boolean
        ' True when the row has no product.
        Return (sender.Cells("ProdutoNr").FormattedValue = "")
    End Function

    Private Function ReleaseCodigo(sender As DataGridViewRow) As Boolean

        Dim ReleaseCodigoCol As Boolean = Not sender.Cells("ProdutoNr").FormattedValue = ""
        ' Scrolls the grid back to its left edge and reports whether the row has a product.
        FGrade.HorizontalScrollingOffset = 0
        Return ReleaseCodigoCol
    End Function

    Private Function ReleaseProduto(sender As DataGridViewRow) As Boolean
        Return Not sender.Cells("ProdutoNr").FormattedValue = ""
    End Function

    Private Function ReleaseQtde(sender As DataGridViewRow) As Boolean

        ' Returns True when the row has no product. It also sets where focus goes after Qtde:
        ' Referencia for rows without a lot or with an existing lot (LoteNovo "0"), and dFab for a
        ' new lot.
        Dim ReleaseQtdeCol As Boolean = sender.Cells("ProdutoNr").FormattedValue = ""

        Select Case sender.Cells("nLote").FormattedValue
            Case ""
                OGrid.XECol.SetAttribute(FGrade.Columns("Qtde"), "focusfound", "Referencia") 'RETORNO: Referencia ou dFab
            Case Else
                If sender.Cells("LoteNovo").FormattedValue = "0" Then
                    OGrid.XECol.SetAttribute(FGrade.Columns("Qtde"), "focusfound", "Referencia") 'RETORNO: Referencia ou dFab
                Else
                    OGrid.XECol.SetAttribute(FGrade.Columns("Qtde"), "focusfound", "dFab") 'RETORNO: Referencia ou dFab
                End If

        End Select

        Return ReleaseQtdeCol
    End Function

    Private Function ReleasedFabdVal(sender As DataGridViewRow) As Boolean

        ' True when the row has no lot or an existing lot, so it is False only for a new lot.
        Dim ReleaseFabdValCol As Boolean = sender.Cells("nLote").FormattedValue = ""

        If Not ReleaseFabdValCol Then ReleaseFabdValCol = sender.Cells("LoteNovo").FormattedValue = "0"


        Return ReleaseFabdValCol
    End Function

    Private Function ReleaseCusto(sender As DataGridViewRow) As Boolean
        Dim ReleaseCustoCol As Boolean = sender.Cells("ProdutoNr").FormattedValue = ""
        ' True when there is no product or the lot is an existing one.
        If Not ReleaseCustoCol Then ReleaseCustoCol = sender.Cells("LoteNovo").FormattedValue = "0"

        Return ReleaseCustoCol
    End Function

    Private Function ExistNullValue() As Boolean
        Dim NullOCtrl As Boolean = False

        Dim listTypes() As String = {"TextBox"}
        ' Picks the text boxes whose tag sets "nullvalue" to "0".
        Dim ListColsKey As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of TextBox), New List(Of Control),
              listTypes, "nullvalue", {"0"}, "[")

        Dim ctrTextEmpty As Control = (From X As Control In ListColsKey
                                 Where X.Text = "").FirstOrDefault

        NullOCtrl = Not (ctrTextEmpty Is Nothing)

        If NullOCtrl Then
            ' The first empty one is reported under its caption and receives focus; the function
            ' then returns True.
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(ctrTextEmpty), MessageBoxButtons.OK, MessageBoxIcon.None)
            AGEControls.SetFocusFound(ctrTextEmpty)

        End If
        Return NullOCtrl
    End Function

    Private Function VDGrade(lastRow As Integer) As Boolean
        ' Todos os dados foram informados o produto está devidamente Bloqueado?
        Dim canWrite As Boolean = True
        Dim Grade As MeGrid.Grid = FGrade

        Dim listColFaV As List(Of String) = {"dVal", "dFab"}.ToList()

        ' Stops at the first problem row, checking rows 0 to lastRow.
        For rowIndex As Integer = 0 To lastRow

            ' Any alert left by CalcLinha or VDCurrentRow blocks saving, and its tooltip text is
            ' shown.
            Dim hasAlert = CBool(Grade.Rows(rowIndex).Cells("Alerta").Value)

            If hasAlert Then

                MessageBox.Show($"Produto { Grade.Rows(rowIndex).Cells("Codigo").FormattedValue } Lote { Grade.Rows(rowIndex).Cells("nLote").FormattedValue }, { Grade.Rows(rowIndex).Cells("Alerta").ToolTipText}", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                canWrite = False
                Exit For
            End If

            Select Case True
                Case (Grade.Rows(rowIndex).Cells("LoteNovo").FormattedValue = "1" And
                Not Grade.Rows(rowIndex).Cells("nLote").FormattedValue = "")

                    ' A new lot with a number needs both manufacture and expiry dates; otherwise
                    ' the cursor moves to the dFab cell of that row.
                    canWrite = listColFaV.All(Function(x) Not Grade.Rows(rowIndex).Cells(x).FormattedValue = "")
                    If canWrite = False Then
                        MessageBox.Show("Necessário informar Fabricação/Validade", $"Produto { Grade.Rows(rowIndex).Cells("Codigo").FormattedValue } Lote { Grade.Rows(rowIndex).Cells("nLote").FormattedValue}", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Grade.CurrentCell = FGrade.Item(Grade.Columns("dFab").Index, rowIndex)
                        Exit For
                    End If
            End Select
        Next
        Return canWrite
    End Function

    Private Sub ResetCell(obGrid As MeGrid.Grid)

        If Not obGrid.CurrentCell Is Nothing Then
            If obGrid.CurrentCell.IsInEditMode Then

                ' EnterLeave is switched off while the edit is discarded and the current cell
                ' moves, so those moves do not run the grid's enter and leave logic.
                obGrid.EnterLeave = False

                obGrid.CancelEdit()
                obGrid.EndEdit()
                obGrid.CurrentCell = obGrid.FirstDisplayedCell

                obGrid.EnterLeave = True

            End If

        End If

    End Sub

    Private Function CheckExitForm() As Control

        If Me.ActiveControl Is Nothing Then Return Nothing

        ' Compares exact types, so controls derived from TextBox fall to the Else case.
        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                'Declaração de Evento!!!!
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated

                ' The text box is returned so CancelInput can reattach its handlers afterwards.
                Return Me.ActiveControl

            Case GetType(DataGridViewTextBoxEditingControl)
                ' An open grid editor is discarded and nothing is returned.
                ResetCell(FGrade)
                Return Nothing

            Case Else

        End Select
        Return Nothing

    End Function

    Private Function MeClose(sender As Galdenix.Button) As Boolean

        Try
            ' Errors while detaching the editor are ignored so the form still closes.
            CheckExitForm()
        Catch ex As Exception

        End Try

        ' Closing raises FormClosed, which clears the menu and releases the form.
        Me.Close()
        Return True
    End Function

End Class
