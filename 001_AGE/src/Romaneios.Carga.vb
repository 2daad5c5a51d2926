' Loads orders for a route, totals freight in the footer, and changes the Liberado state of a
' Romaneio row, as part of the form class Romaneios. CargaRotaPedidos reads the Roteiros levels of
' the route typed in the Dialog panel into a TreeView. GetNodesWithoutChildren supplies each leaf
' path, and the caller's query runs once per leaf, appending to the shared dtPedidos table.
' CalcFreteCusto reads the dgHeader total row after SumRowsCols fills it from dtPedidos.
' ShowLiberaCarga and ShowReabreCarga run one UPDATE in a transaction and then refresh Status
' through StatusRomaneio, while ShowSeparaCarga, GetLocais and FindCodigo work on dtProdutos.
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient

Partial Public Class Romaneios
    Inherits Form

    ''' <summary>
    ''' QryRota must contain the literal marker [wRota], which is replaced by each leaf's AND
    ''' filters, and Pars is added to every per-leaf command. Results accumulate in dtPedidos
    ''' without clearing it first, and True is returned whenever no exception escapes.
    ''' </summary>
    Private Function CargaRotaPedidos(QryRota As String, Pars As List(Of SqlClient.SqlParameter)) As Boolean

        Dim dtRoteiro As New DataTable
        Dim QrySel = "Select Nivel,Descricao From Roteiros Where RotaNr=@RotaNr Order By Nivel"
        Using daSel = New SqlDataAdapter(QrySel, ETL.Global.SQLConnect)
            ' CDec throws if the RotaNr text is empty or not numeric, so a route number must be
            ' entered before loading.
            daSel.SelectCommand.Parameters.AddWithValue("@RotaNr", CDec(Me.Controls("Dialog").Controls("RotaNr").Text))
            daSel.Fill(dtRoteiro)
        End Using

        Dim tvRota As New TreeView
        Dim tnRoot As New TreeNode

        ' LastNode(i) holds the sibling index of the most recent node at depth i, so a row at
        ' depth d hangs under the last node seen at each shallower depth. This relies on the Nivel
        ' ordering listing parents before their children.
        Dim LastNode(4) As Integer
        For Each dr As DataRow In dtRoteiro.Rows
            ' Depth is the count of commas in Nivel. For example, a Nivel of 1,2,3 has two commas
            ' and is attached at the third level.
            Dim Nivel = Regex.Matches(dr("Nivel"), ",").Count
            Select Case Nivel
                Case 0
                    tnRoot = tvRota.Nodes.Add(dr("Descricao"))
                Case 1
                    tnRoot = tvRota.Nodes(LastNode(0)).Nodes.Add(dr("Descricao"))
                Case 2
                    tnRoot = tvRota.Nodes(LastNode(0)).Nodes(LastNode(1)).Nodes.Add(dr("Descricao"))
                Case 3
                    tnRoot = tvRota.Nodes(LastNode(0)).Nodes(LastNode(1)).Nodes(LastNode(2)).Nodes.Add(dr("Descricao"))
                Case 4
                    tnRoot = tvRota.Nodes(LastNode(0)).Nodes(LastNode(1)).Nodes(LastNode(2)).Nodes(LastNode(3)).Nodes.Add(dr("Descricao"))
            End Select
            LastNode(Nivel) = tnRoot.Index
        Next

        ' Only leaves become queries. A path A\B\C yields one query filtering Pais, UF and
        ' Municipio, so parent levels are never queried on their own.
        Dim lstNodeNull = GetNodesWithoutChildren(tvRota.Nodes)
        For Each nome In lstNodeNull
            ' FullPath joins the Descricao values with PathSeparator, so each segment lines up
            ' with one column of the where clause below.
            Dim strArray = nome.Split(tvRota.PathSeparator)

            Dim n = strArray.Count

            Dim where = ""
            ' The segment count picks the filter depth, adding Pais, UF, Municipio, Regiao and
            ' Bairro in that order. The aliases MU and ED must therefore exist in QryRota.
            Select Case n
                Case 0
                Case 1
                    where = " And MU.Pais=@wRota0"
                Case 2
                    where = " And MU.Pais=@wRota0 And MU.UF=@wRota1"
                Case 3
                    where = " And MU.Pais=@wRota0 And MU.UF=@wRota1 And MU.Municipio=@wRota2"
                Case 4
                    where = " And MU.Pais=@wRota0 And MU.UF=@wRota1 And MU.Municipio=@wRota2 And ED.Regiao=@wRota3"
                Case 5
                    where = " And MU.Pais=@wRota0 And MU.UF=@wRota1 And MU.Municipio=@wRota2 And ED.Regiao=@wRota3 And ED.Bairro=@wRota4"
            End Select

            Using DaPed = New SqlDataAdapter(QryRota.Replace("[wRota]", where), ETL.Global.SQLConnect)
                DaPed.SelectCommand.Parameters.AddRange(Pars.ToArray)
                ' Binds @wRota0 through @wRota{n-1} to the matching segments, capped at five to
                ' match the largest where clause.
                For k = 0 To Math.Min(n, 5) - 1
                    DaPed.SelectCommand.Parameters.AddWithValue($"@wRota{k}", strArray(k))
                Next
                DaPed.Fill(dtPedidos)
                ' Clearing detaches the caller's SqlParameter objects so they can be added to the
                ' next leaf's command, because a SqlParameter can belong to only one collection at
                ' a time.
                DaPed.SelectCommand.Parameters.Clear()
            End Using
        Next

        Return True

    End Function

    ''' <summary>
    ''' Walks the tree depth-first and returns the FullPath of every node with no children, in tree
    ''' order. An empty collection gives an empty list.
    ''' </summary>
    Private Function GetNodesWithoutChildren(nodes As TreeNodeCollection) As List(Of String)
        Dim noChildNodes As New List(Of String)

        For Each node As TreeNode In nodes
            If node.Nodes.Count = 0 Then
                noChildNodes.Add(node.FullPath)
            Else
                noChildNodes.AddRange(GetNodesWithoutChildren(node.Nodes))
            End If
        Next

        Return noChildNodes
    End Function

    Private Sub CalcFreteCusto()

        ' The total row index is one less than clsPesquisa.rowtotal. SumRowsCols fills that row
        ' from dtPedidos before its cells are read below.
        Dim TotalRow = clsPesquisa.rowtotal - 1

        OGrid.Funcs.SumRowsCols(dgHeader, dtPedidos, TotalRow)

        Dim Footer = Me.Controls("PFooter")

        Footer.Controls("FreteCustoR").Text = dgHeader.Rows(TotalRow).Cells("FreteCusto").FormattedValue
        Footer.Controls("FreteFechado").Text = dgHeader.Rows(TotalRow).Cells("FreteFechado").FormattedValue

        Dim FreteC = CDec(dgHeader.Rows(TotalRow).Cells("FreteCusto").Value)
        Dim FreteF = CDec(dgHeader.Rows(TotalRow).Cells("FreteFechado").Value)
        Dim Mercadoria = CDec(dgHeader.Rows(TotalRow).Cells("xMercadoria").Value)

        ' The percentage is freight cost over goods value; for example, FreteCusto 150 and
        ' xMercadoria 3000 give 150*100/3000 = 5. A zero or negative goods total shows 0 instead
        ' of dividing, and FreteTotal is computed the same way in both branches.
        If Mercadoria > 0D Then
            Footer.Controls("aFreteR").Text = FormatNumber(FreteC * 100 / Mercadoria, AGEDeclares.curDec.Frete)
            Footer.Controls("FreteTotal").Text = FormatNumber(FreteC + FreteF, AGEDeclares.curDec.Total)
        Else
            Footer.Controls("aFreteR").Text = FormatNumber(0.0, AGEDeclares.curDec.Frete)
            Footer.Controls("FreteTotal").Text = FormatNumber(FreteC + FreteF, AGEDeclares.curDec.Total)
        End If

        Footer = Nothing

    End Sub

    Private Sub ShowNoticia(sender As Object, msg As Object)

        ' The control's error attribute supplies alignment and padding as a comma list, and only
        ' the first two values are read. Appending ,3,2 makes 3 and 2 the defaults: an empty
        ' attribute becomes 3,2 after TrimStart, and an attribute of 1,5 yields alignment 1 and
        ' padding 5.
        Dim nError = OForm.XETag.Attribute(sender, "error") & ",3,2"
        Dim Error_() = nError.TrimStart(",").Split(",")

        Noticia.SetIconAlignment(sender, Convert.ToInt32(Error_(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(Error_(1)))

        Noticia.SetError(sender, msg)

    End Sub

    Private Function ShowSeparaCarga(sender As Galdenix.Button) As Boolean

        ' Products are loaded before the RomaneioColetor dialog opens, then cleared and reloaded
        ' afterwards so the counts entered in the dialog appear. The function always returns
        ' False.
        Call ShowProdutos(Me.Controls("Result").Controls("Botoeira").Controls("cmdProdutos"))

        My.Forms.RomaneioColetor.ShowDialog(Me)
        ' Disposing the default My.Forms instance makes the next access create a fresh form.
        My.Forms.RomaneioColetor.Dispose()

        dtProdutos.Rows.Clear()

        Call ShowProdutos(Me.Controls("Result").Controls("Botoeira").Controls("cmdProdutos"))

        Return False

    End Function

    ''' <summary>
    ''' Returns the LocalNr and Local of the first product row only when every row shares one
    ''' LocalNr. With no rows or several locations, the initial zero and empty text are kept.
    ''' </summary>
    Private Function GetLocais() As (Integer, String)

        Dim Local = (0, "")

        Dim Locais = dtProdutos.Rows.Cast(Of DataRow).Select(Function(r) r("Localnr")).Distinct
        Dim nLocais = Locais.Count

        If nLocais = 1 Then
            Local.Item1 = dtProdutos.Rows(0)("LocalNr")
            Local.Item2 = dtProdutos.Rows(0)("Local")
        End If

        Return Local

    End Function

    Private Function ShowLiberaCarga(sender As Galdenix.Button) As Boolean

        Dim ret = False

        ' When SeparaCargaRO is 1, release is blocked while any product's Contagem differs from
        ' its Qtde. For example, Qtde 10 with Contagem 8 counts as one mismatch.
        If Me.Controls("Header").Controls("SeparaCargaRO").Text = 1 Then

            Call ShowProdutos(Me.Controls("Result").Controls("Botoeira").Controls("cmdProdutos"))

            Dim nProd = dtProdutos.Rows.Cast(Of DataRow).Where(Function(dr) CDec(dr("Qtde")) <> CDec(dr("Contagem"))).Count

            If nProd > 0 Then
                MessageBox.Show($"Necessário realizar separação de carga.{vbCr}{vbCr}Existe(m) {nProd} produto(s) onde a separação é diferente do planejado para embarque.", "Liberar Carga",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return ret
            End If

        End If

        Dim msg = $"Confirma liberação do Romaneio?{vbCr}{vbCr}Após liberação nenhuma edição poderá ser feita no Romaneio e Pedidos."

        Dim Result = MessageBox.Show(msg, "Liberar Carga", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If Result = DialogResult.Yes Then

            ' commit gathers the rows affected, the message shown to the user and the exception
            ' text written to the log.
            Dim commit = (Aff:=0, Msg:="", Ex:="")

            SetUSer()

            Dim lstControles = New List(Of Control)
            Dim Pars As List(Of SqlClient.SqlParameter)

            With Me.Controls("Header")
                lstControles.Add(.Controls("RomaneioSerie"))
                lstControles.Add(.Controls("Romaneio"))
            End With

            With Me.Controls("Dialog")
                lstControles.Add(.Controls("UsuarioNr"))
            End With

            Pars = New List(Of SqlClient.SqlParameter)
            ' The query's @RomaneioSerie, @Romaneio and @UsuarioNr placeholders match these three
            ' controls, so CtrlsParameters has to produce parameters under those names.
            DBSQL.Funcs.CtrlsParameters(lstControles, Pars, False)

            ' LiberadoEm is the client clock formatted directly into the SQL text, not a
            ' parameter.
            Dim QryUpdate = $"UpDate Romaneio Set Liberado=1,LiberadoEm='{Now().ToString("yyyyMMdd HH:mm:ss")}',LiberadoPor=@UsuarioNr" & vbCrLf &
                            " Where Serie=@RomaneioSerie And Romaneio=@Romaneio"

            ' The transaction is begun on the shared connection, which must already be open. Zero
            ' rows affected becomes a DataException, so the update rolls back and shows its own
            ' message. Any other exception also rolls back and has its text logged together with
            ' the query.
            Using commandTransaction As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                Try
                    Using cmd = New SqlClient.SqlCommand() With {.CommandText = QryUpdate, .Connection = ETL.Global.SQLConnect, .Transaction = commandTransaction}
                        cmd.Parameters.AddRange(Pars.ToArray)
                        commit.Aff = cmd.ExecuteNonQuery
                        If commit.Aff = 0 Then Throw New AGEClass.DataException("Não foi possível Liberar Romaneio")
                    End Using
                    commandTransaction.Commit()
                Catch dex As AGEClass.DataException
                    commandTransaction.Rollback()
                    commit.Aff = 0
                    commit.Msg = dex.Message
                Catch ex As Exception
                    commandTransaction.Rollback()
                    commit.Aff = 0
                    commit.Msg = "Não foi possível Liberar Romaneio."
                    commit.Ex = ex.Message
                End Try
            End Using

            If commit.Msg <> "" Then MessageBox.Show(commit.Msg, "Liberar Carga", MessageBoxButtons.OK, MessageBoxIcon.Error)
            If commit.Ex <> "" Then DGCodes.AGESaveLog($"{Name}-ShowLiberaCarga", commit.Ex, QryUpdate)

            ' Success means at least one row was updated, and Status.Liberado follows that result
            ' before StatusRomaneio refreshes the form.
            ret = (commit.Aff > 0)

            Status.Liberado = ret
            StatusRomaneio()

        End If

        Return ret

    End Function

    ''' <summary>
    ''' Mirrors ShowLiberaCarga without the separation check: it sets Liberado=0 and stamps
    ''' ReabertoEm and ReabertoPor instead.
    ''' </summary>
    Private Function ShowReabreCarga(sender As Galdenix.Button) As Boolean

        Dim ret = False

        Dim msg = "Confirma reabertura do Romaneio?"

        Dim Result = MessageBox.Show(msg, "Reabre Carga", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If Result = DialogResult.Yes Then

            Dim commit = (Aff:=0, Msg:="", Ex:="")

            SetUSer()

            Dim lstControles = New List(Of Control)
            Dim Pars As List(Of SqlClient.SqlParameter)

            With Me.Controls("Header")
                lstControles.Add(.Controls("RomaneioSerie"))
                lstControles.Add(.Controls("Romaneio"))
            End With

            With Me.Controls("Dialog")
                lstControles.Add(.Controls("UsuarioNr"))
            End With

            Pars = New List(Of SqlClient.SqlParameter)
            DBSQL.Funcs.CtrlsParameters(lstControles, Pars, False)

            Dim QryUpdate = $"UpDate Romaneio Set Liberado=0,ReabertoEm='{Now().ToString("yyyyMMdd HH:mm:ss")}',ReabertoPor=@UsuarioNr" & vbCrLf &
                            " Where Serie=@RomaneioSerie And Romaneio=@Romaneio"

            Using commandTransaction As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                Try
                    Using cmd = New SqlClient.SqlCommand() With {.CommandText = QryUpdate, .Connection = ETL.Global.SQLConnect, .Transaction = commandTransaction}
                        cmd.Parameters.AddRange(Pars.ToArray)
                        commit.Aff = cmd.ExecuteNonQuery
                        If commit.Aff = 0 Then Throw New AGEClass.DataException("Não foi possível Reabrir Romaneio")
                    End Using
                    commandTransaction.Commit()
                Catch dex As AGEClass.DataException
                    commandTransaction.Rollback()
                    commit.Aff = 0
                    commit.Msg = dex.Message
                Catch ex As Exception
                    commandTransaction.Rollback()
                    commit.Aff = 0
                    commit.Msg = "Não foi possível Reabrir Romaneio"
                    commit.Ex = ex.Message
                End Try
            End Using

            If commit.Msg <> "" Then MessageBox.Show(commit.Msg, "Reabre Carga", MessageBoxButtons.OK, MessageBoxIcon.Error)
            If commit.Ex <> "" Then DGCodes.AGESaveLog($"{Name}-ShowReabreCarga", commit.Ex, QryUpdate)

            ret = (commit.Aff > 0)

            ' Not ret leaves Status.Liberado True when the reopen fails, since the row is then
            ' still released.
            Status.Liberado = Not ret
            StatusRomaneio()

        End If

        Return ret

    End Function

    ''' <summary>
    ''' Searches dtProdutos by its primary key of LocalNr, Codigo and nLote, which must be defined
    ''' or Find throws. On a miss, Produto is queried by Codigo and the first match is returned with
    ''' the requested nLote, Qtde 1 and Contagem 0. That row belongs to a separate table, not
    ''' dtProdutos, and Nothing is returned for an unknown code.
    ''' </summary>
    Private Function FindCodigo(LocalNr As Integer, Codigo As String, nLote As String) As DataRow
        Dim Row = dtProdutos.Rows.Find(New Object() {LocalNr, Codigo, nLote})
        If Row Is Nothing Then
            'Procura em todos os Produtos
            Dim dtProduto = New DataTable

            Dim SQLProd = "Select Codigo,Produto,ProdutoNr,@nLote nLote,1 Qtde,0 Contagem From Produto Where Codigo=@Codigo"
            Using daProduto = New SqlDataAdapter(SQLProd, ETL.Global.SQLConnect)
                ' If(...) turns Nothing into empty text so that each parameter always carries a
                ' value.
                daProduto.SelectCommand.Parameters.AddWithValue("@nLote", If(nLote, ""))
                daProduto.SelectCommand.Parameters.AddWithValue("@Codigo", If(Codigo, ""))
                daProduto.Fill(dtProduto)
            End Using
            If dtProduto.Rows.Count > 0 Then
                Row = dtProduto.Rows(0)
            End If
        End If
        Return Row
    End Function

End Class
