' Saves a Romaneio to the database and keeps its freight figures in step with the linked sales
' orders. InserirForm and EditarForm build SQL from the header, footer and dialog controls picked
' by SelectCtrls tag filters and run the Romaneio statement in a transaction on SQLConnect. They
' then call UpPedidoVenda with that same transaction, so either every row of dtPedidos is updated
' or everything is rolled back. All three return a (count, message, detail) tuple in which a first
' item of 0 means failure. The freight handlers convert between a percentage and a cost, either
' for the selected order or for the whole Romaneio; the whole-Romaneio ones push the percentage
' into dtPedidos through RefreshFrete before the totals row is summed again. FGProduto_KeyDown
' folds a deleted product row's quantity into another row that shares its Descendente value.
Imports Galdenix
Imports System.Data.SqlClient
Imports ETL

Partial Public Class Romaneios
    Inherits System.Windows.Forms.Form

    'Produto Descendente Emergência
    Private Sub FGProduto_KeyDown(sender As Object, e As KeyEventArgs)

        Select Case e.KeyCode
            Case Keys.Delete

                ' Only rows with a product number, no RowItem and a Descendente value are handled
                ' here; other rows and other keys do nothing.
                If FGProduto.Columns("rowitem") IsNot Nothing Then
                    If Not FGProduto.CurrentRow.Cells("ProdutoNr").FormattedValue = "" Then
                        If FGProduto.CurrentRow.Cells("rowitem").FormattedValue = "" Then
                            If Not FGProduto.CurrentRow.Cells("Descendente").FormattedValue = "" Then
                                ' idDesc and qtde are read before the removal because the current
                                ' row no longer exists afterwards.
                                Dim idDesc As Integer = FGProduto.CurrentRow.Cells("Descendente").Value

                                'Apaga Finalmente
                                Dim qtde As Decimal = FGProduto.CurrentRow.Cells("Qtde").Value
                                ' Removes from dtProdutos by the grid index, so it relies on the
                                ' grid rows being in the same order as the table rows.
                                dtProdutos.Rows.RemoveAt(FGProduto.CurrentRow.Index)

                                ' This runs after the removal, so it finds only the remaining rows
                                ' with the same Descendente id. The blank check skips empty
                                ' Descendente cells before CInt is applied.
                                Dim PrdMP = (From r As DataGridViewRow In FGProduto.Rows
                                             Where r.Cells("Descendente").FormattedValue <> "" AndAlso CInt(r.Cells("Descendente").Value) = idDesc).ToList

                                ' The whole quantity goes to the first match. For example,
                                ' deleting a row of 3 when a sibling holds 5 leaves the sibling at
                                ' 8. With no sibling, the quantity is dropped.
                                If PrdMP.Count > 0 Then
                                    Dim Cell As DataGridViewCell = PrdMP.First.Cells("RowItem")

                                    ' The RowItem cell's RowIndex is used as the table position,
                                    ' the same index mapping as the removal above.
                                    Dim Row = dtProdutos.Rows(Cell.RowIndex)
                                    Row("Qtde") += qtde
                                End If

                                PrdMP.Clear()
                                PrdMP = Nothing

                            End If
                        End If
                    End If
                End If

        End Select


    End Sub

    ''' <summary>
    ''' Returns (rows affected, message, error detail); on success the message holds the series and
    ''' the new number.
    ''' </summary>
    Private Function InserirForm() As (Integer, String, String)

        Dim Result As (Integer, String, String) = (0, "", "")

        ' The '.ro-' filter is passed here and not in EditarForm, so only the insert includes its
        ' matches.
        Dim Cmps As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls("Header").Controls.OfType(Of Control).Concat(Me.Controls("PFooter").Controls.OfType(Of Control)), "insert", False, ".ro-", ".ro+")
        Dim Update As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls("Header").Controls.OfType(Of Control).Concat(Me.Controls("PFooter").Controls.OfType(Of Control)), "insert", False, ".pv+")

        With Me.Controls("Dialog")
            ' Dialog controls matching '.u-' join the insert columns, while '.u+' matches are
            ' collected into Update.
            Dim PnDialog = OForm.Controls.SelectCtrls(.Controls.OfType(Of Control), "insert", False, ".u-")
            Cmps = Cmps.Concat(PnDialog)
            PnDialog = Enumerable.Empty(Of Control)()

            PnDialog = OForm.Controls.SelectCtrls(.Controls.OfType(Of Control), "insert", False, ".u+")
            Update = Update.Concat(PnDialog)
        End With

        Dim Params As List(Of SqlParameter) = New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Cmps, Params, False)

        Params.Add(New SqlParameter("@PVendaNr", FGrade.Rows(0).Cells("PVendaNr").Value))
        ' PesoBruto comes from dgHeader's totals row at rowtotal - 1, the row that RefreshFrete
        ' recomputes.
        Params.Add(New SqlParameter("@PesoBruto", dgHeader.Rows(clsPesquisa.rowtotal - 1).Cells("PesoBruto").Value))

        ' Field and Valor are built from the same Cmps sequence in the same order, so each column
        ' alias lines up with its @ControlName parameter. The two extra pairs are appended to both
        ' lists in matching order.
        Dim Field As List(Of String) = (From X As Control In Cmps
                                        Select $"{OForm.XETag.AliasIns(X)}").ToList
        Field.Add("PVendaNr")
        Field.Add("PesoBruto")

        Dim Valor As List(Of String) = (From X As Control In Cmps
                                        Select $"@{X.Name}").ToList
        Valor.Add("@PVendaNr")
        Valor.Add("@PesoBruto")

        Dim sQuery As String = String.Format("Insert Into Romaneio({0}) Values({1})",
                                             String.Join(",", Field),
                                             String.Join(",", Valor))

        '*************************************************************
        Dim Contas As List(Of SqlParameter) = New List(Of SqlParameter)
        ' Builds the counter statement for the Romaneio document in the selected series; @Contador
        ' is read back after execution as the new number.
        Dim Parametros As String = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"},
                                                                     {0, Me.Controls("Header").Controls("RomaneioSerie").Text, "Romaneio", 1, 0}, Contas)

        ' The counter, the insert and the sales-order updates all share transaction T, so a
        ' failure at any step also rolls back the counter statement.
        Using T As SqlTransaction = SQLConnect.BeginTransaction
            Try

                Using sc As SqlCommand = New SqlCommand With {.CommandText = Parametros, .Connection = SQLConnect, .Transaction = T}
                    sc.Parameters.AddRange(Contas.ToArray)
                    sc.ExecuteNonQuery()
                    Me.Controls("Header").Controls("Romaneio").Text = sc.Parameters("@Contador").Value.ToString

                    ' An empty counter result aborts the save before the insert is attempted.
                    If Me.Controls("Header").Controls("Romaneio").Text = "" Then _
                        Throw New AGEClass.DataException("Falha na contagem de Romaneio.")
                End Using

                ' @Romaneio must already be in Params, coming from a control named Romaneio. Its
                ' value is replaced with the number just obtained, which is why the counter has to
                ' run first.
                Dim R = Params.Find(Function(X) X.ParameterName = "@Romaneio") : R.Value = CDec(Me.Controls("Header").Controls("Romaneio").Text)
                Using s As SqlCommand = New SqlCommand With {.CommandText = sQuery, .Connection = SQLConnect, .Transaction = T}
                    s.Parameters.AddRange(Params.ToArray)
                    Result.Item1 = s.ExecuteNonQuery()
                    If Result.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível inserir Romaneio")

                    ' Result is overwritten with UpPedidoVenda's tuple, so on success Item1
                    ' becomes the row count of the last order update. With an empty dtPedidos it
                    ' returns 0, and the save is rolled back.
                    Result = UpPedidoVenda(T)
                    If Result.Item1 = 0 Then Throw New AGEClass.OutException(IIf(Result.Item3 <> "", Result.Item3, Result.Item2))
                End Using

                T.Commit()
                With Me.Controls("Header")
                    Result.Item2 = $"Gravado com a Série {.Controls("RomaneioSerie").Text} e Número {.Controls("Romaneio").Text}"
                End With

            Catch ex As AGEClass.OutException
                ' For OutException, Result already holds UpPedidoVenda's message and detail and is
                ' returned unchanged. Every failure branch clears the displayed number because the
                ' rolled-back one was never saved.
                T.Rollback()
                Me.Controls("Header").Controls("Romaneio").Text = ""
            Catch ex As AGEClass.DataException
                T.Rollback()
                Me.Controls("Header").Controls("Romaneio").Text = ""

                Result.Item1 = 0
                Result.Item2 = ex.Message
            Catch ex As Exception
                T.Rollback()
                Me.Controls("Header").Controls("Romaneio").Text = ""

                ' Unexpected errors get a generic message in Item2 and the exception text in
                ' Item3.
                Result.Item1 = 0
                Result.Item2 = "Não foi possível gravar Romaneio"
                Result.Item3 = ex.Message
            End Try
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Updates the existing Romaneio identified by the series and number on screen, then updates
    ''' the linked orders in the same transaction.
    ''' </summary>
    Private Function EditarForm() As (Integer, String, String)

        Dim Result As (Integer, String, String) = (0, "", "")

        Dim Cmps As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls("Header").Controls.OfType(Of Control).Concat(Me.Controls("PFooter").Controls.OfType(Of Control)), "insert", False, ".ro+")

        With Me.Controls("Dialog")
            Dim PnDialog = OForm.Controls.SelectCtrls(.Controls.OfType(Of Control), "insert", False, ".u+")
            Cmps = Cmps.Concat(PnDialog)
        End With

        Dim Params As List(Of SqlParameter) = New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Cmps, Params, False)

        With Me.Controls("Header")
            Params.Add(New SqlParameter("@Serie", .Controls("RomaneioSerie").Text))
            ' CDec on the Romaneio text throws before the transaction starts if the box is empty
            ' or not numeric.
            Params.Add(New SqlParameter("@Romaneio", CDec(.Controls("Romaneio").Text)))
        End With

        Params.Add(New SqlParameter("@PesoBruto", dgHeader.Rows(clsPesquisa.rowtotal - 1).Cells("PesoBruto").Value))

        ' Each entry pairs a column alias with the parameter of the same control, so list order
        ' does not matter here.
        Dim Valor As List(Of String) = (From X As Control In Cmps
                                        Select $"{OForm.XETag.AliasIns(X)}=@{X.Name}").ToList
        Valor.Add("PesoBruto=@PesoBruto")

        Dim sQuery As String = String.Format("UPDate Romaneio Set {0} Where Serie=@Serie And Romaneio=@Romaneio", String.Join(",", Valor))

        Using T As SqlTransaction = SQLConnect.BeginTransaction
            Try

                Using s As SqlCommand = New SqlCommand With {.CommandText = sQuery, .Connection = SQLConnect, .Transaction = T}
                    s.Parameters.AddRange(Params.ToArray)
                    Result.Item1 = s.ExecuteNonQuery()
                    If Result.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível editar Romaneio")

                    Result = UpPedidoVenda(T)
                    If Result.Item1 = 0 Then Throw New AGEClass.OutException(IIf(Result.Item3 <> "", Result.Item3, Result.Item2))
                End Using

                T.Commit()
                Result.Item2 = "Romaneio editado com sucesso"

            Catch ex As AGEClass.OutException
                ' Unlike InserirForm, the failure branches leave the Romaneio number on screen.
                T.Rollback()

            Catch ex As AGEClass.DataException
                T.Rollback()

                Result.Item1 = 0
                Result.Item2 = ex.Message
            Catch ex As Exception
                T.Rollback()

                Result.Item1 = 0
                Result.Item2 = "Não foi possível gravar Romaneio"
                Result.Item3 = ex.Message
            End Try
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Updates each row of dtPedidos inside the caller's transaction. It never commits or rolls
    ''' back, leaving that to the caller, and reports failure through Item1 = 0.
    ''' </summary>
    Private Function UpPedidoVenda(Trans As SqlTransaction) As (Integer, String, String)

        Dim Result As (Integer, String, String) = (0, "", "")

        Dim Cmps As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls("Header").Controls.OfType(Of Control).Concat(Me.Controls("PFooter").Controls.OfType(Of Control)), "insert", False, ".pv+")

        With Me.Controls("Dialog")
            Dim PnDialog = OForm.Controls.SelectCtrls(.Controls.OfType(Of Control), "insert", False, ".u+")
            Cmps = Cmps.Concat(PnDialog)
        End With

        Dim Params As List(Of SqlParameter) = New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Cmps, Params, False)
        Params.Add(New SqlParameter("@SerieRomaneio", Me.Controls("Header").Controls("RomaneioSerie").Text))

        Dim Valor As List(Of String) = (From X As Control In Cmps
                                        Select $"{OForm.XETag.AliasIns(X)}=@{X.Name}").ToList
        Valor.AddRange(New String() {"SerieRomaneio=@SerieRomaneio",
                                     "RomaneioItem=@RomaneioItem"})

        ' FreteCusto is bound per row, so each order gets its own freight cost, while the control
        ' values are the same for every order.
        Dim sQuery As String = String.Format("UpDate PedidoVenda Set FreteCusto=@FreteCusto,{0} Where Serie=@Serie And PedidoNr=@PedidoNr", String.Join(",", Valor))

        Try
            Using s As SqlCommand = New SqlCommand With {.CommandText = sQuery, .Connection = SQLConnect, .Transaction = Trans}
                For Each r As DataRow In dtPedidos.Rows
                    ' Clearing first detaches the shared SqlParameter objects so they can be added
                    ' again on the next pass, since a parameter cannot belong to two collections
                    ' or be added twice.
                    s.Parameters.Clear()
                    s.Parameters.AddRange(Params.ToArray)
                    s.Parameters.AddWithValue("@Serie", r("Serie"))
                    s.Parameters.AddWithValue("@PedidoNr", r("PedidoNr"))
                    ' RomaneioItem is the 1-based position in dtPedidos; for example, the third
                    ' row gets 3.
                    s.Parameters.AddWithValue("@RomaneioItem", dtPedidos.Rows.IndexOf(r) + 1)
                    s.Parameters.AddWithValue("@FreteCusto", r("FreteCusto"))

                    Result.Item1 = s.ExecuteNonQuery()
                    ' The first order that matches no row stops the loop; earlier updates stay
                    ' pending in the transaction for the caller to roll back.
                    If Result.Item1 = 0 Then _
                        Throw New AGEClass.DataException($"Não foi possível atualizar Pedido {r("Serie")}-{r("PedidoNr")}")
                Next
            End Using

        Catch Ex As AGEClass.DataException
            Result.Item1 = 0
            Result.Item2 = Ex.Message
        Catch Ex As Exception
            Result.Item1 = 0
            Result.Item2 = "Não foi possível atualizar de Pedido de Venda"
            Result.Item3 = Ex.Message
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Turns a freight percentage typed for the selected order into a cost. For example,
    ''' VMercadoria 2500 at 4 gives 2500 × 4 / 100 = 100, rounded to curDec.Total places. Returns
    ''' False when FGrade has no data.
    ''' </summary>
    Private Function PosaFrete(sender As TextBox) As Boolean
        If FGrade.DataSource Is Nothing Then Return False

        With DirectCast(sender.Parent, Panel)
            ' Text that cannot be parsed leaves the value at 0 instead of throwing.
            Dim Mercadoria As Decimal = 0 : Decimal.TryParse(FGrade.Rows(FGrade.CurrentRow.Index).Cells("VMercadoria").Value, Mercadoria)
            Dim nFrete As Decimal = 0 : Decimal.TryParse(sender.Text, nFrete)

            Dim nFreteOrig As Decimal = Math.Round((Mercadoria * nFrete) / 100, AGEDeclares.curDec.Total)
            .Controls("FreteCusto").Text = FormatNumber(nFreteOrig, AGEDeclares.curDec.Total)

            ' A zero percentage unchecks gerafrete and shows a zero goods value; any other value
            ' checks it and copies VMercadoria.
            If nFrete = 0 Then
                CType(.Controls("gerafrete"), Galdenix.Check).Checked = False
                .Controls("xMercadoria").Text = "0,00"
            Else
                CType(.Controls("gerafrete"), Galdenix.Check).Checked = True
                .Controls("xMercadoria").Text = FormatNumber(Mercadoria, AGEDeclares.curDec.Total)
            End If
        End With

        Return True
    End Function

    ''' <summary>
    ''' Inverse of PosaFrete: derives the percentage from a typed cost, e.g. 100 on 2500 gives 4,
    ''' rounded to curDec.Frete places. A zero goods value yields 0 instead of dividing by zero.
    ''' </summary>
    Private Function PosFreteCusto(sender As TextBox) As Boolean
        If FGrade.DataSource Is Nothing Then Return False

        With DirectCast(sender.Parent, Panel)
            Dim Mercadoria As Decimal = 0
            Dim nFrete As Decimal = 0

            Decimal.TryParse(FGrade.Rows(FGrade.CurrentRow.Index).Cells("VMercadoria").Value, Mercadoria)
            Decimal.TryParse(sender.Text, nFrete)
            Dim notFreteCarga As Decimal = If(Mercadoria <> 0, Math.Round(nFrete / Mercadoria * 100, AGEDeclares.curDec.Frete), 0D)
            .Controls("aFrete").Text = FormatNumber(notFreteCarga, AGEDeclares.curDec.Frete)

            If notFreteCarga = 0 Then
                CType(.Controls("gerafrete"), Galdenix.Check).Checked = False
                .Controls("xMercadoria").Text = "0,00"
            Else
                CType(.Controls("gerafrete"), Galdenix.Check).Checked = True
                .Controls("xMercadoria").Text = FormatNumber(Mercadoria, AGEDeclares.curDec.Total)
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Applies the Romaneio-wide percentage in aFreteR to the orders in dtPedidos, then recomputes
    ''' the totals row.
    ''' </summary>
    Private Sub RefreshFrete()
        Dim aFrete As Decimal = 0 : Decimal.TryParse(Me.Controls("PFooter").Controls("aFreteR").Text, aFrete)
        For Each r As DataRow In dtPedidos.Rows
            ' Orders with FreteFechado above 0 keep their own percentage and cost.
            If r("FreteFechado") > 0 Then
            Else
                ' CInt of True is -1 in Visual Basic, so Math.Abs turns GeraFrete into 1 or 0.
                ' Orders with the flag off get a 0 percentage and a 0 cost.
                r("aFrete") = aFrete * Math.Abs(CInt(r("GeraFrete")))
                ' The cost is not rounded here, unlike in the panel handlers; for example, 1234 at
                ' 2.5 gives 30.85.
                r("FreteCusto") = ((r("xMercadoria") * r("aFrete")) / 100)
            End If
        Next

        ' Recomputes dgHeader's row at rowtotal - 1, the same row the save methods read PesoBruto
        ' from.
        OGrid.Funcs.SumRowsCols(dgHeader, dtPedidos, clsPesquisa.rowtotal - 1)
    End Sub

    ''' <summary>
    ''' Romaneio-wide version of PosaFrete: cost = dgHeader first-row XMercadoria × percentage /
    ''' 100. For example, 10000 at 2 gives 200, and with FreteFechado 50 the FreteTotal is 250.
    ''' Returns True when FGrade has no data.
    ''' </summary>
    Private Function PosaFreteR(sender As TextBox) As Boolean
        If FGrade.DataSource Is Nothing Then Return True

        Dim Mercadoria As Decimal = 0
        Dim nFrete As Decimal = 0
        With DirectCast(sender.Parent, Panel)
            Decimal.TryParse(dgHeader.Rows(0).Cells("XMercadoria").Value, Mercadoria)
            Decimal.TryParse(sender.Text, nFrete)
            Dim nFreteCusto As Decimal = Math.Round(Mercadoria * nFrete / 100, AGEDeclares.curDec.Total)
            .Controls("FreteCustoR").Text = FormatNumber(nFreteCusto, AGEDeclares.curDec.Total)
            ' A blank FreteFechado is filled with 0,00 so the CDbl below has a number to convert.
            If .Controls("FreteFechado").Text = "" Then .Controls("FreteFechado").Text = "0,00"
            .Controls("FreteTotal").Text = FormatNumber(CDbl(nFreteCusto) + CDbl(.Controls("FreteFechado").Text), AGEDeclares.curDec.Total)
        End With
        ' RefreshFrete reads aFreteR from the footer, so the order rows receive the percentage now
        ' on screen.
        RefreshFrete()
        gbFrete = 1
        Return True
    End Function

    ''' <summary>
    ''' Inverse of PosaFreteR: derives aFreteR from a typed total cost, e.g. 200 on 10000 gives 2,
    ''' and RefreshFrete then spreads that percentage over the orders. FreteTotal uses the typed
    ''' cost, not a cost recomputed from the rounded percentage.
    ''' </summary>
    Private Function PosFreteCustoR(sender As TextBox) As Boolean
        If FGrade.DataSource Is Nothing Then Return False

        With DirectCast(sender.Parent, Panel)
            Dim Mercadoria = CDbl(dgHeader.Rows(0).Cells("XMercadoria").FormattedValue)
            Dim nFrete As Double = 0 : Double.TryParse(sender.Text, nFrete)

            ' IIf evaluates both branches, so the division runs even when Mercadoria is 0. With
            ' Double this raises no exception, and the 0 branch is the one returned.
            Dim notFreteCarga As Double = IIf(Mercadoria > 0, Math.Round(nFrete / Mercadoria * 100, AGEDeclares.curDec.Frete), 0)
            .Controls("aFreteR").Text = FormatNumber(notFreteCarga, AGEDeclares.curDec.Frete)
            If .Controls("FreteFechado").Text = "" Then .Controls("FreteFechado").Text = "0,00"
            .Controls("FreteTotal").Text = FormatNumber(nFrete + CDbl(.Controls("FreteFechado").Text), AGEDeclares.curDec.Total)
        End With
        RefreshFrete()
        gbFrete = 1
        Return True
    End Function

End Class
