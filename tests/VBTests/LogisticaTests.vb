Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' The logistics screens through their own handlers: supply contracts and their delivery plan, the
''' lots of an order, stock reservation, loads (romaneios) with their picking collector, and shipping.
''' </summary>
Public Class LogisticaTests
    Private Function Abre(f As Form) As Form
        Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
        ' The window manager activates a form it shows (its rights are read on activation).
        If Not f.IsDisposed Then Chama(f, "OnActivated", EventArgs.Empty)
        Return f
    End Function

    Private Function Unico(prefixo As String) As String
        Return prefixo & Guid.NewGuid.ToString("N").Substring(0, 8).ToUpper
    End Function

    ''' <summary>Enters a field of an old-style screen (its Enter handler), types text and leaves it (Validating).</summary>
    Private Function Campo(f As Form, nome As String, texto As String) As Boolean
        Dim c As New AGE.AGEForms.FormControls
        c.TxtFocus(f.Controls(nome), EventArgs.Empty)
        f.Controls(nome).Text = texto
        Dim e As New CancelEventArgs
        Assert.Empty(Mensagens(Sub() c.TextValidating(f.Controls(nome), e)))
        Return Not e.Cancel
    End Function

    ''' <summary>Types into a grid cell of an old-style screen and presses Enter, as its ProcessCmdKey does.</summary>
    Private Function Celula(f As Form, grade As String, nLinha As Integer, coluna As String, texto As String) As Boolean
        Dim g As DataGridView = f.Controls(grade)
        g.Focus()
        g.CurrentCell = g.Rows(nLinha).Cells(coluna)
        If Not g.IsCurrentCellInEditMode Then Assert.True(g.BeginEdit(True))
        g.EditingControl.Text = texto
        Dim ok As Boolean
        Assert.Empty(Mensagens(Sub() ok = Not New AGE.AGEGrid.DGV().CellTabEnter(g.CurrentCell, New KeyEventArgs(Keys.Enter))))
        Return ok
    End Function

    ''' <summary>A product (code, price and weights of company 1); removed by LimpaProdutos.</summary>
    Private Function Produto(codigo As String, preco As Decimal) As Integer
        Dim nr = CInt(Consulta("Insert Into Produto (Codigo, Produto, UReduzida, UNCom, PesoLiquido, PesoBruto) Values (@p0, @p0, 'UN', 'UN', 1, 1.5); Select SCOPE_IDENTITY()", codigo))
        Consulta("Insert Into ProdutoEmpresa (PVendaNr, ProdutoNr, PrecoCusto, PrecoVenda) Values (1, @p0, @p1, @p2)", nr, preco / 2, preco)
        Return nr
    End Function

    ''' <summary>A customer (Colaborador with its Cliente row).</summary>
    Private Function Cliente(nome As String) As Integer
        Dim nr = CInt(Consulta("Insert Into Colaborador (Colaborador, NomeCurto, Pessoa) Values (@p0, @p0, 'J'); Select SCOPE_IDENTITY()", nome))
        Consulta("Insert Into Cliente (ColaboradorNr) Values (@p0)", nr)
        Return nr
    End Function

    Private Sub LimpaCadastros(prefixo As String)
        Consulta("Delete From ProdutoEmpresa Where ProdutoNr In (Select ProdutoNr From Produto Where Codigo Like @p0);
                  Delete From Produto Where Codigo Like @p0;
                  Delete From Cliente Where ColaboradorNr In (Select ColaboradorNr From Colaborador Where Colaborador Like @p0);
                  Delete From Colaborador Where Colaborador Like @p0; Delete From CFOPUso Where Uso Like @p0", prefixo & "%")
    End Sub


    ''' <summary>Runs acao; the support dialog (FApoio) it opens is filled by preenche, and every message box is
    ''' answered Yes. Returns the messages.</summary>
    Private Function ComApoio(acao As Action, preenche As Action(Of Form)) As List(Of String)
        Dim vistas As New List(Of String), feito = False
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form).ToList()
                                       If f.GetType.Name = "MessageBoxForm" Then
                                           vistas.Add(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                                           f.DialogResult = DialogResult.Yes
                                       ElseIf TypeOf f Is AGE.FApoio AndAlso f.Visible AndAlso Not feito Then
                                           feito = True
                                           preenche(f)
                                       End If
                                   Next
                               End Sub
            t.Start()
            acao()
        End Using
        Return vistas
    End Function

    ''' <summary>Clicks a button of an old-style screen (its callfunction through FormControls.ClickControl).</summary>
    Private Sub Clica(f As Form, nome As String)
        Call New AGE.AGEForms.FormControls().ClickControl(f.Controls(nome), EventArgs.Empty)
    End Sub

    ''' <summary>Fills the date of the start/close dialog and confirms it.</summary>
    Private Function DataApoio(nome As String, dia As Date) As Action(Of Form)
        Return Sub(d) d.BeginInvoke(Sub()
                                        Dim c As New AGE.AGEForms.FormControls
                                        c.TxtFocus(d.Controls(nome), EventArgs.Empty)
                                        d.Controls(nome).Text = dia.ToString("dd/MM/yyyy")
                                        c.TextValidating(d.Controls(nome), New CancelEventArgs)
                                        ' Enter moves on to the dialog's button, which the user clicks.
                                        c.TxtLost(d.Controls(nome), EventArgs.Empty)
                                        d.ActiveControl = d.Controls("cmdOK")
                                        c.ClickControl(d.Controls("cmdOK"), EventArgs.Empty)
                                        ' A refused date leaves the dialog open: the user closes it.
                                        If d.Visible Then Chama(d, "lbClose_Click", d.Controls("lbClose"), EventArgs.Empty)
                                    End Sub)
    End Function

    ''' <summary>Runs acao; the report it opens (FReport) is read and closed: its data sources and their row counts.</summary>
    Private Function ComRelatorio(acao As Action) As List(Of String)
        Dim fontes As New List(Of String)
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f In Application.OpenForms.OfType(Of AGE.FReport).Where(Function(x) x.Visible).ToList()
                                       For Each ds In CType(f.Controls.Find("Report", True).First, Microsoft.Reporting.WinForms.ReportViewer).LocalReport.DataSources
                                           fontes.Add(ds.Name & ":" & CType(ds.Value, DataTable).Rows.Count)
                                       Next
                                       f.Close()
                                   Next
                               End Sub
            t.Start()
            acao()
        End Using
        Return fontes
    End Function

    ''' <summary>A started contract (serie 1) of two products for the customer: 100 of the first and 50 of the second.</summary>
    Private Function ContratoIniciado(cliente As Integer, uso As Object, p1 As Integer, p2 As Integer) As Object
        Dim nr = Consulta("Select IsNull(Max(ContratoNr),0)+1000 From ContratoVenda Where Serie=1")
        Consulta("Insert Into ContratoVenda (Serie, ContratoNr, PVendaNr, ColaboradorNr, OperacaoNr, UsoNr, Transporte, EmitidoEm, TerminoP, Inicio) Values (1, @p0, 1, @p1, 1, @p2, 9, @p3, @p4, @p3);
                  Insert Into ContratoVItem (Serie, ContratoNr, Item, ProdutoNr, Qtde, PrecoVenda) Values (1, @p0, 1, @p5, 100, 10), (1, @p0, 2, @p6, 50, 4.5)", nr, cliente, uso, Today, Today.AddDays(60), p1, p2)
        Return nr
    End Function

    ''' <summary>A sale order (serie 1) of company 1 for the customer, with items (product, quantity); removed by LimpaPedido.</summary>
    Private Function Pedido(cliente As Integer, ParamArray itens() As Object) As Decimal
        Dim nr = CDec(Consulta("Select IsNull(Max(Floor(PedidoNr)),0)+1000 From PedidoVenda Where Serie=1"))
        Consulta("Insert Into PedidoVenda (Serie, PedidoNr, PVendaNr, MovimentoNr, OperacaoNr, ColaboradorNr, EmitidoEm, PrevisaoEntrega, GeraEstoque, VMercadoria, PesoBruto) Values (1, @p0, 1, 1, 1, @p1, @p2, @p2, 1, 100, 10)", nr, cliente, Today)
        For i = 0 To itens.Length - 1 Step 2
            Consulta("Insert Into PedidoVItem (Serie, PedidoNr, Item, ProdutoNr, Qtde, PrecoVenda, VMercadoria) Values (1, @p0, @p1, @p2, @p3, 1, @p3)", nr, i \ 2 + 1, itens(i), itens(i + 1))
        Next
        Return nr
    End Function

    Private Sub LimpaPedido(nr As Decimal)
        Consulta("Delete From PedidoLote Where Serie=1 And PedidoNr=@p0; Delete From PedidoVItem Where Serie=1 And PedidoNr=@p0; Delete From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr)
    End Sub

    Private Sub LimpaContrato(nr As Object)
        Consulta("Delete From ContratoVPlan Where Serie=1 And ContratoNr=@p0; Delete From ContratoVItem Where Serie=1 And ContratoNr=@p0; Delete From ContratoVenda Where Serie=1 And ContratoNr=@p0", nr)
    End Sub

    ''' <summary>The contract screen with company, dates, customer, operation and use entered, as a user fills them.</summary>
    Private Function AbreContrato(cliente As Integer, uso As Object) As Form
        Dim f = Abre(New AGE.ContratoVenda)
        Assert.True(Campo(f, "PVendaNr", "1"))
        Assert.True(Campo(f, "EmitidoEm", Today.ToString("dd/MM/yyyy")))
        Assert.True(Campo(f, "TerminoP", Today.AddDays(90).ToString("dd/MM/yyyy")))
        Assert.True(Campo(f, "ColaboradorNr", cliente.ToString))
        f.Controls("Operacao").Text = "Venda" : f.Controls("OperacaoNr").Text = "1"
        f.Controls("Uso").Text = "Revenda" : f.Controls("UsoNr").Text = uso.ToString
        Return f
    End Function

    <Fact>
    Sub ContratoGravaDoisProdutosIniciaEEncerra()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("CT")
        Dim p1 = Produto(p & "A", 10D), p2 = Produto(p & "B", 4.5D), cl = Cliente(p & " Cliente")
        Dim uso = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", p & " Uso")
        Dim nr As Object = Nothing
        Try
            Using f = AbreContrato(cl, uso)
                Assert.True(Celula(f, "FGrade", 2, "Codigo", p & "A"))
                Assert.True(Celula(f, "FGrade", 2, "Qtde", "100"))
                Assert.True(Celula(f, "FGrade", 3, "Codigo", p & "B"))
                Assert.True(Celula(f, "FGrade", 3, "Qtde", "50"))
                Dim msgs = Mensagens(Sub() Chama(f, "UPDateForm"))
                nr = Consulta("Select Max(ContratoNr) From ContratoVenda Where ColaboradorNr=@p0", cl)
                Assert.Equal({"Contrato gravado com o Nº.: " & nr.ToString}, msgs)
                Assert.Equal(1225D, CDec(Consulta("Select VMercadoria From ContratoVenda Where Serie=1 And ContratoNr=@p0", nr)))
                Assert.Equal(2, CInt(Consulta("Select Count(*) From ContratoVItem Where Serie=1 And ContratoNr=@p0", nr)))
                ' The saved contract, loaded by its number, starts on the day chosen in the dialog.
                Assert.True(Campo(f, "ContratoNr", nr.ToString))
                Assert.Equal(p & "B", CType(f.Controls("FGrade"), DataGridView).Rows(3).Cells("Codigo").Value)
                ' The same product twice is refused.
                Assert.False(Celula(f, "FGrade", 4, "Codigo", p & "A"))
                ' The report lists the contract and its two products.
                Dim c As New AGE.AGEForms.FormControls
                c.ClickBrowse(f.Controls("cmdReport"), EventArgs.Empty)
                Assert.Equal({"Cabecalho:1", "Corpo:2"}, ComRelatorio(Sub() c.DGVNavKeyDown(f.Controls("fgBrowse"), New KeyEventArgs(Keys.Enter))))
                Assert.True(f.Controls("cmdIniciar").Enabled)
                Assert.Equal({"Confirma o Inicio do Contrato?", "Contrato iniciado!"}, ComApoio(Sub() Clica(f, "cmdIniciar"), DataApoio("Iniciar", Today)))
                Assert.Equal(Today, CDate(Consulta("Select Inicio From ContratoVenda Where Serie=1 And ContratoNr=@p0", nr)))
                ' Loaded again (F3 clears the screen), a close before the start is refused; on the start day it
                ' closes the contract.
                Chama(f, "CancelInput")
                Assert.True(Campo(f, "ContratoNr", nr.ToString))
                Assert.True(f.Controls("cmdEncerrar").Enabled)
                Assert.Equal({"Encerramento deve ser maior igual Inicio."}, ComApoio(Sub() Clica(f, "cmdEncerrar"), DataApoio("Encerrar", Today.AddDays(-1))))
                Assert.True(IsDBNull(Consulta("Select Termino From ContratoVenda Where Serie=1 And ContratoNr=@p0", nr)))
                Assert.Equal({"Confirma o Encerramento do Contrato?", "Encerramento gravado."}, ComApoio(Sub() Clica(f, "cmdEncerrar"), DataApoio("Encerrar", Today)))
                Assert.Equal(Today, CDate(Consulta("Select Termino From ContratoVenda Where Serie=1 And ContratoNr=@p0", nr)))
            End Using
        Finally
            If nr IsNot Nothing Then LimpaContrato(nr)
            LimpaCadastros(p)
        End Try
    End Sub
    <Fact>
    Sub PlanoDeEntregaPlanejaDoisDiasELimpa()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("PL")
        Dim p1 = Produto(p & "A", 10D), p2 = Produto(p & "B", 4.5D), cl = Cliente(p & " Cliente")
        Dim uso = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", p & " Uso")
        Dim nr = ContratoIniciado(cl, uso, p1, p2)
        Dim d1 = Today.AddDays(1).ToString("yyyyMMdd"), d2 = Today.AddDays(2).ToString("yyyyMMdd")
        Try
            Using f = Abre(New AGE.PlanEntrega)
                Assert.True(Campo(f, "ContratoNr", nr.ToString))
                Dim g As DataGridView = f.Controls("FGrade")
                Assert.Equal(2, g.Rows.Count)
                Assert.Equal(p & " Cliente", f.Controls("Colaborador").Text)
                ' 30 of the first product tomorrow and 20 of the second the day after.
                Assert.True(Celula(f, "FGrade", 0, d1, "30"))
                Assert.True(Celula(f, "FGrade", 1, d2, "20"))
                Assert.Equal(70D, CDec(g.Rows(0).Cells("Saldo").Value))
                Assert.Equal(30D, CDec(Consulta("Select Qtde From ContratoVPlan Where Serie=1 And ContratoNr=@p0 And ProdutoNr=@p1 And PedidoNr=-1", nr, p1)))
                ' More than the balance is refused; a cleared day deletes its plan.
                Assert.False(Celula(f, "FGrade", 0, d2, "80"))
                Assert.True(Celula(f, "FGrade", 1, d2, ""))
                Assert.Equal(0, CInt(Consulta("Select Count(*) From ContratoVPlan Where Serie=1 And ContratoNr=@p0 And ProdutoNr=@p1", nr, p2)))
                ' Planned again: the search shows what was saved.
                Chama(f, "cmdPesquisar_Click", f.Controls("cmdPesquisar"), EventArgs.Empty)
                Assert.Equal(30D, CDec(g.Rows(0).Cells(d1).Value))
                Assert.Equal(70D, CDec(g.Rows(0).Cells("Saldo").Value))
            End Using
        Finally
            LimpaContrato(nr)
            LimpaCadastros(p)
        End Try
    End Sub
    <Fact>
    Sub PedidoLotesIncluiRecusaExcessoEExclui()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("LT")
        Dim p1 = Produto(p & "A", 10D), p2 = Produto(p & "B", 4.5D), cl = Cliente(p & " Cliente")
        Dim nr = Pedido(cl, p1, 100D, p2, 40D)
        Try
            Using f = Abre(New AGE.PVLote)
                Assert.Equal("1", f.Controls("Serie").Text)
                Assert.True(Campo(f, "PedidoNr", nr.ToString))
                Dim itens As DataGridView = f.Controls("fgItens"), lotes As DataGridView = f.Controls("FGrade")
                Assert.Equal(2, itens.Rows.Count)
                ' 60 of the first item from lot A, 40 from lot B.
                itens.CurrentCell = itens.Rows(0).Cells("Codigo")
                For Each l In {({"A", "60"}), ({"B", "40"})}
                    f.Controls("nLote").Text = p & l(0) : f.Controls("Qtde").Text = l(1)
                    Assert.Empty(Mensagens(Sub() Chama(f, "cmdIns_Click", f.Controls("cmdIns"), EventArgs.Empty)))
                Next
                Assert.Equal(100D, CDec(Consulta("Select Sum(Qtde) From PedidoLote Where Serie=1 And PedidoNr=@p0 And Item=1", nr)))
                Assert.Equal(p & "B", lotes.Rows(1).Cells("nLote").Value)
                ' One more unit would pass the item's quantity.
                f.Controls("nLote").Text = p & "C" : f.Controls("Qtde").Text = "1"
                Assert.Equal({"Somatória de Lotes > Qtde do Item."}, Mensagens(Sub() Chama(f, "cmdIns_Click", f.Controls("cmdIns"), EventArgs.Empty)))
                ' Lot A deleted from the grid (Delete key, confirmed).
                lotes.CurrentCell = lotes.Rows(0).Cells("nLote")
                Assert.Equal({"Confirma exclusão do Lote?"}, Mensagens(Sub() Chama(f, "FGrade_KeyDown", lotes, New KeyEventArgs(Keys.Delete)), DialogResult.Yes))
                Assert.Equal(p & "B", Consulta("Select nLote From PedidoLote Where Serie=1 And PedidoNr=@p0", nr))
            End Using
        Finally
            LimpaPedido(nr)
            LimpaCadastros(p)
        End Try
    End Sub
End Class
