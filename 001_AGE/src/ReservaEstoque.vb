' Reserves stock lots for a sales order, or removes an existing reservation, working alongside an
' open GestaoVendas form. On load, the "Reservado" check picks the mode. A new order runs
' PopulateProdutos, which fills the product and lot grids from queries, and ReservaLotes then
' splits each item's quantity across matching lots into dgItemLotes. An already reserved order
' runs PopulateReservado, which only displays the saved rows. Saving goes through UPDateForm to
' InsertForm, which writes PedidoReserva and PedidoLote rows, batched Estoque updates and the
' order flag in one transaction; DeleteForm reverses the same steps. The data tables and the three
' grids are shared state, kept in step by the Show methods and the RowEnter handlers.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text
Imports AGEClass
Imports DBSQL
Imports ETL
Imports Galdenix
Imports MeGrid
Imports OForm
Imports OGrid

Public Class ReservaEstoque

    Private drAcesso As DataRow
    Private clsAcesso As New Acessocls()
    Private dgProdutos As Grid
    Private dgItemLotes As Grid
    Private dgLotes As Grid
    ''' <summary>
    ''' Item rows loaded by the GetItens or GetItensRes query. Its schema is built once from the
    ''' dgProdutos columns in InitGrade, and ReservarQtde adds to its Reserva column by grid row
    ''' index.
    ''' </summary>
    Private dtProdutos As New DataTable
    ''' <summary>
    ''' Item-lot slices, either loaded by GetLotesRes or built by ProdutosAddRow, one row per part
    ''' of an item reserved from one lot; InsertForm and DeleteForm turn each row into Estoque
    ''' updates.
    ''' </summary>
    Private dtItemLotes As New DataTable
    ''' <summary>
    ''' Stock per lot from GetLotes. ReservarQtde raises its Reserva column, so items processed
    ''' later see less free stock in the same lot.
    ''' </summary>
    Private dtLotes As New DataTable
    ''' <summary>
    ''' Rows for the PedidoLote table. The table name is the SqlBulkCopy destination, which is why
    ''' PopdtPVLote sets it again after replacing the table.
    ''' </summary>
    Private dtPVLotes As New DataTable("PedidoLote")
    ''' <summary>
    ''' Rows for the PedidoReserva table; as with dtPVLotes, the table name doubles as the bulk copy
    ''' destination.
    ''' </summary>
    Private dtItens As New DataTable("PedidoReserva")

    ''' <summary>
    ''' F10 and F11 are consumed here and routed to TeclasAcao. Alt+F4 is matched as the exact
    ''' combined key value and closes the form through MeClose. Every other key falls through to the
    ''' base handler.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If True Then
            Select Case keyData
                Case Keys.F10, Keys.F11 : TeclasAcao(keyData) : Return True
            End Select
        End If

        If True Then
            Select Case keyData
                Case Keys.F4 Or Keys.Alt
                    MeClose(CType(Controls("MeClose"), Galdenix.Button)) : Return True
            End Select
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Only F11 has an action: with a debugger attached, it creates an ETL.Programador form and
    ''' writes this form's name twice, comma-separated, into its DDE control. F10 reaches this
    ''' method but matches no case.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)

        Select Case Tecla
            Case Keys.F11

                If System.Diagnostics.Debugger.IsAttached Then
                    Dim f = New ETL.Programador
                    f.Controls("DDE").Text = Name & "," & Name & ","
                End If

        End Select

    End Sub

    Private Sub ReservaEstoque_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Publishes this window's handle in the MDI parent's DDE control each time the form is
        ' activated. It then enables the save and delete buttons from the flags that Load chose.
        AGEMDI.DDE.Text = CInt(Handle)

        MenuBotoes(clsAcesso.Gravar, 0, 0, clsAcesso.Excluir, 0, 0)
    End Sub

    Private Sub ReservaEstoque_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Each check closes the form on failure, and the next runs only if the previous one
        ' passed. SetComps, which finds the grids, therefore succeeds before any population
        ' starts.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()

        ElseIf Not OForm.Funcs.XESeletor(Me.Controls, Name.ToString) Then
            Me.Close()

        ElseIf Not SetComps() Then
            Me.Close()
        Else

            ' The open GestaoVendas form is found by name and called through
            ' InvokeSetControlsReserva before the Reservado check below is read.
            Dim OFo = CType((From x As Form In Application.OpenForms
                             Where x.Name = GestaoVendas.Name
                             Select x).FirstOrDefault(), GestaoVendas)

            OFo.InvokeSetControlsReserva()

            ' An already reserved order is only displayed and can only be deleted (Gravar 0,
            ' Excluir 1). Otherwise lots are computed and only saving is allowed. The flags take
            ' effect when Activated calls MenuBotoes.
            If CType(Me.Controls("Dialog").Controls("Reservado"), Check).Checked Then
                PopulateReservado()

                clsAcesso.Gravar = 0
                clsAcesso.Excluir = 1

            Else
                PopulateProdutos()

                clsAcesso.Gravar = 1
                clsAcesso.Excluir = 0
            End If

        End If

    End Sub

    ''' <summary>
    ''' Keeps the lower grids in step with the selected product. The header shows its code and name,
    ''' dgItemLotes shows only rows with the same whole item number, and dgLotes shows only lots of
    ''' the same product and location.
    ''' </summary>
    Private Sub dgProdutos_RowEnter(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex > -1 Then
            Dim frm = Me.Controls("Produtos").Controls("rdpProdutos")

            frm.Controls("DisplayProduto").Text = dgProdutos.Rows(e.RowIndex).Cells("Codigo").FormattedValue & " - " & dgProdutos.Rows(e.RowIndex).Cells("Produto").FormattedValue

            frm = Nothing

            ' After ReservarQtde, Item holds fractional values such as 1.02. The Integer
            ' conversion here and CInt in the query both turn 1.01 and 1.02 into 1, so every slice
            ' of item 1 matches.
            Dim vItem As Integer = dgProdutos.Rows(e.RowIndex).Cells("Item").Value

            Dim ListItemLotes = (From row As DataGridViewRow In dgItemLotes.Rows
                                 Where CInt(row.Cells("Item").Value) = vItem).ToList

            ' Rows are hidden rather than removed, so the grid still holds every slice when
            ' PopdtItens reads all its rows at save time.
            For Each row As DataGridViewRow In dgItemLotes.Rows
                row.Visible = ListItemLotes.Contains(row)
            Next

            Dim vProduto As Decimal = dgProdutos.Rows(e.RowIndex).Cells("ProdutoNr").Value
            Dim vLocal As Decimal = dgProdutos.Rows(e.RowIndex).Cells("LocalNr").Value

            Dim ListLotes = (From row As DataGridViewRow In dgLotes.Rows
                             Where row.Cells("ProdutoNr").Value = vProduto And row.Cells("LocalNr").Value = vLocal).ToList

            For Each row As DataGridViewRow In dgLotes.Rows
                row.Visible = ListLotes.Contains(row)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Selects in dgLotes the lot that the chosen item-lot row came from, matched on sale order,
    ''' location, product and lot text. With no match, the first lot row is selected, so dgLotes
    ''' must have rows whenever this handler runs.
    ''' </summary>
    Private Sub dgItemLotes_RowEnter(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex > -1 Then
            Dim vVenda As Decimal = dgItemLotes.Rows(e.RowIndex).Cells("PVendaNr").Value
            Dim vLocal As Decimal = dgItemLotes.Rows(e.RowIndex).Cells("LocalNr").Value
            Dim vProduto As Decimal = dgItemLotes.Rows(e.RowIndex).Cells("ProdutoNr").Value
            Dim vLote As String = dgItemLotes.Rows(e.RowIndex).Cells("nLote").FormattedValue

            Dim dgr = (From row As DataGridViewRow In dgLotes.Rows
                       Where row.Cells("PVendaNr").Value = vVenda And row.Cells("LocalNr").Value = vLocal And
                             row.Cells("ProdutoNr").Value = vProduto And row.Cells("nLote").FormattedValue = vLote).FirstOrDefault()

            dgLotes.ClearSelection()

            If dgr IsNot Nothing Then
                dgr.Selected = True
            Else
                dgLotes.Rows(0).Selected = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Empties all three grids, with EnterLeave switched off during the clear, then calls
    ''' ext.LoadMoment. It returns True in every case; UPDateForm calls it after a successful save.
    ''' </summary>
    Private Function CancelInput(Optional boFocus As Boolean = True) As Boolean
        dgProdutos.EnterLeave = False : dgProdutos.Rows.Clear()
        dgItemLotes.EnterLeave = False : dgItemLotes.Rows.Clear()
        dgLotes.EnterLeave = False : dgLotes.Rows.Clear()
        ext.LoadMoment(Me, True)

        Return True
    End Function

    ''' <summary>
    ''' Narrows the last frozen column by the width of the grid's vertical scroll bar while that bar
    ''' is shown. Convert.ToInt32 turns Visible into 1 or 0, so a 17-pixel bar removes 17 pixels and
    ''' a hidden bar removes 0.
    ''' </summary>
    Private Sub ResizeGridColumn(obGrid As Grid)
        Dim col = (From col1 As DataGridViewColumn In obGrid.Columns
                   Where col1.Frozen).LastOrDefault()

        If col IsNot Nothing Then
            Dim Scroll = (From scr As VScrollBar In obGrid.Controls.OfType(Of VScrollBar)()).SingleOrDefault()
            Dim width = Scroll.Width * Convert.ToInt32(Scroll.Visible)

            With col
                .Width -= width
            End With

        End If

    End Sub

    ''' <summary>
    ''' Lays out the three grids from their stored layouts, freezes the key column and lets the last
    ''' visible column fill the width. The dtProdutos and dtItemLotes schemas are derived from the
    ''' grid columns only on the first call, so their column names equal the grid column names,
    ''' which the Show methods rely on.
    ''' </summary>
    Private Sub InitGrade()
        With dgProdutos
            .EnterLeave = False

            OGrid.Funcs.XERowColumns(dgProdutos, "GRReservaProdutos", 1, 0)

            .Columns("Codigo").Frozen = True

            Dim LastCol = .VisibleColumns.Last()

            LastCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            .EnterLeave = True

        End With

        If dtProdutos.Columns.Count = 0 Then
            dtProdutos = OGrid.Funcs.ColsCreateTable(dgProdutos.Columns.OfType(Of DataGridViewColumn), False)
        End If

        With dgItemLotes
            .EnterLeave = False

            OGrid.Funcs.XERowColumns(dgItemLotes, "GRReservaItemLotes", 1, 0)

            .Columns("Codigo").Frozen = True

            Dim LastCol = .VisibleColumns.Last()

            LastCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            .EnterLeave = True

        End With

        If dtItemLotes.Columns.Count = 0 Then
            dtItemLotes = OGrid.Funcs.ColsCreateTable(dgItemLotes.Columns.OfType(Of DataGridViewColumn), False)
        End If

        With dgLotes
            .EnterLeave = False

            OGrid.Funcs.XERowColumns(dgLotes, "GRReservaLotes", 1, 0)

            .Columns("nLote").Frozen = True

            Dim LastCol = .VisibleColumns.Last()

            LastCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        End With

    End Sub

    ''' <summary>
    ''' Loads the order's items, shows them and loads the stock lots; only if lots exist does it
    ''' distribute reservations with ReservaLotes. It returns False when the query text is empty, no
    ''' items come back or no lots come back.
    ''' </summary>
    Private Function PopulateProdutos() As Boolean
        dgProdutos.EnterLeave = False
        dgItemLotes.EnterLeave = False
        dgItemLotes.EnterLeave = False
        dgProdutos.Rows.Clear()
        dgItemLotes.Rows.Clear()
        dgLotes.Rows.Clear()

        Dim boPopulate = False

        Dim strQuery As String() = GetQuery(Me.Name, "ReservaEstoque", "GetItens")

        ' GetQuery returns the SQL text in element 0 and a comma-separated list of parameter names
        ' in element 1. Empty text skips loading altogether.
        If strQuery(0) <> "" Then
            dtProdutos.Rows.Clear()
            dtItemLotes.Rows.Clear()

            Dim lstParams = StringToParameters(strQuery(1))

            Using da As New SqlDataAdapter(strQuery(0), SQLConnect)
                da.SelectCommand.Parameters.AddRange(lstParams.ToArray)
                da.Fill(dtProdutos)
            End Using

            If dtProdutos.Rows.Count > 0 Then
                ShowProdutos()

                ' PopulateLotes also refreshes the stock timestamp header and fills dgLotes.
                boPopulate = PopulateLotes

                If boPopulate Then
                    ReservaLotes()

                    ' Runs the row filter again now that ReservaLotes has added slices to
                    ' dgItemLotes.
                    dgProdutos_RowEnter(dgProdutos, New DataGridViewCellEventArgs(0, dgProdutos.CurrentCell.RowIndex))
                End If

            End If

        End If

        Return boPopulate
    End Function

    ''' <summary>
    ''' Shows a saved reservation: items come from GetItensRes and their lot slices from
    ''' GetLotesRes, using the same parameters. The Lotes panel is hidden and dgLotes is never
    ''' filled in this mode, so the dgItemLotes RowEnter handler, which depends on dgLotes rows, is
    ''' detached before rows are added.
    ''' </summary>
    Private Function PopulateReservado() As Boolean
        dgProdutos.EnterLeave = False
        dgItemLotes.EnterLeave = False
        dgItemLotes.EnterLeave = False
        dgProdutos.Rows.Clear()
        dgItemLotes.Rows.Clear()
        dgLotes.Rows.Clear()

        With Controls("Lotes")
            .Visible = False
        End With

        RemoveHandler dgItemLotes.RowEnter, AddressOf dgItemLotes_RowEnter

        Dim boPopulate = False

        Dim strQuery As String() = GetQuery(Me.Name, "ReservaEstoque", "GetItensRes")

        If strQuery(0) <> "" Then
            dtProdutos.Rows.Clear()
            dtItemLotes.Rows.Clear()

            Dim lstParams = StringToParameters(strQuery(1))

            Using da As New SqlDataAdapter(strQuery(0), SQLConnect)
                da.SelectCommand.Parameters.AddRange(lstParams.ToArray)
                da.Fill(dtProdutos)
                ' Clearing the collection releases the parameters so lstParams can be added to the
                ' second command, because an SqlParameter cannot belong to two collections at
                ' once.
                da.SelectCommand.Parameters.Clear()
            End Using

            If dtProdutos.Rows.Count > 0 Then
                ShowProdutos()

                strQuery = GetQuery(Me.Name, "ReservaEstoque", "GetLotesRes")

                Using da As New SqlDataAdapter(strQuery(0), SQLConnect)
                    da.SelectCommand.Parameters.AddRange(lstParams.ToArray)
                    da.Fill(dtItemLotes)
                    da.SelectCommand.Parameters.Clear()
                End Using

                ' Success here depends on lot slices being found, not just items.
                boPopulate = dtItemLotes.Rows.Count > 0

                If boPopulate Then
                    ShowItemLotes()

                    dgProdutos_RowEnter(dgProdutos, New DataGridViewCellEventArgs(0, dgProdutos.CurrentCell.RowIndex))
                End If

            End If

        End If

        Return boPopulate
    End Function

    ''' <summary>
    ''' Copies dtProdutos into dgProdutos cell by cell, matching by column name, so every query
    ''' column must exist as a grid column. It then sorts by Item, adjusts the frozen column, places
    ''' the cursor on row 0 and calls dgProdutos_RowEnter directly for that row.
    ''' </summary>
    Private Sub ShowProdutos()
        Dim Rows = dtProdutos.Rows
        Dim Cols = dtProdutos.Columns
        Dim dgRows = dgProdutos.Rows

        Dim iRows As Integer = Rows.Count
        Dim iRowsGrid As Integer = dgProdutos.Rows.Count
        Dim row As Integer = 0

        dgProdutos.Rows.Clear()
        ' Rows.Add with a count creates that many empty rows, which the loop below fills in table
        ' order.
        dgProdutos.Rows.Add(iRows)

        For Each dtr As DataRow In Rows
            For Each col As DataColumn In Cols
                dgRows(row).Cells(col.ColumnName).Value = dtr(col)
            Next

            ' A row whose Item has a fractional part is a continuation slice. Painting Uso, Codigo
            ' and Local in the background colour hides the repeated values while leaving them in
            ' the cells.
            If dtr("Item") - CInt(dtr("Item")) > 0 Then
                For Each col In {"Uso", "Codigo", "Local"}
                    dgRows(row).Cells(col).Style.ForeColor = dgProdutos.RowsDefaultCellStyle.BackColor
                Next

            End If

            row += 1
        Next

        dgProdutos.Sort(dgProdutos.Columns("Item"), ListSortDirection.Ascending)

        ResizeGridColumn(dgProdutos)
        dgProdutos.Enabled = True
        dgProdutos.LeaveCell = True

        dgProdutos.CurrentCell = dgProdutos(dgProdutos.Columns("Codigo").Index, 0)

        dgProdutos_RowEnter(dgProdutos, New DataGridViewCellEventArgs(0, dgProdutos.CurrentCell.RowIndex))

    End Sub

    ''' <summary>
    ''' Performs the same name-matched cell copy as ShowProdutos for dtItemLotes, then sorts by Item
    ''' so each slice sits under its whole item number.
    ''' </summary>
    Private Sub ShowItemLotes()
        Dim Rows = dtItemLotes.Rows
        Dim Cols = dtItemLotes.Columns
        Dim dgRows = dgItemLotes.Rows

        Dim iRows As Integer = Rows.Count
        Dim row As Integer = 0

        dgItemLotes.Rows.Clear()
        dgItemLotes.Rows.Add(iRows)

        For Each dtr As DataRow In Rows
            For Each col As DataColumn In Cols
                dgRows(row).Cells(col.ColumnName).Value = dtr(col)
            Next

            ' Continuation slices above the threshold hide Uso, Codigo and Local in the same way
            ' as in ShowProdutos.
            If dtr("Item") - CInt(dtr("Item")) > 0.01 Then
                For Each col In {"Uso", "Codigo", "Local"}
                    dgRows(row).Cells(col).Style.ForeColor = dgItemLotes.RowsDefaultCellStyle.BackColor
                Next

            End If

            row += 1
        Next

        dgItemLotes.Sort(dgItemLotes.Columns("Item"), ListSortDirection.Ascending)

        dgItemLotes.Enabled = True

    End Sub

    ''' <summary>
    ''' Stamps the lots header with the current date and time, reloads dtLotes with the GetLotes
    ''' query and shows it. It returns True only when at least one lot row came back.
    ''' </summary>
    Private Function PopulateLotes() As Boolean
        dgLotes.EnterLeave = False
        dgLotes.Rows.Clear()

        With Controls("Lotes").Controls("HeaderLotes")
            .Controls("DisplayLote").Text = $"Posição de Estoque { Now.ToLongDateString } - { Now.ToLongTimeString }"
        End With

        Dim strQuery As String() = GetQuery(Me.Name, "ReservaEstoque", "GetLotes")

        If strQuery(0) <> "" Then
            dtLotes.Rows.Clear()
            Dim lstParams = StringToParameters(strQuery(1))

            Using da As New SqlDataAdapter(strQuery(0), SQLConnect)
                da.SelectCommand.Parameters.AddRange(lstParams.ToArray)
                da.Fill(dtLotes)
            End Using

            If dtLotes.Rows.Count > 0 Then
                ShowLotes()

                Return True
            Else
                Return False
            End If

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Appends the dtLotes rows to dgLotes without clearing the grid, then puts the cursor on the
    ''' nLote cell of row 0, so the grid must end up with at least one row.
    ''' </summary>
    Private Sub ShowLotes()
        Dim Rows = dtLotes.Rows
        Dim Cols = dtLotes.Columns
        Dim dgRows = dgLotes.Rows

        Dim iRows As Integer = Rows.Count
        Dim iRowsGrid As Integer = dgLotes.Rows.Count
        Dim row As Integer = 0

        dgLotes.Rows.Add(iRows)

        For Each dtr As DataRow In Rows
            For Each col As DataColumn In Cols
                dgRows(row).Cells(col.ColumnName).Value = dtr(col)
            Next

            row += 1
        Next

        dgLotes.Enabled = True

        dgLotes.CurrentCell = dgLotes(dgLotes.Columns("nLote").Index, 0)

    End Sub

    ''' <summary>
    ''' For each product row, walks dtLotes in order and lets ReservarQtde take stock from each lot
    ''' until the item is covered, which ReservarQtde signals by returning False. The three cases
    ''' differ only in how many keys they compare; each calls ReservarQtde the same way, so any lot
    ''' with the same product and location qualifies. A row left short of its Qtde then gets the
    ''' 'Reserva' alert, which VDGrade uses to block saving.
    ''' </summary>
    Private Function ReservaLotes() As Boolean
        For Each dgr As DataGridViewRow In dgProdutos.Rows
            Dim boContinue = True


            For Each drl As DataRow In dtLotes.Rows
                Select Case True
                    Case drl("ProdutoNr") = dgr.Cells("ProdutoNr").Value And
                         drl("LocalNr") = dgr.Cells("LocalNr").Value And
                         drl("PVendaNr") = dgr.Cells("PVendaNr").Value And
                         drl("nLote") = dgr.Cells("nLote").Value
                        boContinue = ReservarQtde(dgr, drl)
                    Case drl("ProdutoNr") = dgr.Cells("ProdutoNr").Value And
                         drl("LocalNr") = dgr.Cells("LocalNr").Value And
                         drl("PVendaNr") = dgr.Cells("PVendaNr").Value
                        boContinue = ReservarQtde(dgr, drl)
                    Case drl("ProdutoNr") = dgr.Cells("ProdutoNr").Value And
                         drl("LocalNr") = dgr.Cells("LocalNr").Value
                        boContinue = ReservarQtde(dgr, drl)
                End Select

                If Not boContinue Then Exit For

            Next

            ' Example: Qtde 10 with only 7 reserved raises the alert, while 10 of 10 clears it.
            If dgr.Cells("Qtde").Value > dgr.Cells("Reserva").Value Then
                dgr.Cells("Alerta").Value = True
                AlertAddToolTip(dgr.Cells("Alerta"), "Reserva", "Reserva Insuficiente")

            Else
                RemoveAlerta(dgr.Cells("Alerta"), "Reserva")

            End If

        Next

        ' Redraws the lower grids so they show the slices just created and the updated lot
        ' reserves.
        ShowItemLotes()
        ShowLotes()

        Return True
    End Function

    ''' <summary>
    ''' Reserves as much of one lot as the product row still needs. Disponivel is what the item
    ''' still lacks, and Estoque is what the lot has left after earlier reservations. It returns
    ''' False to stop scanning lots once the item is fully covered, and True to try the next lot.
    ''' </summary>
    Private Function ReservarQtde(dgr As DataGridViewRow, dr As DataRow) As Boolean
        Dim Linha = CDec(dgr.Cells("Item").Value)
        Dim QtdeProduto = CDec(dgr.Cells("Qtde").Value)
        Dim Disponivel = CDec(QtdeProduto - dgr.Cells("Reserva").Value)
        Dim Estoque = CDec(dr("EstoqueDisp") - dr("Reserva"))
        Dim Antes = CDec(dgr.Cells("Reserva").Value)

        ' Example: Qtde 10, Reserva 0, and a lot with EstoqueDisp 6 and Reserva 0. Estoque 6 is at
        ' most Disponivel 10, so a slice of 6 is added and True is returned. A next lot with 8
        ' free gives Disponivel 4, a slice of 4 and a return of False, leaving Reserva at 10.
        Select Case True
            Case dgr.Cells("Qtde").Value = dgr.Cells("Reserva").Value
                Return False
            Case Disponivel > 0
                Select Case True
                    Case Estoque = 0
                        Return True
                    Case Estoque <= Disponivel
                        ' The cell is set to just this slice before ProdutosAddRow copies the row,
                        ' so the new item-lot row carries the slice amount and the new fractional
                        ' Item. The assignment after the copy restores the running total.
                        dgr.Cells("Reserva").Value = Estoque
                        dtProdutos.Rows(dgr.Index)("Reserva") += Estoque
                        dr("Reserva") += Estoque
                        ' Each slice raises the item number by 0.01, giving 1.01, 1.02 and so on.
                        ' PopdtPVLote later regroups these values with Math.Floor.
                        Linha += 0.01
                        dgr.Cells("Item").Value = Linha
                        ProdutosAddRow(dgr, dr)

                        dgr.Cells("Reserva").Value = Antes + Estoque

                    Case Else
                        dgr.Cells("Reserva").Value = Disponivel
                        dtProdutos.Rows(dgr.Index)("Reserva") += Disponivel
                        dr("Reserva") += Disponivel
                        Linha += 0.01
                        dgr.Cells("Item").Value = Linha
                        ProdutosAddRow(dgr, dr)

                        dgr.Cells("Reserva").Value = Antes + Disponivel

                        ' The lot covered the rest of the item, so no further lots are needed.
                        Return False
                End Select

                Return True
            Case Else
                Return True
        End Select

    End Function

    ''' <summary>
    ''' Builds one dtItemLotes row from the product grid row's current cell values, one for each
    ''' dtItemLotes column, so dgProdutos must have a cell of each of those names. It then
    ''' overwrites the lot fields with the source lot's order number, lot number, dates and cost,
    ''' and leaves Qtde empty.
    ''' </summary>
    Private Sub ProdutosAddRow(drp As DataGridViewRow, drLote As DataRow)
        Dim dri As DataRow = dtItemLotes.NewRow()

        For Each c As DataColumn In dtItemLotes.Columns
            dri(c.ColumnName) = drp.Cells(c.ColumnName).Value
        Next

        ' Lote
        dri("PVendaNr") = drLote("PVendaNr")
        dri("nLote") = drLote("nLote")
        dri("dFab") = drLote("dFab")
        dri("dVal") = drLote("dVal")
        dri("Qtde") = DBNull.Value
        dri("PrecoCusto") = drLote("PrecoCusto")

        dtItemLotes.Rows.Add(dri)

    End Sub

    ''' <summary>
    ''' The tooltip holds one message per CR-separated line. This removes every line starting with
    ''' startItem, rejoins the rest and sets the check cell to True only if a message remains, so
    ''' other alerts keep the cell marked.
    ''' </summary>
    Private Sub RemoveAlerta(cell As DataGridViewCell, startItem As String)
        Dim Lista = cell.ToolTipText.Split(Chr(13)).ToList

        For item = Lista.Count - 1 To 0 Step -1
            If Lista(item).StartsWith(startItem) Then
                Lista.RemoveAt(item)
            End If
        Next

        cell.ToolTipText = String.Join(Chr(13), Lista).Trim(Chr(13))

        cell.Value = CBool(cell.ToolTipText <> "")

    End Sub

    ''' <summary>
    ''' Adds toolMsg as a new line unless a line with the same prefix already exists. The trim drops
    ''' the leading CR when the tooltip was empty, so an empty tooltip becomes 'Reserva
    ''' Insuficiente' rather than a blank first line. The cell value is left for the caller to set.
    ''' </summary>
    Private Sub AlertAddToolTip(cell As DataGridViewCell, startItem As String, toolMsg As String)
        Dim Lista = cell.ToolTipText.Split(Chr(13)).ToList

        For item = Lista.Count - 1 To 0 Step -1
            If Lista(item).StartsWith(startItem) Then
                Exit Sub
            End If
        Next

        cell.ToolTipText += $"{Chr(13)}{toolMsg}"
        cell.ToolTipText = cell.ToolTipText.Trim(Chr(13))

    End Sub

    Private Function StringToParameters(Qry As String) As List(Of SqlParameter)
        Dim Controls As New List(Of IntPtr)
        Dim Fields = Qry.Split(CChar(","))

        For Each qfield As String In Fields
            Dim Ctrl = FindControlByName(Me, qfield)

            If Ctrl <> IntPtr.Zero Then
                Controls.Add(Ctrl)

                ' Removes the matched name from the leftover list, so it does not also receive a
                ' DBNull parameter.
                Fields = Fields.Where(Function(w) w IsNot qfield).ToArray
            End If

        Next

        StringToParameters = New List(Of SqlParameter)

        DBSQL.Funcs.HandlesParameters(Controls, StringToParameters)

        For Each qfield As String In Fields
            StringToParameters.Add(New SqlParameter($"@{qfield}", DBNull.Value))
        Next

    End Function

    ''' <summary>
    ''' Entry point for saving. It refuses while a dgItemLotes cell is mid-edit or while any product
    ''' has an alert, then stamps the user and time and runs InsertForm. The user message from
    ''' InsertForm is shown, and the technical detail is logged when present. On success,
    ''' GestaoVendas is told to refresh as reserved and this form closes.
    ''' </summary>
    Private Function UPDateForm(Optional boCancel As Boolean = True) As Boolean

        Select Case True
            Case dgItemLotes.IsCurrentCellDirty
                MessageBox.Show("Termine a edição da célula atual e solicite gravação.", Me.Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Information)

                Return False
            Case Not VDGrade()
                dgProdutos.Focus() : Return False
        End Select

        Cursor = Cursors.WaitCursor

        SetUSer()

        Dim Lista = (False, "", "")

        Lista = InsertForm()

        Cursor = Cursors.Default

        If Lista.Item2 <> "" Then
            MessageBox.Show(Lista.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If

        If Lista.Item3 <> "" Then
            AGESaveLog($"{Name} - UPDateForm", Lista.Item2, Lista.Item3)
        End If

        If boCancel Then
            If Lista.Item1 Then
                CancelInput()
            End If

        End If

        If Lista.Item1 Then
            Dim OFo = CType((From x As Form In Application.OpenForms
                             Where x.Name = GestaoVendas.Name
                             Select x).FirstOrDefault(), GestaoVendas)

            OFo.InvokePopReservado(True)
            Me.Close()
        End If

        Return Lista.Item1

    End Function

    ''' <summary>
    ''' Writes the reservation in one transaction: PedidoReserva rows from dgItemLotes, PedidoLote
    ''' totals per item and lot, the stock reserve increments, then the order's Reservado flag. It
    ''' returns (success, message for the user, detail for the log).
    ''' </summary>
    Private Function InsertForm() As (Boolean, String, String)
        Dim MsgBox = (0, "", "")
        Dim Lista_Parameter As New List(Of SqlParameter)

        Dim qTypes = {"TextBox", "Label", "Check"}
        ' Chunk is the set of TextBox, Label and Check controls selected by XETag.ControlsEntry
        ' through their 'insert' tag. HandlesListControls narrows it by the '.pv-', '.pv+' and
        ' '.u+' markers to the controls that become parameters of the PedidoVenda update.
        Dim Chunk = XETag.ControlsEntry(Me.Controls.OfType(Of Control),
                                        New List(Of Control), qTypes, "insert", {""}, "<>")

        'Achando os pâmetros do Controles da Dialog
        Dim objList As List(Of IntPtr) = HandlesListControls(Chunk, "insert", {".pv-", ".pv+", ".u+"})

        DBSQL.Funcs.HandlesParameters(objList, Lista_Parameter)

        objList.Clear()

        ' dtItens must be filled before PopdtPVLote, which groups its rows.
        PopdtItens()

        PopdtPVLote(Chunk)

        Dim Commands As New List(Of Tuple(Of String, Integer, SqlParameter()))
        Dim PVenda As Integer = CType(Me.Controls("Dialog").Controls("PVendaNr").Text, Decimal)
        Dim Strg As New StringBuilder()
        Dim RowParams As New List(Of SqlParameter)
        Dim CountStrg As Integer = 0
        Dim CountRows As Integer = 0

        ' The SQL text is built under CultureBD so that the interpolated order number follows the
        ' database culture; the user culture is restored before execution.
        CultureInfo.CurrentCulture = CultureBD

        ' Each item-lot row's parameters are suffixed with its position n in the current batch,
        ' which keeps the names unique within one command.
        For Each dr As DataRow In dtItemLotes.Rows
            Dim n = CountStrg

            RowParams.Add(New SqlParameter($"@Reserva{n}", dr("Reserva")))
            RowParams.Add(New SqlParameter($"@ProdutoNr{n}", dr("ProdutoNr")))
            RowParams.Add(New SqlParameter($"@LocalNr{n}", dr("LocalNr")))
            RowParams.Add(New SqlParameter($"@nLote{n}", dr("nLote")))

            ' A lot from this order's own stock needs a single guarded update that raises
            ' EstoqueReservado only while physical stock still covers it. When the stock is short,
            ' the WHERE clause fails and 0 rows are affected.
            If dr("PVendaNr") = PVenda Then
                Strg.Append($"Update Estoque Set EstoqueReservado=EstoqueReservado+@Reserva{n} where PVendaNr={PVenda}")
                Strg.Append($" And ProdutoNr=@ProdutoNr{n} And LocalNr=@LocalNr{n} And nLote=@nLote{n}")
                Strg.Append($" And EstoqueFisico-EstoqueReservado-@Reserva{n}>=0;")

                CountRows += 1

            Else
                ' A lot from another PVendaNr is handled in two parts. First, the reservation is
                ' added to this order's Estoque row, or a new row is inserted with zero physical
                ' stock and EstoqueTransf set to minus the amount. Second, the source lot's
                ' reserve is raised under the same stock guard. Each part affects one row, hence a
                ' count of 2.
                RowParams.Add(New SqlParameter($"@PVendaNr{n}", dr("PVendaNr")))
                RowParams.Add(New SqlParameter($"@PrecoCusto{n}", dr("PrecoCusto")))

                Strg.Append($"Update Estoque Set EstoqueReservado=EstoqueReservado+@Reserva{n}")
                Strg.AppendLine($" Where PVendaNr={PVenda} And ProdutoNr=@ProdutoNr{n} And LocalNr=@LocalNr{n} And nLote=@nLote{n}")
                Strg.AppendLine($"if @@ROWCOUNT=0 Begin")

                Strg.AppendLine($"Insert Into Estoque (PVendaNr,Ano,ProdutoNr,EstoqueFisico,PrecoCusto,LocalNr,EstoqueReservado,EstoqueTransf,nLote,dFab,dVal)")

                Strg.Append($" Values({PVenda},0,@ProdutoNr{n},0,@PrecoCusto{n},@LocalNr{n},@Reserva{n},@Reserva{n}*-1")

                ' Lots with an empty number are inserted with NULL manufacturing and expiry dates.
                If dr("nLote") = "" Then
                    Strg.AppendLine($",@nLote{n},Null,Null)")
                Else
                    RowParams.Add(New SqlParameter($"@dFab{n}", dr("dFab")))
                    RowParams.Add(New SqlParameter($"@dVal{n}", dr("dVal")))

                    Strg.AppendLine($",@nLote{n},@dFab{n},@dVal{n})")
                End If

                Strg.AppendLine($"end")

                Strg.Append($"Update Estoque Set EstoqueReservado=EstoqueReservado+@Reserva{n}")
                Strg.Append($" Where PVendaNr=@PVendaNr{n} And ProdutoNr=@ProdutoNr{n} And LocalNr=@LocalNr{n} And nLote=@nLote{n}")
                Strg.AppendLine($" And EstoqueFisico-EstoqueReservado-@Reserva{n}>=0;")

                CountRows += 2

            End If

            CountStrg += 1

            ' A batch closes after 26 rows, and its expected count is the sum over its rows.
            ' Example: one own-stock row and two transferred rows expect 1 + 2 + 2 = 5 affected
            ' rows.
            If CountStrg > 25 Then
                Dim Command = New Tuple(Of String, Integer, SqlParameter())(Strg.ToString(), CountRows, RowParams.ToArray)

                Commands.Add(Command)

                Strg.Clear()
                RowParams.Clear()
                CountStrg = 0
                CountRows = 0

            End If

        Next

        ' Flushes the last partial batch.
        If CountStrg > 0 Then
            Dim Command = New Tuple(Of String, Integer, SqlParameter())(Strg.ToString(), CountRows, RowParams.ToArray)

            Commands.Add(Command)

            Strg.Clear()
            RowParams.Clear()
            CountStrg = 0
            CountRows = 0

        End If

        CultureInfo.CurrentCulture = CultureUser

        ' The outer handler catches a failure to begin the transaction; the inner handlers roll
        ' back on any error raised after it began.
        Try
            Using tran = SQLConnect.BeginTransaction()
                Try
                    ' Both bulk copies run under tran and map columns by identical names, so the
                    ' dtItens and dtPVLotes column names must match the table columns. A later
                    ' failed check undoes these inserts as well.
                    Using bc As New SqlBulkCopy(SQLConnect, SqlBulkCopyOptions.Default, tran)
                        bc.DestinationTableName = dtItens.TableName

                        For Each c As DataColumn In dtItens.Columns
                            bc.ColumnMappings.Add(c.ColumnName, c.ColumnName)
                        Next

                        bc.WriteToServer(dtItens)
                    End Using

                    Using bc As New SqlBulkCopy(SQLConnect, SqlBulkCopyOptions.Default, tran)
                        bc.DestinationTableName = dtPVLotes.TableName

                        For Each c As DataColumn In dtPVLotes.Columns
                            bc.ColumnMappings.Add(c.ColumnName, c.ColumnName)
                        Next

                        bc.WriteToServer(dtPVLotes)
                    End Using

                    Dim cmd = New SqlCommand()

                    With cmd
                        .Connection = SQLConnect
                        .Transaction = tran

                        Using cmd
                            For Each drp As Tuple(Of String, Integer, SqlParameter()) In Commands
                                cmd.CommandText = drp.Item1
                                .Parameters.AddRange(drp.Item3)
                                MsgBox.Item1 = .ExecuteNonQuery
                                .Parameters.Clear()

                                ' A batch that affects fewer rows than expected means a guarded
                                ' update found too little stock. Throwing DataException rolls back
                                ' the whole reservation and shows its message.
                                If MsgBox.Item1 <> drp.Item2 Then
                                    Throw New AGEClass.DataException("Não foi possível atualizar Estoque")
                                End If

                            Next

                            ' This statement's parameters come from the dialog controls collected
                            ' at the start.
                            .CommandText = "Update PedidoVenda Set Reservado=1,UserAlt=@UserAlt,Atualizado=@Atualizado Where Serie=@Serie And PedidoNr=@PedidoNr"

                            .Parameters.AddRange(Lista_Parameter.ToArray)

                            MsgBox.Item1 = .ExecuteNonQuery

                            .Parameters.Clear()

                            If MsgBox.Item1 = 0 Then
                                Throw New AGEClass.DataException("Não foi possível atualizar 'Reservado' em Pedido Venda")
                            End If

                        End Using

                    End With

                    tran.Commit()

                Catch ex As AGEClass.DataException
                    tran.Rollback()
                    MsgBox.Item1 = 0
                    MsgBox.Item2 = ex.Message

                Catch ex As Exception
                    tran.Rollback()
                    MsgBox.Item1 = 0
                    MsgBox.Item2 = "Não foi possível gravar Reserva"
                    MsgBox.Item3 = $"{Name}-InsertForm{Chr(13)}{ex.Message}"

                End Try

            End Using

        Catch ex As Exception
            MsgBox.Item1 = 0
            MsgBox.Item2 = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
            MsgBox.Item3 = $"{Name}-InsertForm{Chr(13)}{ex.Message}"

        End Try

        Return (MsgBox.Item1 <> 0, MsgBox.Item2, MsgBox.Item3)
    End Function

    ''' <summary>
    ''' Rebuilds dtItens from every dgItemLotes row, hidden rows included. Only columns whose insert
    ''' attribute contains '.ri-' or '.ri.' are taken, stored under their XECol.AliasIns names,
    ''' along with the UserCad and Cadastrado values from the dialog. The schema is created on the
    ''' first call only, and the table name is set after the assignment because it is the bulk copy
    ''' destination.
    ''' </summary>
    Private Sub PopdtItens()
        Dim Headers = From col As DataGridViewColumn In dgItemLotes.Columns
                      Where {".ri-", ".ri."}.Any(Function(x)
                                                     Return XECol.Attribute(col, "insert").Contains(x)
                                                 End Function)
                      Select col


        If dtItens.Columns.Count = 0 Then
            dtItens = OGrid.Funcs.ColsCreateTable(Headers, True)
            dtItens.TableName = "PedidoReserva"
            dtItens.Columns.Add("UserCad", GetType(Int32))
            dtItens.Columns.Add("Cadastrado", GetType(Date))
        End If

        dtItens.Rows.Clear()

        For Each row As DataGridViewRow In dgItemLotes.Rows
            Dim dr = dtItens.NewRow()

            For Each col In Headers
                Dim colName = XECol.AliasIns(col)

                dr(colName) = row.Cells(col.Index).Value
            Next

            With Me.Controls("Dialog")
                dr("UserCad") = CType(.Controls("UserCad").Text, Decimal)
                dr("Cadastrado") = CType(.Controls("Cadastrado").Text, Date)
            End With

            dtItens.Rows.Add(dr)

        Next

    End Sub

    ''' <summary>
    ''' Builds PedidoLote rows, one per whole item number and lot, from the dtItens rows that have a
    ''' lot number. Example: slices 1.01 and 1.02 of lot 'A' with Qtde 4 and 6 become one row with
    ''' Item 1, lot 'A' and Qtde 10. The columns come from controls whose insert tag contains
    ''' '.pl-', plus the fixed columns added below.
    ''' </summary>
    Private Sub PopdtPVLote(Ctrls As IEnumerable(Of Control))

        Dim Headers = From c In Ctrls Where XElement.Parse(CStr(c.Tag)).Attribute("insert").Value.Contains(".pl-")

        If dtPVLotes.Columns.Count = 0 Then
            dtPVLotes = ControlsCreateTable(Headers)
            dtPVLotes.Columns.Add("Item", GetType(Integer))
            dtPVLotes.Columns.Add("nLote", GetType(String))
            dtPVLotes.Columns.Add("Qtde", GetType(Decimal))
            dtPVLotes.Columns.Add("UserCad", GetType(Int32))
            dtPVLotes.Columns.Add("Cadastrado", GetType(Date))
            dtPVLotes.TableName = "PedidoLote"
        End If

        dtPVLotes.Rows.Clear()

        Dim GroupByItemLote =
            From row In dtItens
            Where row.Field(Of String)("nLote") <> ""
            Group row By Item = Math.Floor(row.Field(Of Decimal)("Item")), nLote = row.Field(Of String)("nLote") Into Group
            Select Item, nLote, TotalQtde = Group.Sum(Function(r) r.Field(Of Decimal)("Qtde")), Rows = Group

        For Each dgr In GroupByItemLote
            Dim dr = dtPVLotes.NewRow

            With Controls("Dialog")
                dr("PVendaNr") = CType(.Controls("PVendaNr").Text, Decimal)
                dr("MovimentoNr") = CType(.Controls("MovimentoNr").Text, Decimal)
            End With

            dr("Item") = dgr.Item
            dr("nLote") = dgr.nLote
            dr("Qtde") = dgr.TotalQtde

            ' Only the group's first row supplies Serie, PedidoNr and the audit values; the loop
            ' exits after it.
            For Each hdr In dgr.Rows
                dr("Serie") = hdr("Serie")
                dr("PedidoNr") = hdr("PedidoNr")
                dr("UserCad") = hdr("UserCad")
                dr("Cadastrado") = hdr("Cadastrado")
                Exit For
            Next

            dtPVLotes.Rows.Add(dr)

        Next

    End Sub

    ''' <summary>
    ''' Blocks saving when any product row's Alerta check is on, showing that row's alert text with
    ''' its product code as the caption. EditedFormattedValue is read, so an uncommitted edit also
    ''' counts.
    ''' </summary>
    Private Function VDGrade() As Boolean
        Dim dgr = (From row As DataGridViewRow In dgProdutos.Rows.OfType(Of DataGridViewRow)()
                   Where row.Cells("Alerta").EditedFormattedValue).FirstOrDefault()

        If dgr IsNot Nothing Then
            MessageBox.Show(dgr.Cells("Alerta").ToolTipText, dgr.Cells("Codigo").FormattedValue,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)

            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' After confirmation, removes a saved reservation in one transaction: the PedidoReserva rows,
    ''' the PedidoLote rows and the stock reserves added at save time, then clears Reservado on the
    ''' order. It returns 1 on success, after notifying GestaoVendas and closing, and 0 on refusal
    ''' or failure.
    ''' </summary>
    Private Function DeleteForm() As Integer
        If MessageBox.Show("Confirma a remoção da Reserva?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return 0
        End If

        Dim MsgBox = (0, "", "")

        ' Refreshes Atualizado for the PedidoVenda update.
        SetDataAudit()

        Dim qTypes = {"TextBox", "Label", "Check"}
        Dim Chunk = XETag.ControlsEntry(Me.Controls.OfType(Of Control),
                                        New List(Of Control), qTypes, "insert", {""}, "<>")

        Dim Lista_Parameter As New List(Of SqlParameter)

        ' Parameters come from the controls marked '.pl-', '.pl+' or '.u+'. The same list serves
        ' both deletes and the final update, so it has to supply Serie, PedidoNr, MovimentoNr,
        ' UserAlt and Atualizado.
        Dim objList As List(Of IntPtr) = HandlesListControls(Chunk, "insert", {".pl-", ".pl+", ".u+"})

        DBSQL.Funcs.HandlesParameters(objList, Lista_Parameter)

        objList.Clear()

        Dim QueryLote = "Delete from PedidoReserva Where Serie=@Serie and PedidoNr=@PedidoNr"
        Dim QueryReserva = "Delete from PedidoLote Where MovimentoNr=@MovimentoNr and Serie=@Serie and PedidoNr=@PedidoNr"
        Dim Commands As New List(Of Tuple(Of String, Integer, SqlParameter()))
        Dim PVenda As Integer = CType(Me.Controls("Dialog").Controls("PVendaNr").Text, Decimal)
        Dim Strg As New StringBuilder()
        Dim RowParams As New List(Of SqlParameter)
        Dim CountStrg As Integer = 0
        Dim CountRows As Integer = 0

        CultureInfo.CurrentCulture = CultureBD

        ' Mirrors InsertForm: each item-lot row subtracts its Reserva, guarded so that
        ' EstoqueReservado never drops below zero.
        For Each dr As DataRow In dtItemLotes.Rows
            Dim n = CountStrg

            RowParams.Add(New SqlParameter($"@Reserva{n}", dr("Reserva")))
            RowParams.Add(New SqlParameter($"@ProdutoNr{n}", dr("ProdutoNr")))
            RowParams.Add(New SqlParameter($"@LocalNr{n}", dr("LocalNr")))
            RowParams.Add(New SqlParameter($"@nLote{n}", dr("nLote")))

            If dr("PVendaNr") = PVenda Then
                Strg.Append($"Update Estoque Set EstoqueReservado=EstoqueReservado-@Reserva{n} where PVendaNr={PVenda}")
                Strg.Append($" And ProdutoNr=@ProdutoNr{n} And LocalNr=@LocalNr{n} And nLote=@nLote{n}")
                Strg.Append($" And EstoqueReservado-@Reserva{n}>=0;")

                CountRows += 1
            Else
                ' A lot from another order lowers the reserve in both this order's Estoque row and
                ' the source lot's row, so two affected rows are expected.
                RowParams.Add(New SqlParameter($"@PVendaNr{n}", dr("PVendaNr")))

                Strg.Append($"Update Estoque Set EstoqueReservado=EstoqueReservado-@Reserva{n}")
                Strg.Append($" Where PVendaNr={PVenda} And ProdutoNr=@ProdutoNr{n} And LocalNr=@LocalNr{n} And nLote=@nLote{n}")
                Strg.AppendLine($" And EstoqueReservado-@Reserva{n}>=0")

                Strg.Append($"Update Estoque Set EstoqueReservado=EstoqueReservado-@Reserva{n}")
                Strg.Append($" Where PVendaNr=@PVendaNr{n} And ProdutoNr=@ProdutoNr{n} And LocalNr=@LocalNr{n} And nLote=@nLote{n}")
                Strg.AppendLine($" and EstoqueReservado-@Reserva{n}>=0")

                CountRows += 2
            End If

            CountStrg += 1

            ' Uses the same batching as InsertForm: 26 rows per command, each batch carrying its
            ' expected affected-row total.
            If CountStrg > 25 Then
                Dim Command = New Tuple(Of String, Integer, SqlParameter())(Strg.ToString(), CountRows, RowParams.ToArray)

                Commands.Add(Command)

                Strg.Clear()
                RowParams.Clear()
                CountStrg = 0
                CountRows = 0

            End If

        Next

        If CountStrg > 0 Then
            Dim Command = New Tuple(Of String, Integer, SqlParameter())(Strg.ToString(), CountRows, RowParams.ToArray)

            Commands.Add(Command)

            Strg.Clear()
            RowParams.Clear()
            CountStrg = 0
            CountRows = 0

        End If

        CultureInfo.CurrentCulture = CultureUser

        Try
            Using tran = SQLConnect.BeginTransaction()
                Try

                    Dim cmdReserva = New SqlCommand() With {.CommandText = QueryLote, .Connection = SQLConnect, .Transaction = tran}

                    Using cmdReserva
                        cmdReserva.Parameters.AddRange(Lista_Parameter.ToArray)
                        MsgBox.Item1 = cmdReserva.ExecuteNonQuery
                        cmdReserva.Parameters.Clear()

                        ' Zero deleted PedidoReserva rows means nothing is reserved under this
                        ' Serie and PedidoNr, so the removal stops and rolls back.
                        If MsgBox.Item1 = 0 Then
                            Throw New AGEClass.DataException("Não foi possível Remover 'Pedido Reserva'")
                        End If
                    End Using

                    Dim cmdPVLote = New SqlCommand() With {.CommandText = QueryReserva, .Connection = SQLConnect, .Transaction = tran}

                    Using cmdPVLote
                        cmdPVLote.Parameters.AddRange(Lista_Parameter.ToArray)
                        MsgBox.Item1 = cmdPVLote.ExecuteNonQuery
                        cmdPVLote.Parameters.Clear()

                        ' Removal also aborts unless at least one PedidoLote row is deleted, when a lot
                        ' was reserved (the save writes PedidoLote rows for lots only).
                        If MsgBox.Item1 = 0 And dtItemLotes.Select("nLote<>''").Length > 0 Then
                            Throw New AGEClass.DataException("Não foi possível Remover 'Pedido Lotes'")
                        End If
                    End Using

                    Dim cmd = New SqlCommand()

                    With cmd
                        .Connection = SQLConnect
                        .Transaction = tran

                        Using cmd
                            For Each drp As Tuple(Of String, Integer, SqlParameter()) In Commands
                                .CommandText = drp.Item1
                                .Parameters.AddRange(drp.Item3)
                                MsgBox.Item1 = .ExecuteNonQuery
                                .Parameters.Clear()

                                ' A shortfall means some reserve would have gone negative, and the
                                ' whole removal is rolled back.
                                If MsgBox.Item1 <> drp.Item2 Then
                                    Throw New AGEClass.DataException("Não foi possível atualizar Estoque")
                                End If

                            Next

                            .CommandText = "Update PedidoVenda Set Reservado=0,UserAlt=@UserAlt,Atualizado=@Atualizado Where Serie=@Serie And PedidoNr=@PedidoNr"

                            .Parameters.AddRange(Lista_Parameter.ToArray)

                            MsgBox.Item1 = .ExecuteNonQuery

                            .Parameters.Clear()

                            If MsgBox.Item1 = 0 Then
                                Throw New AGEClass.DataException("Não foi possível atualizar 'Reservado' em Pedido Venda")
                            End If
                        End Using

                    End With

                    tran.Commit()

                Catch ex As AGEClass.DataException
                    tran.Rollback()
                    MsgBox.Item1 = 0
                    MsgBox.Item2 = ex.Message

                Catch ex As Exception
                    tran.Rollback()
                    MsgBox.Item1 = 0
                    MsgBox.Item2 = "Não foi possível remover Reserva"
                    MsgBox.Item3 = $"{Name}-DeleteForm{Chr(13)}{ex.Message}"

                End Try

            End Using

        Catch ex As Exception
            MsgBox.Item1 = 0
            MsgBox.Item2 = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
            MsgBox.Item3 = $"{Name}-InsertForm{Chr(13)}{ex.Message}"
        End Try

        ' The outcome is shown and logged here, whereas for saving this is left to UPDateForm.
        If MsgBox.Item2 <> "" Then
            MessageBox.Show(MsgBox.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If

        If MsgBox.Item3 <> "" Then
            AGESaveLog($"{Name} - DeleteForm", MsgBox.Item2, MsgBox.Item3)
        End If

        If MsgBox.Item1 > 0 Then
            Dim OFo = CType((From x As Form In Application.OpenForms
                             Where x.Name = GestaoVendas.Name
                             Select x).FirstOrDefault(), GestaoVendas)

            OFo.InvokePopReservado(False)

            Me.Close()

            Return 1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Writes the logged-in user number into the three user fields and refreshes both timestamps.
    ''' It is called at startup and again before each save.
    ''' </summary>
    Private Sub SetUSer()
        With Me.Controls("Dialog")
            For Each c In {"UsuarioNr", "UserCad", "UserAlt"}
                .Controls(c).Text = CStr(keyUserNr)
            Next

        End With

        SetDataAudit()

    End Sub

    ''' <summary>
    ''' Writes millisecond timestamps in day/month/year form; PopdtItens converts Cadastrado back to
    ''' a Date.
    ''' </summary>
    Private Sub SetDataAudit()
        With Me.Controls("Dialog")
            .Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
            .Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        End With
    End Sub

    ''' <summary>
    ''' Finds the three grids anywhere in the control tree, attaches the RowEnter handlers that link
    ''' them and lays them out. It returns True in every case.
    ''' </summary>
    Private Function SetComps() As Boolean

        SetUSer()

        dgProdutos = DirectCast(Me.Controls.Find("dgProdutos", True).FirstOrDefault(), Grid)
        AddHandler CType(dgProdutos, DataGridView).RowEnter, AddressOf dgProdutos_RowEnter

        dgItemLotes = DirectCast(Me.Controls.Find("dgItemLotes", True).FirstOrDefault(), Grid)
        AddHandler CType(dgItemLotes, DataGridView).RowEnter, AddressOf dgItemLotes_RowEnter

        dgLotes = DirectCast(Me.Controls.Find("dgLotes", True).FirstOrDefault(), Grid)

        InitGrade()

        SetComps = True

    End Function

    ''' <summary>
    ''' Returns True in every case, so Load never shows the access message.
    ''' </summary>
    Private Function FormAcessos() As Boolean

        FormAcessos = True

    End Function

    ''' <summary>
    ''' Discards an in-progress edit in the grid's current cell, leaving the value it held before
    ''' editing began.
    ''' </summary>
    Private Sub ResetCell(obGrid As Grid)
        If obGrid.CurrentCell IsNot Nothing Then
            If obGrid.CurrentCell.IsInEditMode Then
                obGrid.CancelEdit()
                obGrid.EndEdit()
            End If
        End If
    End Sub

    ''' <summary>
    ''' When a plain TextBox is active, detaches OForm's validation handlers so that leaving it does
    ''' not validate, and returns the TextBox. When a grid cell editor is active, discards the
    ''' dgItemLotes edit. Otherwise it returns Nothing.
    ''' </summary>
    Private Function CheckExitForm() As Control

        If ActiveControl Is Nothing Then
            Return Nothing
        End If

        With ActiveControl

            Select Case .GetType()
                Case GetType(System.Windows.Forms.TextBox)
                    RemoveHandler .Validating, AddressOf OForm.Funcs.TextValidating
                    RemoveHandler .Validated, AddressOf OForm.Funcs.TextValidated

                    Return ActiveControl
                Case GetType(DataGridViewTextBoxEditingControl)

                    ResetCell(dgItemLotes)

                Case Else

            End Select

        End With

        Return Nothing

    End Function

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Close()
        MeClose = True

    End Function

    ''' <summary>
    ''' Cleans up in order: removes this form's stored queries, releases the image and the access
    ''' object, blanks the MDI buttons, disposes the form, then lets OForm finish the exit.
    ''' </summary>
    Private Sub ReservaEstoque_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        DelFormquery(Name.ToString)

        BackgroundImage = Nothing
        clsAcesso = Nothing

        MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()

        OForm.Funcs.ExitForm()

    End Sub

End Class
