' Handles order actions on the sales grid: reserving stock, releasing an order to 'Carteira' or
' past the financial rules, refreshing item costs, and building pivot columns for searches. Each
' action reads the first selected row of FGrade and writes through the shared SQLConnect with
' Serie and PedidoNr as parameters. The grid is then updated either by removing the row from
' dtPesquisa or by reloading the current view with GetPesquisa(curVisao). FormsMetodo lets this
' form call non-public methods of another open form, such as ReservaEstoque, by name. The
' column-span routines fill @ptCols placeholders before dtPesquisa is loaded.
Imports System.Data.SqlClient
Imports ETL.[Global]

Partial Public Class GestaoVendas
    Inherits Form

#Region "Declarações"

#End Region

#Region "Reserva de Estoque"

    ''' <summary>
    ''' Select Case True runs the first case that is true, so the blocking checks come before any
    ''' form is opened. Returns False only when the reservation is refused, and True once the
    ''' reservation form is shown or refreshed.
    ''' </summary>
    Private Function ReservaPedido(sender As Galdenix.Button) As Boolean
        ' Counts the open forms whose Name matches ReservaEstoque, so a second copy is never
        ' opened.
        Dim nForms As Integer = (From x In Application.OpenForms.Cast(Of Form) Where x.Name = ReservaEstoque.Name).Count
        Select Case True
            Case FGrade.SelectedRows(0).Cells("GeraEstoque").Value = 0
                MessageBox.Show($"Pedido configurado para não movimentar estoque.{vbCr}{vbCr}Não será possível realizar reserva!", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            ' Manual lots (TemLotes=1) on an order with no reservation block the reservation.
            ' Manual lots must be deleted before a reservation can be made.
            Case FGrade.SelectedRows(0).Cells("Reservado").Value = 0 And FGrade.SelectedRows(0).Cells("TemLotes").Value = 1
                MessageBox.Show($"Pedido já possui lotes definidos.{vbCr}{vbCr}Para realizar a Reserva de Estoque, primeiro exclua os lotes informados manualmente!", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            Case nForms = 0
                ReservaEstoque.Show(Me)
            ' The form is already open, so it is brought forward and reset instead:
            ' CancelInput(False) first, then PopulateProdutos reloads the products for the current
            ' selection.
            Case Else
                ReservaEstoque.Select()
                FormsMetodo("CancelInput", ReservaEstoque, {False})
                FormsMetodo("PopulateProdutos", ReservaEstoque)
        End Select
        Return True

    End Function
#End Region

#Region "Pedidos"
    ''' <summary>
    ''' The guards are checked in order, and the ones with empty bodies (no current row, no
    ''' selection, no credit limit) exit silently. Every path returns True. This includes a declined
    ''' prompt, so the caller cannot tell if the update happened.
    ''' </summary>
    Private Function LiberaCarteira(sender As Galdenix.Button) As Boolean
        '--desbloqueios do pedido
        '1-Comprovamento
        '2-Regras
        '3-Cancelamento
        '4-Estoque - lógica de validação do estoque é executada na criação de lotes,reservas de estoque e na chegada até o Wms
        Dim lx As Integer
        Select Case True
            Case FGrade.CurrentRow Is Nothing
            Case FGrade.SelectedRows.Count = 0
            Case FGrade.SelectedRows.Count > 1
                MessageBox.Show($"Opção permitida somente Pedido a Pedido", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Unpaid titles block the release unless LiberaRegras has already set LiberadoRegras
            ' for this order.
            Case FGrade.SelectedRows(0).Cells("Titulos").Value > 0 And Not CBool(FGrade.SelectedRows(0).Cells("LiberadoRegras").Value)
                MessageBox.Show($"Cliente com pendência financeira.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Case Not TemLimiteCredito(FGrade.SelectedRows(0))

            Case Else
                If MsgBox($"O Status do pedido selecionado será alterado para 'Carteira'.{vbCr}{vbCr} Deseja Continuar?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Text) = MsgBoxResult.No Then
                    Return True
                End If
                Dim ComprovanteStatus As Integer = -1
                Dim DetailRow As DataGridViewRow = FGrade.SelectedRows(0)
                Dim uSql As String
                ' ComprovanteStatus -1 marks the order as in 'Carteira'. The user number and the
                ' timestamp (e.g. "20240105 14:30:00") go into the SQL text, while Serie and
                ' PedidoNr are passed as parameters. If Serie is Nothing, an empty string is sent
                ' instead.
                uSql = $"UPDATE PedidoVenda SET ComprovanteStatus={ComprovanteStatus},LiberadoCPor={keyUserNr},LiberadoCEm='{Now.ToString("yyyyMMdd HH:mm:ss")}'
 WHERE Serie = @Serie AND PedidoNr = @PedidoNr;"
                Try
                    Using cmd As New SqlCommand
                        cmd.CommandText = uSql
                        cmd.Connection = SQLConnect
                        cmd.Parameters.AddWithValue("@Serie", If(DetailRow.Cells("Serie").FormattedValue, ""))
                        cmd.Parameters.AddWithValue("@PedidoNr", DetailRow.Cells("PedidoNr").Value)
                        lx = cmd.ExecuteNonQuery()
                        ' Zero affected rows means no order matched. It is raised as DataException
                        ' so the user sees a note and nothing is logged.
                        If lx = 0 Then Throw New AGEClass.DataException("Nenhum Pedido foi atualizado para 'Carteira'")
                    End Using
                Catch ex As AGEClass.DataException
                    MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Não foi possível atualizar o pedido para 'Carteira'", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    AGESaveLog(Name + "-LiberaCarteira", ex.Message, "")
                End Try
                ' lx stays 0 after any failure, so the grid changes only when the database
                ' changed. The row is removed from dtPesquisa without a new query. The header sums
                ' are rebuilt only when the search has a positive rowtotal.
                If lx > 0 Then
                    '--OGrid
                    dtPesquisa.Rows.Remove(DetailRow.DataBoundItem.Row)
                    '--Somar Colunas do Header
                    If clsPesquisa.rowtotal > 0 Then
                        OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
                    End If
                End If
        End Select
        Return True
    End Function


    ''' <summary>
    ''' Returns False only when the user declines the prompt. Setting LiberadoRegras=1 is what lets
    ''' LiberaCarteira skip its check for unpaid titles on this order.
    ''' </summary>
    Private Function LiberaRegras(sender As Galdenix.Button) As Boolean
        '--desbloqueios do pedido
        '1-Comprovamento
        '2-Regras
        '3-Cancelamento
        '4-Estoque - lógica de validação do estoque é executada na criação de lotes,reservas de estoque e na chegada até o Wms
        Dim lx As Integer
        Dim DetailRow As DataGridViewRow
        Dim uSql As String
        Select Case True
            Case FGrade.CurrentRow Is Nothing
                Return True
            Case FGrade.SelectedRows.Count = 0
                Return True
            Case FGrade.SelectedRows.Count > 1
                MessageBox.Show($"Somente um Pedido é permitido na seleção", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
            ' An order that is already released returns without a prompt or an update.
            Case FGrade.SelectedRows(0).Cells("LiberadoRegras").Value = True
                Return True
            Case Else
                If MsgBox($"O pedido selecionado ignorará as regras financeiras.{vbCr}{vbCr} Deseja Continuar?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Gestao de Vendas") = MsgBoxResult.No Then
                    Return False
                End If
                DetailRow = FGrade.SelectedRows(0)
                uSql = $"UPDATE PedidoVenda SET LiberadoRegras=1,LiberadoRPor={keyUserNr},LiberadoREm='{Now.ToString("yyyyMMdd HH:mm:ss")}'
 WHERE Serie = @Serie AND PedidoNr = @PedidoNr;"
                Try
                    Using cmd As New SqlCommand
                        cmd.CommandText = uSql
                        cmd.Connection = SQLConnect
                        cmd.Parameters.AddWithValue("@Serie", If(DetailRow.Cells("Serie").FormattedValue, ""))
                        cmd.Parameters.AddWithValue("@PedidoNr", DetailRow.Cells("PedidoNr").Value)
                        lx = cmd.ExecuteNonQuery()
                        If lx = 0 Then Throw New AGEClass.DataException("Nenhum Pedido foi atualizado para 'Carteira'")
                    End Using
                Catch ex As AGEClass.DataException
                    MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Não foi possível liberar o Pedido", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    AGESaveLog(Name + "-LiberaRegras", ex.Message, "")
                End Try
                ' Unlike LiberaCarteira, the order is not removed from the grid. The whole current
                ' view is reloaded so the new flag shows.
                If lx > 0 Then
                    GetPesquisa(curVisao)
                End If
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Looks up the method by name, ignoring case, among non-public instance methods only. Example:
    ''' FormsMetodo("CancelInput", ReservaEstoque, {False}) calls CancelInput(False). If no method
    ''' is found, or the method returns Nothing, the result is True. A non-Nothing return value is
    ''' converted to Boolean.
    ''' </summary>
    Private Function FormsMetodo(Metodo As String, F As Form, ParamArray obj As Object()) As Boolean
        Dim resp = True
        Try
            Dim mInfo = F.GetType().GetMethod(Metodo, System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.InvokeMethod)
            If mInfo IsNot Nothing Then
                Dim rs = mInfo.Invoke(F, obj)
                If rs IsNot Nothing Then resp = Convert.ToBoolean(rs)
            End If
        Catch ex As Exception
            resp = False
            ' Invoke wraps errors thrown by the target method, so the inner exception's message is
            ' shown when there is one.
            MessageBox.Show(If(ex.InnerException, ex).Message, Metodo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return resp
    End Function

#End Region

#Region "Response ReservaEstoque e MDC-e"
    ''' <summary>
    ''' Brings this form forward, reloads the current view and puts focus back on the header grid.
    ''' </summary>
    Private Sub Response(Hwnd As System.IntPtr)
        Me.Select()
        GetPesquisa(curVisao)
        dgHeader.Focus()
    End Sub
#End Region

#Region "EditControl"
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        Dim formEdit As New EditControl With {.ShowInTaskbar = False}
        formEdit.ShowForm(sender, "")
        ' The result is read back from the sender's "return" attribute after ShowForm runs. It is
        ' True only when that attribute is exactly "true".
        Return OForm.XETag.Attribute(sender, "return") = "true"
    End Function
#End Region

#Region "Custo Pedido"
    ''' <summary>
    ''' Expects F to hold a "Dialog" control that contains "lbPedidos". With three rows selected,
    ''' the label reads "3, Pedido(s) selecionado(s)".
    ''' </summary>
    Private Function InfoPedidoCusto(F As Form) As Boolean
        Dim pnDialog As Control = F.Controls("Dialog")
        pnDialog.Controls("lbPedidos").Text = $"{FGrade.SelectedRows.Count}, Pedido(s) selecionado(s)"
        pnDialog = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Updates the cost of every selected order in one transaction, so either all orders are
    ''' updated or none are. MeClose is disabled while the update runs, and the dialog is closed at
    ''' the end.
    ''' </summary>
    Private Function UPPedidoCusto(sender As Galdenix.Button) As Boolean
        Dim F As Form = sender.FindForm
        Dim Hd As Control = F.Controls("Header")
        Hd.Controls("MeClose").Enabled = False
        Hd = Nothing
        Dim sql As String
        Dim res As (Cmd As Integer, Msg As String, Err As String) = (0, "", "")
        ' Only items with an empty or null nlote are repriced, from produtoempresa for the order's
        ' PVendaNr. If the matching cost is null, the item gets 0.
        sql = "Update pedidovitem Set precocusto=(Select isnull(pe.precocusto, 0) from produtoempresa pe
 where pe.produtonr=pedidovitem.produtonr And pe.pvendanr=@PVendaNr) where serie=@Serie And Pedidonr=@PedidoNr And isnull(nlote,'')=''"
        Dim TotPedidos As Integer = 0
        ' The first selected row is kept so it can be selected again after the loop.
        Dim DetailRow As DataGridViewRow = FGrade.SelectedRows(0)
        ' The transaction is on the shared connection, so the command must also be given tr.
        Using tr As SqlTransaction = SQLConnect.BeginTransaction
            Try
                Using Cmd As New SqlCommand
                    Cmd.CommandText = sql
                    Cmd.Connection = SQLConnect
                    Cmd.Transaction = tr
                    For Each row As DataGridViewRow In FGrade.SelectedRows
                        row.Selected = True
                        Cmd.Parameters.AddWithValue("@PVendaNr", row.Cells("PVendaNr").Value)
                        Cmd.Parameters.AddWithValue("@Serie", row.Cells("Serie").FormattedValue)
                        Cmd.Parameters.AddWithValue("@PedidoNr", row.Cells("PedidoNr").Value)
                        res.Cmd = Cmd.ExecuteNonQuery()
                        ' Counts orders, not items. An order counts if at least one of its items
                        ' changed. For example, if 3 orders are selected and only 2 have items
                        ' without a lot, the result is "2, Pedido(s) atualizado(s)".
                        If res.Cmd > 0 Then
                            TotPedidos += 1
                        End If
                        ' The parameters are cleared for each order, because AddWithValue would
                        ' otherwise add duplicate names on the next loop.
                        Cmd.Parameters.Clear()
                        row.Selected = False
                    Next
                End Using
                tr.Commit()
                res.Msg = $"{TotPedidos}, Pedido(s) atualizado(s)"
            Catch ex As Exception
                ' The rollback undoes every order, so the count is dropped and the error text is
                ' kept for the log.
                tr.Rollback()
                res.Cmd = 0
                res.Msg = "Não foi possível atualizar custos do(s) Pedido(s)."
                res.Err = ex.Message
            End Try
        End Using
        If res.Err <> "" Then
            AGESaveLog(Name + "-UPPedidoCusto", res.Msg, res.Err)
        End If
        If res.Msg <> "" Then
            MessageBox.Show(res.Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        DetailRow.Selected = True
        F.Close()
        Return True
    End Function

#End Region

#Region "ColSpan"
    Private Function MountPTCols(cls As AGEClass.AGEPesquisa, sql As String, nTempo As String) As String
        Dim spanCols As Integer
        Dim msg As String = ""
        Dim pn = Controls("Dialog").Controls("Pesquisas")
        If cls.colspan = 1 Then
            If CDbl(nTempo) = 1 Then
                sql = Replace(sql, "@ptCols", QueryPivot.PTAnoMesDia(CDate(pn.Controls("De").Text), CDate(pn.Controls("Ate").Text)))
                spanCols = DateDiff("d", pn.Controls("De").Text, pn.Controls("Ate").Text) + 1
            ElseIf CDbl(nTempo) = 2 Then
                sql = Replace(sql, "@ptCols", QueryPivot.PTSemana(CDate(pn.Controls("De").Text), CDate(pn.Controls("Ate").Text)))
                spanCols = DateDiff("ww", pn.Controls("De").Text, pn.Controls("Ate").Text) + 1
            Else
                If CType(pn.Controls("Mes"), Galdenix.Check).Checked Then
                    ' The month branch first formats both dates as dd/MM/yyyy through
                    ' Aplicacao.FormataDados and then converts them to dates.
                    sql = Replace(sql, "@ptCols", QueryPivot.PTMes(CDate(Aplicacao.FormataDados(pn.Controls("De").Text, "dd/MM/yyyy", "date", 0)), CDate(Aplicacao.FormataDados(pn.Controls("Ate").Text, "dd/MM/yyyy", "date", 0))))
                    spanCols = DateDiff("m", Aplicacao.FormataDados(pn.Controls("De").Text, "dd/MM/yyyy", "date", 0), Aplicacao.FormataDados(pn.Controls("Ate").Text, "dd/MM/yyyy", "date", 0)) + 1
                End If
            End If
        Else
            ' The array has indexes 0 to colspan+1, and PTColSpan fills it. Index 0 holds the text
            ' for the plain @ptCols, and 1 to colspan hold the text for each numbered placeholder.
            Dim spText(cls.colspan + 1) As String
            QueryPivot.PTColSpan(CDate(pn.Controls("De").Text), CDate(pn.Controls("Ate").Text), nTempo, cls.colspan, spText, cls.comando)
            ' The numbered placeholders are replaced before the plain one. Replacing "@ptCols"
            ' first would also change the start of "@ptCols1" and leave a stray "1" behind. For
            ' example, with colspan 2, @ptCols1 gets spText(1), @ptCols2 gets spText(2), and then
            ' @ptCols gets spText(0).
            For i = 1 To cls.colspan
                sql = Replace(sql, $"@ptCols{i}", spText(i))
            Next
            sql = Replace(sql, "@ptCols", spText(0))
            msg = ""
            spText = Nothing
        End If
        pn = Nothing
        Return sql
    End Function
    ''' <summary>
    ''' Fill adds rows to the existing dtPesquisa. Any failure, including a missing layout or a
    ''' layout with no "span" element, leaves dtPesquisa set to Nothing.
    ''' </summary>
    Private Sub SingleColSpan(Qry As String, Pars As List(Of SqlParameter))
        Qry = MountPTCols(clsPesquisa, Qry, nTempo)
        Try
            Using da As New SqlDataAdapter(Qry, SQLConnect)
                da.SelectCommand.Parameters.AddRange(Pars.ToArray)
                da.Fill(dtPesquisa)
                ' A SqlParameter can belong to only one command. Clearing the collection frees the
                ' objects in Pars so they can be used again.
                da.SelectCommand.Parameters.Clear()
            End Using
            Dim layout As XElement = OForm.Controls.OpenXElement(clsPesquisa.layout, PathXML)
            ' The message is empty because this line only sends control to the Catch block.
            If layout Is Nothing Then Throw New Exception("")
            ' The "span" element is copied into xeSpan and then removed from the layout, so
            ' clsPesquisa.layout is saved without it.
            xeSpan = New XElement(layout.Element("span"))
            layout.Element("span").Remove()
            clsPesquisa.layout = layout.ToString
        Catch ex As Exception
            dtPesquisa = Nothing
        End Try
    End Sub
#End Region


End Class
