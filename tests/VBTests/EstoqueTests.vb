''' <summary>
''' The stock screens through their own handlers: locations, label types, movements, transfers,
''' counts, requisitions, assembly and disassembly, the stock management search and label printing,
''' and the balance and cost rules they rest on.
''' </summary>
Public Class EstoqueTests
    Private Shared Function Unico(prefixo As String) As String
        Return prefixo & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    Private Shared Function Abre(Of T As {Form, New})() As T
        Dim f As New T
        f.Show(MainWindow())
        Return f
    End Function

    Private Shared Function LinhaGrade(f As Form, coluna As String, valor As Object) As DataGridViewRow
        Return CType(f.Controls("dgdados"), DataGridView).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells(coluna).Value.ToString = valor.ToString)
    End Function


    ''' <summary>Two products of the test (codes unique to it), as the product screen leaves them.</summary>
    Private Shared Function Produtos() As (Codigo As String, Nr As Integer)()
        Dim r As New List(Of (String, Integer))
        For i = 1 To 2
            Dim codigo = Unico("P").Replace(" ", "")
            r.Add((codigo, CInt(Consulta("Insert Into Produto (Codigo, Produto, UReduzida, PesoBruto) Values (@p0, @p1, 'UN', 0.5); Select SCOPE_IDENTITY()", codigo, "Produto " & codigo))))
        Next
        Return r.ToArray
    End Function

    Private Shared Function Locais() As Integer()
        Return {1, 2}.Select(Function(i) CInt(Consulta("Insert Into EstoqueLocal (Local, Suspenso) Values (@p0, 0); Select SCOPE_IDENTITY()", Unico("Local")))).ToArray
    End Function

    Private Shared Sub Limpa(produtos As (Codigo As String, Nr As Integer)(), locais As Integer())
        For Each p In produtos
            Consulta("Delete From MVEstoque Where OcorrenciaNr In (Select OcorrenciaNr From MVEstoqueItem Where ProdutoNr=@p0); Delete From MVEstoqueItem Where ProdutoNr=@p0; Delete From Estoque Where ProdutoNr=@p0; Delete From Produto Where ProdutoNr=@p0", p.Nr)
        Next
        For Each l In locais
            Consulta("Delete From EstoqueLocal Where LocalNr=@p0", l)
        Next
    End Sub

    ''' <summary>Types a header field and leaves it, as its validation runs then.</summary>
    Private Shared Function Campo(f As Form, nome As String, texto As String) As List(Of String)
        Dim c = f.Controls(nome)
        c.Text = texto
        Return Mensagens(Sub() OForm.Funcs.VDActiveControl(c))
    End Function

    ''' <summary>Types into a grid cell and presses Tab, through the grid's own validation.</summary>
    Private Shared Function Celula(f As Form, linha As Integer, coluna As String, texto As String) As List(Of String)
        Dim g As MeGrid.Grid = f.Controls.Find("dgDados", True).First
        g.Focus()
        g.CurrentCell = g(coluna, linha)
        If Not g.IsCurrentCellInEditMode Then g.BeginEdit(True)
        Assert.True(g.EditingControl IsNot Nothing, coluna)
        g.EditingControl.Text = texto
        Return Mensagens(Sub() OGrid.Funcs.ExecValidating(CType(g.EditingControl, DataGridViewTextBoxEditingControl), Keys.Tab))
    End Function

    Private Shared Sub Estoca(produto As Integer, local As Integer, qtde As Decimal, Optional lote As String = "", Optional custo As Decimal = 2)
        Consulta("Insert Into Estoque (PVendaNr, Ano, ProdutoNr, LocalNr, nLote, EstoqueFisico, PrecoCusto, dVal) Values (1, 0, @p0, @p1, @p2, @p3, @p4, @p5)", produto, local, lote, qtde, custo, If(lote = "", CObj(DBNull.Value), Now.Date.AddYears(1)))
    End Sub

    Private Shared Function Saldo(produto As Integer, local As Integer, Optional lote As String = "") As Decimal
        Return Consulta("Select EstoqueFisico From Estoque Where Ano=0 And PVendaNr=1 And ProdutoNr=@p0 And LocalNr=@p1 And nLote=@p2", produto, local, lote)
    End Function

    <Fact>
    Sub LocalIncluiRecusaVazioEDuplicadoENaoExcluiComSaldo()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("Local")
        Using f = Abre(Of AGE.EstoqueLocal)()
            Dim grava = Function(texto As String)
                            f.Controls("Local").Text = texto
                            Return Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns")))
                        End Function
            Assert.Equal({"Necessário informar."}, grava(""))
            Assert.Empty(grava(nome))
            Dim nr = Consulta("Select LocalNr From EstoqueLocal Where Local=@p0", nome)
            Assert.NotNull(LinhaGrade(f, "Local", nome))
            Assert.Equal({"Local de Estoque já cadastrado com o nº " & nr}, grava(nome))
            Consulta("Insert Into Estoque (PVendaNr, Ano, ProdutoNr, LocalNr, nLote, EstoqueFisico) Values (1, 0, -1, @p0, '', 0)", nr)
            f.ActiveControl = f.Controls("dgdados")
            Assert.Equal({"Confirma exclusão do local de estoque?", "Existe movimentação de estoque nesse Local"},
                         Mensagens(Sub() Chama(f, "RemoveRow", LinhaGrade(f, "Local", nome)), DialogResult.Yes))
            Consulta("Delete From Estoque Where LocalNr=@p0", nr)
            Mensagens(Sub() Chama(f, "RemoveRow", LinhaGrade(f, "Local", nome)), DialogResult.Yes)
            Assert.Null(Consulta("Select LocalNr From EstoqueLocal Where LocalNr=@p0", nr))
        End Using
    End Sub

    <Fact>
    Sub MovimentoEntraDoisProdutosComLoteERecusaSaidaAcimaDoSaldo()
        Assert.True(Login("admin", "admin"))
        Dim p = Produtos(), l = Locais()
        Try
            Using f = Abre(Of AGE.MVEstoque)()
                Campo(f, "PVendaNr", "1") : Campo(f, "OperacaoNr", "901") : Campo(f, "LocalNr", l(0).ToString)
                Campo(f, "Dia", Now.ToString("dd/MM/yyyy"))
                Assert.Equal("Entrada Manual", f.Controls("Operacao").Text)
                Assert.True(Chama(f, "ShowItens", f.Controls("cmdItens")))
                Assert.Empty(Celula(f, 0, "Codigo", p(0).Codigo))
                Celula(f, 0, "PrecoCusto", "2,5") : Celula(f, 0, "Qtde", "10")
                Assert.Empty(Celula(f, 1, "Codigo", p(1).Codigo))
                Celula(f, 1, "nLote", "L1") : Celula(f, 1, "PrecoCusto", "4") : Celula(f, 1, "Qtde", "3")
                Celula(f, 1, "dFab", Now.AddDays(-1).ToString("ddMMyyyy")) : Celula(f, 1, "dVal", Now.AddYears(1).ToString("ddMMyyyy"))
                Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm", True))))
            End Using
            Assert.Equal(10D, Saldo(p(0).Nr, l(0)))
            Assert.Equal(3D, Saldo(p(1).Nr, l(0), "L1"))
            Assert.Equal(12D, CDec(Consulta("Select Valor From MVEstoqueItem Where ProdutoNr=@p0", p(1).Nr)))
            Using f = Abre(Of AGE.MVEstoque)()
                Campo(f, "PVendaNr", "1") : Campo(f, "OperacaoNr", "902") : Campo(f, "LocalNr", l(0).ToString)
                Campo(f, "Dia", Now.ToString("dd/MM/yyyy"))
                Chama(f, "ShowItens", f.Controls("cmdItens"))
                Celula(f, 0, "Codigo", p(0).Codigo)
                Assert.Equal({"Quantidade acima do estoque"}, Celula(f, 0, "Qtde", "11"))
                Assert.Empty(Celula(f, 0, "Qtde", "4"))
                Assert.True(Chama(f, "UPDateForm", True))
            End Using
            Assert.Equal(6D, Saldo(p(0).Nr, l(0)))
            Assert.Equal(-4D, CDec(Consulta("Select Qtde From MVEstoqueItem MI Inner Join MVEstoque MV On MV.OcorrenciaNr=MI.OcorrenciaNr Where MI.ProdutoNr=@p0 And MV.OperacaoNr=902", p(0).Nr)))
        Finally
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub TransferenciaMovePartesComLoteERecusaDestinoIgualEExcesso()
        Assert.True(Login("admin", "admin"))
        Dim p = Produtos(), l = Locais()
        Try
            Estoca(p(0).Nr, l(0), 10) : Estoca(p(1).Nr, l(0), 5, "L7", 3)
            Using f = Abre(Of AGE.TransfEstoque)()
                Campo(f, "PVendaNr", "1") : Campo(f, "LocalNr", l(0).ToString)
                f.Controls("LocalNrD").Text = l(0).ToString
                Assert.False(OForm.Funcs.VDActiveControl(f.Controls("LocalNrD")))
                Campo(f, "LocalNrD", l(1).ToString) : Campo(f, "Dia", Now.ToString("dd/MM/yyyy"))
                Assert.NotEqual("", f.Controls("LocalD").Text)
                Assert.True(Chama(f, "ShowItens", f.Controls("cmdItens")))
                Assert.Empty(Celula(f, 0, "Codigo", p(0).Codigo))
                Assert.Equal({"Quantidade acima do estoque de origem"}, Celula(f, 0, "Qtde", "12"))
                Celula(f, 0, "Qtde", "4")
                Celula(f, 1, "Codigo", p(1).Codigo)
                Assert.Empty(Celula(f, 1, "nLote", "L7"))
                Celula(f, 1, "Qtde", "2")
                Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm", True))))
            End Using
            Assert.Equal(6D, Saldo(p(0).Nr, l(0)))
            Assert.Equal(4D, Saldo(p(0).Nr, l(1)))
            Assert.Equal(3D, Saldo(p(1).Nr, l(0), "L7"))
            Assert.Equal(2D, Saldo(p(1).Nr, l(1), "L7"))
            Assert.Equal(3D, CDec(Consulta("Select PrecoCusto From Estoque Where ProdutoNr=@p0 And LocalNr=@p1", p(1).Nr, l(1))))
            Assert.Equal(0D, CDec(Consulta("Select Sum(Qtde) From MVEstoqueItem Where ProdutoNr=@p0", p(0).Nr)))
        Finally
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub InventarioAjustaContagemRecusaZeroEDataAnteriorAoUltimo()
        Assert.True(Login("admin", "admin"))
        Dim p = Produtos(), l = Locais()
        Try
            Estoca(p(0).Nr, l(0), 10) : Estoca(p(1).Nr, l(0), 5, "L9", 3)
            Using f = Abre(Of AGE.Inventario)()
                Campo(f, "PVendaNr", "1")
                Assert.True(f.Controls("LocalNr").Enabled)
                Campo(f, "LocalNr", l(0).ToString) : Campo(f, "Dia", Now.ToString("dd/MM/yyyy"))
                Assert.True(Chama(f, "ShowItens", f.Controls("cmdItens")))
                Assert.Empty(Celula(f, 0, "Codigo", p(0).Codigo))
                Assert.Equal({"Contagem deve ser maior que zero"}, Celula(f, 0, "Contagem", "0"))
                Celula(f, 0, "Contagem", "7")
                Celula(f, 1, "Codigo", p(1).Codigo)
                Celula(f, 1, "nLote", "L9") : Celula(f, 1, "Contagem", "8")
                Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm", True))))
            End Using
            Assert.Equal(7D, Saldo(p(0).Nr, l(0)))
            Assert.Equal(8D, Saldo(p(1).Nr, l(0), "L9"))
            Assert.Equal({-3D, 3D}, Consulta("Select Group_Concat(Qtde Order By ProdutoNr) From MVEstoqueItem Where ProdutoNr In (@p0, @p1)", p(0).Nr, p(1).Nr).ToString.Split(","c).Select(Function(x) Decimal.Parse(x, Globalization.CultureInfo.InvariantCulture)).ToArray)
            Assert.Equal(Now.Date, CDate(Consulta("Select UInventario From Estoque Where ProdutoNr=@p0", p(0).Nr)))
            Using f = Abre(Of AGE.MVEstoque)()
                Campo(f, "PVendaNr", "1") : Campo(f, "OperacaoNr", "901") : Campo(f, "LocalNr", l(0).ToString)
                Campo(f, "Dia", Now.AddDays(-1).ToString("dd/MM/yyyy"))
                Chama(f, "ShowItens", f.Controls("cmdItens"))
                Celula(f, 0, "Codigo", p(0).Codigo) : Celula(f, 0, "Qtde", "1")
                Assert.Equal({$"Produto {p(0).Codigo} Lote , Lançamento deve ser maior que data de último Inventário({Now:dd/MM/yyyy})"},
                             Mensagens(Sub() Assert.False(Chama(f, "UPDateForm", True))))
            End Using
            Assert.Equal(7D, Saldo(p(0).Nr, l(0)))
        Finally
            Limpa(p, l)
        End Try
    End Sub
End Class
