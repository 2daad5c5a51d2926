Imports System.ComponentModel

''' <summary>
''' The production screens through their own handlers: resources, downtime and scrap reasons, the
''' product structure with its cost roll-up and change alert, production orders and their explosion,
''' production and stoppage reporting, quality specifications and the production management searches.
''' </summary>
Public Class ProducaoTests
    ''' <summary>
    ''' Builds a per-run unique code from the prefix plus the first 8 hex digits of a new GUID,
    ''' upper-cased (for example "REC" followed by eight characters such as "3F2A9C1B"). Every row a
    ''' test creates carries this code, so Limpa can later find and delete those rows with a LIKE on
    ''' the prefix.
    ''' </summary>
    Private Function Unico(prefixo As String) As String
        Return prefixo & Guid.NewGuid.ToString("N").Substring(0, 8).ToUpper
    End Function

    ''' <summary>Enters a field of an old-style screen (its Enter handler), types text and leaves it (Validating).</summary>
    Private Function Campo(f As Form, nome As String, texto As String) As Boolean
        ' The handlers run in the same order a user triggers them: the Enter handler (TxtFocus)
        ' first, then the text is typed, then Validating. A field validated without its focus step
        ' would skip whatever the screen prepares on entry.
        Dim c As New AGE.AGEForms.FormControls
        c.TxtFocus(f.Controls(nome), EventArgs.Empty)
        f.Controls(nome).Text = texto
        Dim e As New CancelEventArgs
        ' A fresh CancelEventArgs starts with Cancel False, so the return value is True unless
        ' TextValidating cancels, which is how a screen refuses a value. Tests use Assert.False on
        ' this result to check refusals.
        c.TextValidating(f.Controls(nome), e)
        Return Not e.Cancel
    End Function

    ''' <summary>Types into a grid cell of an old-style screen and presses Enter, as its ProcessCmdKey does.</summary>
    Private Function Celula(f As Form, grade As String, nLinha As Integer, coluna As String, texto As String) As Boolean
        ' The cell is selected and put into edit mode before text is written, because text can
        ' only be typed through EditingControl, which exists only while a cell is being edited.
        Dim g As DataGridView = f.Controls(grade)
        g.Focus()
        g.CurrentCell = g.Rows(nLinha).Cells(coluna)
        If Not g.IsCurrentCellInEditMode Then Assert.True(g.BeginEdit(True))
        g.EditingControl.Text = texto
        ' CellTabEnter is negated, so Celula returns True when the grid accepts the entry. Callers
        ' assert False for a repeated component or for the product itself.
        Return Not New AGE.AGEGrid.DGV().CellTabEnter(g.CurrentCell, New KeyEventArgs(Keys.Enter))
    End Function

    ''' <summary>Products (code, company cost), resources (name, value) for a structure; removed by Limpa.</summary>
    Private Function Produto(codigo As String, custo As Decimal, Optional capacidade As Decimal = 0) As Integer
        ' The code is used as both Codigo and product name, version 0, and the new key comes back
        ' from SCOPE_IDENTITY. CInt turns the scalar into the Integer that structure and order
        ' rows reference.
        Dim nr = CInt(Consulta("Insert Into Produto (Codigo, Produto, UReduzida, VersaoNr, PesoLiquido, PesoBruto, GrupoNr) Values (@p0, @p0, 'UN', 0, 1, 1.5, 1); Select SCOPE_IDENTITY()", codigo))
        ' Each product gets a company-1 row holding its cost, CustoEstrutura 1 and a capacity. The
        ' capacity defaults to 0; only the finished product gets 100, the figure fixed resources
        ' are spread over.
        Consulta("Insert Into ProdutoEmpresa (PVendaNr, ProdutoNr, PrecoCusto, CustoEstrutura, Capacidade) Values (1, @p0, @p1, 1, @p2)", nr, custo, capacidade)
        Return nr
    End Function

    Private Function Recurso(nome As String, valor As Decimal) As Integer
        ' Resources are created with Tipo 1 and unit 'H'. The name carries the test prefix so
        ' Limpa can remove them with the products.
        Return CInt(Consulta("Insert Into Recursos (Tipo, Recurso, Valor, Unidade) Values (1, @p0, @p1, 'H'); Select SCOPE_IDENTITY()", nome, valor))
    End Function

    Private Sub Limpa(prefixo As String)
        ' Child rows (structure, cost lines, company rows) are deleted before the Produto rows
        ' they point to. The single "%" pattern removes every product whose code starts with the
        ' prefix, so A, C1, C2 and S all go in one call.
        Consulta("Delete From ProdutoEstru Where ProdutoNr In (Select ProdutoNr From Produto Where Codigo Like @p0);
                  Delete From ProdutoCusto Where ProdutoNr In (Select ProdutoNr From Produto Where Codigo Like @p0);
                  Delete From ProdutoEmpresa Where ProdutoNr In (Select ProdutoNr From Produto Where Codigo Like @p0);
                  Delete From Produto Where Codigo Like @p0; Delete From Recursos Where Recurso Like @p0", prefixo & "%")
    End Sub

    ''' <summary>A product with a structure of two components and two resources (the second fixed).</summary>
    Private Function ComEstrutura(p As String) As Integer
        ' This matches the structure EstruturaGravaCustoEAvisaPorEmail enters by hand: capacity
        ' 100 on the finished product, components costing 8,50 and 40. It is inserted directly so
        ' order tests don't depend on the structure screen.
        Dim pa = Produto(p & "A", 0, 100), c1 = Produto(p & "C1", 8.5D), c2 = Produto(p & "C2", 40D)
        Dim r1 = Recurso(p & "R1", 45.5D), r2 = Recurso(p & "R2", 200D)
        ' Component quantities are 2,5 and 0,1. R1 is a variable 0,05 per unit and R2 is fixed at
        ' 1 (Fixo=1). TemEstrutura=1 is set as well, since the order screen refuses products
        ' without a structure, as the refusal test shows.
        Consulta("Insert Into ProdutoEstru (ProdutoNr, VersaoNr, Item, ProdutoNre, Qtde) Values (@p0, 0, 1, @p1, 2.5), (@p0, 0, 2, @p2, 0.1);
                  Insert Into ProdutoCusto (ProdutoNr, VersaoNr, Item, RecursoNr, Qtde, Fixo) Values (@p0, 0, 1, @p3, 0.05, 0), (@p0, 0, 2, @p4, 1, 1);
                  Update Produto Set TemEstrutura=1 Where ProdutoNr=@p0", pa, c1, c2, r1, r2)
        Return pa
    End Function

    Private Sub LimpaOrdem(nr As Object)
        ' The order's inputs and resources are deleted before the order row itself.
        Consulta("Delete From OPInsumo Where OPNr=@p0; Delete From OPRecurso Where OPNr=@p0; Delete From OrdemProducao Where OPNr=@p0", nr)
    End Sub

    ''' <summary>An open order (serie 1) of the structured product, 100 with 5% allowed over, into a new location.</summary>
    Private Function Ordem(p As String, pa As Integer, ByRef local As Object) As Object
        ' A new stock location is created and returned through ByRef. The caller can then pass it
        ' to LimpaApontamentos, which deletes the stock and the location.
        local = Consulta("Insert Into EstoqueLocal (Local) Values (@p0); Select SCOPE_IDENTITY()", p)
        ' The order number is taken 1000 past the highest existing one, for example 1057 when the
        ' maximum is 57, or 1000 on an empty table. It does not use the Contadores counter, which
        ' OrdemProducaoExplodeEGravaNumerada checks.
        Dim nr = Consulta("Select IsNull(Max(OPNr),0)+1000 From OrdemProducao")
        ' Quantity 100 with VariacaoProd 5 gives the 105 ceiling that the reporting refusal test
        ' expects. Serie '1', company 1, operation 1 and today's date match what AbreApontamento
        ' enters.
        Consulta("Insert Into OrdemProducao (OPSerie, OPNr, PVendaNr, ProdutoNr, VersaoNr, Qtde, VariacaoProd, EmitidoEm, OperacaoNr, LocalNr, nLote) Values ('1', @p0, 1, @p1, 0, 100, 5, @p2, 1, @p3, '')", nr, pa, Today, local)
        Return nr
    End Function

    Private Sub LimpaApontamentos(nr As Object, local As Object)
        ' Movement items are deleted before their movements, and stock rows before their location.
        ' LimpaOrdem runs last, because the movements refer to the order.
        Consulta("Delete From MVEstoqueItem Where OcorrenciaNr In (Select OcorrenciaNr From MVEstoque Where OPNr=@p0); Delete From MVEstoque Where OPNr=@p0;
                  Delete From Estoque Where LocalNr=@p1; Delete From EstoqueLocal Where LocalNr=@p1", nr, local)
        LimpaOrdem(nr)
    End Sub

    ''' <summary>The reporting screen on today, shift 3, with an order and the produced quantity and times entered.</summary>
    Private Function AbreApontamento(nr As Object, qtde As String, inicio As String, termino As String) As Form
        ' Fields go in screen order: day and shift, then the order number (which loads the
        ' product, as ApontamentoMove checks through Codigo), then quantity and times. Times are
        ' typed as four digits, for example "0800".
        Dim f = Abre(New AGE.OPApontamento)
        Assert.True(Campo(f, "Dia", Today.ToString("dd/MM/yyyy")))
        Assert.True(Campo(f, "Turno", "3"))
        Assert.True(Campo(f, "OPNr", nr.ToString))
        Assert.True(Campo(f, "Qtde", qtde))
        Assert.True(Campo(f, "hInicio", inicio))
        Assert.True(Campo(f, "hTermino", termino))
        Return f
    End Function

    ''' <summary>The structure screen with product and company chosen, as a user enters them.</summary>
    Private Function AbreEstrutura(codigo As String) As Form
        ' The product code goes in first and the company after it. The structure and cost then
        ' load for that product in company 1.
        Dim f = Abre(New AGE.ProdutoEstru)
        Assert.True(Campo(f, "Codigo", codigo))
        Assert.True(Campo(f, "PVendaNr", "1"))
        Return f
    End Function

    <Fact>
    Sub RecursoIncluiRecusaDuplicadoEmUsoNaoExclui()
        ' Every test logs in as admin first.
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("REC")
        Using f = Abre(New AGE.RecursoProd)
            ' Descricao is made the active control before VDActiveControl runs, so that validation
            ' applies to it. It fills Tipo with "1" for "Máquina", as the next assert shows.
            f.ActiveControl = f.Controls("Descricao")
            f.Controls("Descricao").Text = "Máquina"
            Assert.True(Chama(f, "VDActiveControl"))
            Assert.Equal("1", f.Controls("Tipo").Text)
            ' The value is typed with a decimal comma ("45,50") and is expected to be stored as
            ' 45,5.
            Assert.Empty(Grava(f, "Recurso", nome, "Valor", "45,50", "Unidade", "H"))
            Dim nr = Consulta("Select RecursoNr From Recursos Where Recurso=@p0", nome)
            Assert.Equal(45.5D, CDec(Consulta("Select Valor From Recursos Where RecursoNr=@p0", nr)))
            Assert.Equal("Máquina", Linha(f, "Recurso", nome).Cells("Descricao").Value)
            ' A double-click loads the row for editing. Clearing RecursoNr in the next save turns
            ' it into a new record with the same name, which must be refused with the existing
            ' number.
            Chama(f, "DG_DblClick", Linha(f, "Recurso", nome))
            Assert.Equal({"Recurso já cadastrado com o nº " & nr}, Grava(f, "RecursoNr", "", "Recurso", nome, "Valor", "1"))
            Dim pa = Produto(nome, 0)
            ' A cost line referencing the resource makes its deletion refused. The test expects
            ' the confirmation and then the message naming the product.
            Consulta("Insert Into ProdutoCusto (ProdutoNr, VersaoNr, Item, RecursoNr, Qtde) Values (@p0, 0, 1, @p1, 1)", pa, nr)
            Try
                f.ActiveControl = f.Controls("dgdados")
                Assert.Equal({"Confirma exclusão do Recurso?", "Produto " & nome & ", contém este Recurso na Tabela Produto Custo"}, Mensagens(Sub() Chama(f, "RemoveRow", Linha(f, "Recurso", nome)), DialogResult.Yes))
            Finally
                ' The referencing product is removed in Finally, whatever the refusal did. The
                ' second RemoveRow can then delete the resource.
                Consulta("Delete From ProdutoCusto Where ProdutoNr=@p0; Delete From ProdutoEmpresa Where ProdutoNr=@p0; Delete From Produto Where ProdutoNr=@p0", pa)
            End Try
            Mensagens(Sub() Chama(f, "RemoveRow", Linha(f, "Recurso", nome)), DialogResult.Yes)
            Assert.Null(Consulta("Select RecursoNr From Recursos Where RecursoNr=@p0", nr))
        End Using
    End Sub

    <Fact>
    Sub MotivoParadaIncluiEditaERecusaVazio()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("Parada ")
        Using f = Abre(New AGE.MotParada)
            ' Programado is checked before saving. The query below finds the row only if it was
            ' stored with Programado=1.
            CType(f.Controls("Programado"), Galdenix.Check).Checked = True
            Assert.Empty(Grava(f, "Parada", nome, "Tipo", "Setup"))
            Dim nr = Consulta("Select ParadaNr From MotivoParada Where Parada=@p0 And Programado=1", nome)
            Assert.NotNull(nr)
            Assert.Equal({"Parada já lançada com o nº " & nr}, Grava(f, "Parada", nome))
            Chama(f, "DG_DblClick", Linha(f, "Parada", nome))
            ' Reloading through a double-click must restore the Programado box from the record.
            Assert.True(CType(f.Controls("Programado"), Galdenix.Check).Checked)
            ' Saving after the double-click edits record nr instead of inserting a new one, as the
            ' renamed value read back from nr shows.
            Assert.Empty(Grava(f, "Parada", nome & " B"))
            Assert.Equal(nome & " B", Consulta("Select Parada From MotivoParada Where ParadaNr=@p0", nr))
            Assert.Equal({"Necessário informar."}, Grava(f, "Parada", ""))
            Consulta("Delete From MotivoParada Where ParadaNr=@p0", nr)
        End Using
    End Sub

    <Fact>
    Sub MotivoRefugoIncluiEExclui()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("Refugo ")
        Using f = Abre(New AGE.MotRefugo)
            Assert.Empty(Grava(f, "Refugo", nome))
            Dim nr = Consulta("Select RefugoNr From MotivoRefugo Where Refugo=@p0", nome)
            Assert.Equal({"Refugo já lançado com o nº " & nr}, Grava(f, "Refugo", nome))
            ' The grid is made the active control before RemoveRow, as in the resource test.
            f.ActiveControl = f.Controls("dgdados")
            Mensagens(Sub() Chama(f, "RemoveRow", Linha(f, "Refugo", nome)), DialogResult.Yes)
            Assert.Null(Consulta("Select RefugoNr From MotivoRefugo Where RefugoNr=@p0", nr))
            ' After deletion the row must be gone from the grid as well as from the table.
            Assert.Null(Linha(f, "Refugo", nome))
        End Using
    End Sub

    <Fact>
    Sub EstruturaGravaCustoEAvisaPorEmail()
        Assert.True(Login("admin", "admin"))
        ' The folder under the AGE_DATA environment variable is where new mail files are looked
        ' for. Its contents before and after the save are compared.
        Dim p = Unico("PE"), mail = Path.Combine(Environment.GetEnvironmentVariable("AGE_DATA"), "mail", "new")
        Dim pa = Produto(p & "A", 0, 100), c1 = Produto(p & "C1", 8.5D), c2 = Produto(p & "C2", 40D)
        Dim r1 = Recurso(p & "R1", 45.5D), r2 = Recurso(p & "R2", 200D)
        ' Company 1's SMTP settings point at the local host, with the port taken from
        ' AGE_SMTP_PORT. The alert list for process 7 is reset to a single recipient, so the
        ' save's notice goes there.
        Consulta("Update PVenda Set SMTPA='127.0.0.1', PortaSMTPA=@p0, EMailA='age@empresa.example' Where PVendaNr=1;
                  Delete From alerta Where ProcessoNr=7 And PVendaNr=1; Insert Into alerta (ProcessoNr, PVendaNr, email) Values (7, 1, 'producao@empresa.example')", Environment.GetEnvironmentVariable("AGE_SMTP_PORT"))
        ' If the folder doesn't exist yet, an empty list stands for "no files before".
        Dim antes = If(Directory.Exists(mail), Directory.GetFiles(mail).ToList, New List(Of String))
        Try
            Using f = AbreEstrutura(p & "A")
                Assert.True(Celula(f, "fgProdutos", 0, "Codigoe", p & "C1"))
                Assert.True(Celula(f, "fgProdutos", 0, "QtdeIT", "2,5"))
                Assert.True(Celula(f, "fgProdutos", 1, "Codigoe", p & "C2"))
                Assert.True(Celula(f, "fgProdutos", 1, "QtdeIT", "0,1"))
                Assert.True(Celula(f, "fgRecursos", 0, "Recurso", p & "R1"))
                Assert.True(Celula(f, "fgRecursos", 0, "Qtde", "0,05"))
                Assert.True(Celula(f, "fgRecursos", 1, "Recurso", p & "R2"))
                ' Fixo is set directly on R2's cell before its quantity is entered. The Enter in
                ' the next step then prices it as fixed: 200 spread over capacity 100 gives 2.
                CType(f.Controls("fgRecursos"), DataGridView).Rows(1).Cells("Fixo").Value = True
                Assert.True(Celula(f, "fgRecursos", 1, "Qtde", "1"))
                ' 2,5 × 8,50 + 0,1 × 40 = 25,25 of materials; 0,05 × 45,50 + 200 / 100 (fixed, capacity 100) = 4,275
                Assert.Equal("29,5250", f.Controls("PrecoCusto").Text)
                ' Saving must run without any message. Afterwards Codigo is empty, showing the
                ' screen was reset.
                Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm"))))
                Assert.Equal("", f.Controls("Codigo").Text)
            End Using
            ' Both component rows are stored under version 0. The later asserts check one
            ' quantity, the fixed flag and the rolled-up cost 29,525 in ProdutoEmpresa.
            Assert.Equal(2, CInt(Consulta("Select Count(*) From ProdutoEstru Where ProdutoNr=@p0 And VersaoNr=0", pa)))
            Assert.Equal(2.5D, CDec(Consulta("Select Qtde From ProdutoEstru Where ProdutoNr=@p0 And ProdutoNre=@p1", pa, c1)))
            Assert.Equal(True, CBool(Consulta("Select Fixo From ProdutoCusto Where ProdutoNr=@p0 And RecursoNr=@p1", pa, r2)))
            Assert.Equal(29.525D, CDec(Consulta("Select PrecoCusto From ProdutoEmpresa Where ProdutoNr=@p0 And PVendaNr=1", pa)))
            Assert.Equal(True, CBool(Consulta("Select TemEstrutura From Produto Where ProdutoNr=@p0", pa)))
            ' Only files created during this test are read. The later assert needs at least one
            ' addressed to the alert recipient.
            Dim novo = Directory.GetFiles(mail).Except(antes).Select(Function(m) File.ReadAllText(m)).ToList
            ' The body is taken as the part after the first blank line, which separates headers
            ' from body. It is decoded from Base64 as UTF-8 and must mention the product.
            Assert.Contains(novo, Function(m) m.Contains("To: producao@empresa.example") AndAlso
                Text.Encoding.UTF8.GetString(Convert.FromBase64String(Text.RegularExpressions.Regex.Split(m, "\r?\n\r?\n")(1))).Contains("Produto " & p & "A"))
            ' Reopening the screen must show the saved structure and the same cost, read back from
            ' the database.
            Using f = AbreEstrutura(p & "A")
                Assert.Equal(p & "C2", CType(f.Controls("fgProdutos"), DataGridView).Rows(1).Cells("Codigoe").Value)
                Assert.Equal("29,5250", f.Controls("PrecoCusto").Text)
            End Using
        Finally
            ' The company-1 SMTP fields are restored to Null and the alert row removed, even if an
            ' assert failed.
            Consulta("Update PVenda Set SMTPA=Null, PortaSMTPA=Null, EMailA=Null Where PVendaNr=1; Delete From alerta Where ProcessoNr=7 And PVendaNr=1")
            Limpa(p)
        End Try
    End Sub

    <Fact>
    Sub EstruturaFixoMarcadoAntesDaQuantidade()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("PF")
        ' Here R1 costs 200 and R2 45,50, the reverse of the other tests. No quantities are set
        ' yet.
        Produto(p & "A", 0, 100) : Recurso(p & "R1", 200D) : Recurso(p & "R2", 45.5D)
        Try
            Using f = AbreEstrutura(p & "A")
                Dim g As DataGridView = f.Controls("fgRecursos")
                ' Fixo clicked (the grid's content click) on each resource before its quantity.
                For i = 0 To 1
                    Assert.True(Celula(f, "fgRecursos", i, "Recurso", p & "R" & (i + 1)))
                    ' The Fixo cell must be current before its content-click is raised, so the
                    ' click handler acts on that row.
                    g.CurrentCell = g.Rows(i).Cells("Fixo")
                    Dim clique As New DataGridViewCellEventArgs(g.Columns("Fixo").Index, i)
                    ' A content click on Fixo is expected to tick it without any message, while
                    ' the quantity is still empty.
                    Assert.Empty(Mensagens(Sub() Chama(g, "OnCellContentClick", clique)))
                    Assert.True(CBool(g.Rows(i).Cells("Fixo").Value))
                Next
                Assert.True(Celula(f, "fgRecursos", 0, "Qtde", "1"))
                Assert.True(Celula(f, "fgRecursos", 1, "Qtde", "2"))
                ' Fixed: spread over the capacity 100: 200 / 100 × 1 + 45,50 / 100 × 2.
                Assert.Equal({2D, 0.91D}, g.Rows.Cast(Of DataGridViewRow).Take(2).Select(Function(r) CDec(r.Cells("RTotal").Value)))
            End Using
        Finally
            Limpa(p)
        End Try
    End Sub

    <Fact>
    Sub EstruturaRecusaSemItensCodigoRepetidoEEmpresaSemProduto()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("PE")
        Produto(p & "A", 0) : Produto(p & "C1", 1)
        Try
            Using f = AbreEstrutura(p & "A")
                ' Saving with no components must be refused with a message, and UPDateForm must
                ' report failure.
                Assert.Equal({"Nenhum Item informado."}, Mensagens(Sub() Assert.False(Chama(f, "UPDateForm"))))
                Assert.True(Celula(f, "fgProdutos", 0, "Codigoe", p & "C1"))
                ' The same component on a second row is refused.
                Assert.False(Celula(f, "fgProdutos", 1, "Codigoe", p & "C1"))
                ' The product itself is also refused as its own component.
                Assert.False(Celula(f, "fgProdutos", 1, "Codigoe", p & "A"))
                ' Company 99 is refused for this product.
                Assert.False(Campo(f, "PVendaNr", "99"))
            End Using
        Finally
            Limpa(p)
        End Try
    End Sub

    <Fact>
    Sub OrdemProducaoExplodeEGravaNumerada()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("OP"), pa = ComEstrutura(p)
        Dim local = Consulta("Insert Into EstoqueLocal (Local) Values (@p0); Select SCOPE_IDENTITY()", p)
        ' The Contadores value is read before saving. The new order must get this number, and the
        ' counter must then be one higher.
        Dim nr = Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='OrdemProducao'")
        Try
            Using f = Abre(New AGE.OrdemProducao)
                Assert.True(Campo(f, "PVendaNr", "1"))
                Assert.True(Campo(f, "EmitidoEm", Today.ToString("dd/MM/yyyy")))
                Assert.True(Campo(f, "LocalNrI", local.ToString))
                Assert.True(Campo(f, "Codigo", p & "A"))
                Assert.True(Campo(f, "Qtde", "100"))
                ' Explosion fills the inputs grid and the resources grid from the structure for
                ' the entered quantity. The components are expected at rows 2 and 3.
                Chama(f, "cmdExplodir_Click", f.Controls("cmdExplodir"), EventArgs.Empty)
                Dim g As DataGridView = f.Controls("FGrade"), r As DataGridView = f.Controls("fgRecursos")
                Assert.Equal({p & "C1", p & "C2"}, {g.Rows(2).Cells("Codigo").Value, g.Rows(3).Cells("Codigo").Value})
                ' 2,5 per unit × 100 = 250 of C1. C2 would be 0,1 × 100 = 10.
                Assert.Equal(250D, CDec(g.Rows(2).Cells("QtdePedida").Value))
                ' Resources at the order's quantity, a fixed one once: 0,05 × 100 h and 1 setup.
                Assert.Equal(5D, CDec(r.Rows(2).Cells("Qtde").Value))
                Assert.Equal(1D, CDec(r.Rows(3).Cells("Qtde").Value))
                ' 250 × 8,50 + 10 × 40 + 5 × 45,50 + 1 × 200
                Assert.Equal("2.952,50", f.Controls("CustoPrevisto").Text)
                ' The save message carries the number shown as a Decimal, which is why nr goes
                ' through CDec.
                Assert.Equal({"Ordem de Produção gravada com o Nº.: " & CDec(nr)}, Mensagens(Sub() Chama(f, "UPDateForm")))
            End Using
            ' A saved order loads with its inputs, and the screen still closes (its fields locked, not its close button).
            Using f = Abre(New AGE.OrdemProducao)
                Assert.True(Campo(f, "PVendaNr", "1"))
                Assert.True(Campo(f, "OPNr", nr.ToString))
                Assert.Equal(p & "C1", CType(f.Controls("FGrade"), DataGridView).Rows(2).Cells("Codigo").Value)
                ' A loaded order has its fields disabled, but lbClose stays enabled. Clicking it
                ' must dispose the form even with a grid cell current.
                Assert.False(f.Controls("PVendaNr").Enabled)
                Assert.True(f.Controls("lbClose").Enabled)
                CType(f.Controls("FGrade"), DataGridView).CurrentCell = CType(f.Controls("FGrade"), DataGridView).Rows(2).Cells("Codigo")
                Chama(f, "lbClose_Click", f.Controls("lbClose"), EventArgs.Empty)
                Assert.True(f.IsDisposed)
            End Using
            Assert.Equal(100D, CDec(Consulta("Select Qtde From OrdemProducao Where OPNr=@p0 And ProdutoNr=@p1", nr, pa)))
            Assert.Equal(2, CInt(Consulta("Select Count(*) From OPInsumo Where OPNr=@p0", nr)))
            ' R2's fixed value of 200 is copied into the order's resource row.
            Assert.Equal(200D, CDec(Consulta("Select R.Valor From OPRecurso R Inner Join Recursos RC On RC.RecursoNr=R.RecursoNr Where OPNr=@p0 And Recurso=@p1", nr, p & "R2")))
            Assert.Equal(CDec(nr) + 1, CDec(Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='OrdemProducao'")))
        Finally
            ' The order is removed with its inputs and resources, then the location and products.
            LimpaOrdem(nr)
            Consulta("Delete From EstoqueLocal Where LocalNr=@p0", local)
            Limpa(p)
        End Try
    End Sub

    <Fact>
    Sub OrdemProducaoRecusaProdutoSemEstruturaCampoVazioEAcimaDaCapacidade()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("OP"), pa = ComEstrutura(p)
        Produto(p & "S", 0)
        Try
            Using f = Abre(New AGE.OrdemProducao)
                Assert.True(Campo(f, "PVendaNr", "1"))
                ' A product without a structure is refused. p & "A", which has one, is accepted.
                Assert.False(Campo(f, "Codigo", p & "S"))
                Assert.True(Campo(f, "Codigo", p & "A"))
                ' 150 exceeds capacity 100, which asks for confirmation. Answering No makes the
                ' field fail validation.
                Assert.Equal({"Quantidade é maior do que capacidade produtiva." & vbCr & vbCr & "Confirma quantidade?"}, Mensagens(Sub() Assert.False(Campo(f, "Qtde", "150")), DialogResult.No))
                ' Exploding without an entry location is refused, and the inputs grid stays empty.
                Assert.Equal({"Necessário informar.: Local de entrada"}, Mensagens(Sub() Chama(f, "cmdExplodir_Click", f.Controls("cmdExplodir"), EventArgs.Empty)))
                Assert.Equal("", CType(f.Controls("FGrade"), DataGridView).Rows(2).Cells("Codigo").FormattedValue)
                ' F5 with no inputs, the order confirmed without them: the empty field still stops the save.
                Chama(f, "OnActivated", EventArgs.Empty) : f.ActiveControl = f.Controls("Codigo")
                Assert.Equal({"Nenhum insumo informado." & vbCr & vbCr & "Confirma a criação da Ordem de Produção sem insumos?", "Necessário informar.: Local de entrada"},
                             Mensagens(Sub() Chama(f, "ProcessCmdKey", New Message, Keys.F5), DialogResult.Yes))
                Assert.Equal("", f.Controls("OPNr").Text)
            End Using
            ' No order may exist for the product after these refusals.
            Assert.Equal(0, CInt(Consulta("Select Count(*) From OrdemProducao Where ProdutoNr=@p0", pa)))
        Finally
            Consulta("Delete From OrdemProducao Where ProdutoNr=@p0", pa)
            Limpa(p)
        End Try
    End Sub

    <Fact>
    Sub ApontamentoMoveEstoqueComRefugoEExclusaoDevolve()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("AP"), pa = ComEstrutura(p), local As Object = Nothing, nr = Ordem(p, pa, local)
        Dim refugo = Consulta("Insert Into MotivoRefugo (Refugo) Values (@p0); Select SCOPE_IDENTITY()", p)
        ' The cost is set to the rolled-up 29,525, so the Valor shown is 60 × 29,525 = 1.771,5000.
        Consulta("Update ProdutoEmpresa Set PrecoCusto=29.525 Where ProdutoNr=@p0", pa)
        Try
            Using f = AbreApontamento(nr, "60", "0800", "1200")
                Assert.Equal(p & "A", f.Controls("Codigo").Text)
                Assert.Equal("1.771,5000", f.Controls("Valor").Text)
                Assert.True(Campo(f, "QtdeR1", "2"))
                Assert.True(Campo(f, "RefugoNr1", refugo.ToString))
                Assert.Equal(p, f.Controls("Refugo1").Text)
                Assert.Empty(Mensagens(Sub() Chama(f, "cmdIns_Click", f.Controls("cmdIns"), EventArgs.Empty)))
                ' The stock at the order's location must be 60 produced minus 2 scrapped = 58.
                Assert.Equal(58D, CDec(Consulta("Select EstoqueFisico From Estoque Where Ano=0 And PVendaNr=1 And ProdutoNr=@p0 And LocalNr=@p1", pa, local)))
                Dim oc = Consulta("Select OcorrenciaNr From MVEstoque Where OPNr=@p0 And OperacaoNr=1 And Turno=3 And hInicio='0800'", nr)
                ' The scrap is stored as item 2 with a negative quantity, linked to its reason.
                Assert.Equal(-2D, CDec(Consulta("Select Qtde From MVEstoqueItem Where OcorrenciaNr=@p0 And Item=2 And RefugoNr=@p1", oc, refugo)))
                Dim g As DataGridView = f.Controls("FGrade")
                ' The grid row is found by comparing OcorrenciaNr as text, since the cell value
                ' and the query result may be of different types.
                Dim linha = g.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("OcorrenciaNr").Value) = oc.ToString)
                g.CurrentCell = linha.Cells("OPNr")
                Assert.Equal({"Confirma a exclusão do lançamento?"}, Mensagens(Sub() Chama(f, "FGrade_KeyDown", g, New KeyEventArgs(Keys.Delete)), DialogResult.Yes))
                ' Deleting the report must return the location's stock to 0 and remove the
                ' movement.
                Assert.Equal(0D, CDec(Consulta("Select EstoqueFisico From Estoque Where Ano=0 And ProdutoNr=@p0 And LocalNr=@p1", pa, local)))
                Assert.Null(Consulta("Select OcorrenciaNr From MVEstoque Where OcorrenciaNr=@p0", oc))
            End Using
        Finally
            LimpaApontamentos(nr, local)
            Consulta("Delete From MotivoRefugo Where RefugoNr=@p0", refugo)
            Limpa(p)
        End Try
    End Sub

    <Fact>
    Sub ApontamentoRecusaAcimaDaOrdemHorarioRefugoSemMotivoEOrdemEncerrada()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("AP"), pa = ComEstrutura(p), local As Object = Nothing, nr = Ordem(p, pa, local)
        Try
            Using f = AbreApontamento(nr, "106", "0800", "1200")
                ' grava presses Insert and returns the messages it produced. Each refusal below is
                ' checked that way.
                Dim grava = Function() Mensagens(Sub() Chama(f, "cmdIns_Click", f.Controls("cmdIns"), EventArgs.Empty))
                ' 100 with 5% allowed over: 105 at most.
                Assert.Equal({"A quantidade informada ultrapassa o limite da Ordem de Produção. Não será possivel realizar apontamento." & vbCr & vbCr & "Quantidade máxima: 105"}, grava())
                Assert.Equal("1", f.Controls("OPSerie").Text)
                ' The order number and a valid quantity of 10 are entered again before the next
                ' case is tested.
                Assert.True(Campo(f, "OPNr", nr.ToString)) : Assert.True(Campo(f, "Qtde", "10"))
                ' A start of 1300 against an end of 1200 makes the end earlier than the start.
                Assert.True(Campo(f, "hInicio", "1300")) : Assert.True(Campo(f, "hTermino", "1200"))
                Assert.Equal({"Horário término deve ser maior ou igual a horário início."}, grava())
                ' The start is moved to 1100, so the times pass. Then 2 scrapped units with no
                ' reason are refused.
                Assert.True(Campo(f, "hInicio", "1100")) : Assert.True(Campo(f, "QtdeR1", "2"))
                Assert.Equal({"Necessário informar motivo do refugo."}, grava())
                ' Scrap of 12 is more than the 10 produced.
                Assert.True(Campo(f, "QtdeR1", "12"))
                Assert.Equal({"Total quantidade refugada não pode ser maior que quantidade produzida."}, grava())
                ' Tomorrow's date is refused when the field is validated, not when saving.
                Assert.Equal({"Data apontamento não deve ser maior do que hoje."}, Mensagens(Sub() Assert.False(Campo(f, "Dia", Today.AddDays(1).ToString("dd/MM/yyyy")))))
                ' DTTermino closes the order. Re-entering its number after day and shift must then
                ' be refused.
                Consulta("Update OrdemProducao Set DTTermino=@p1 Where OPNr=@p0", nr, Today)
                Assert.True(Campo(f, "Dia", Today.ToString("dd/MM/yyyy"))) : Assert.True(Campo(f, "Turno", "3"))
                Assert.False(Campo(f, "OPNr", nr.ToString))
            End Using
            ' None of these attempts may have written a movement.
            Assert.Null(Consulta("Select OcorrenciaNr From MVEstoque Where OPNr=@p0", nr))
        Finally
            LimpaApontamentos(nr, local)
            Limpa(p)
        End Try
    End Sub

    <Fact>
    Sub ParadaGravaComMotivoRecarregaPorTurnoEExclui()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("PA"), rec = Recurso(p, 45.5D)
        Dim motivo = Consulta("Insert Into MotivoParada (Parada, Tipo, Programado) Values (@p0, 'Setup', 1); Select SCOPE_IDENTITY()", p)
        ' The APTParada counter is read before saving. The stored stoppage is expected under that
        ' number.
        Dim nr = Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='APTParada'")
        Try
            Using f = Abre(New AGE.APTParada)
                Assert.True(Campo(f, "Dia", Today.ToString("dd/MM/yyyy")))
                Assert.True(Campo(f, "Turno", "3"))
                Assert.True(Campo(f, "PVendaNr", "1"))
                Assert.True(Campo(f, "RecursoNr", rec.ToString))
                Assert.True(Campo(f, "ParadaNr", motivo.ToString))
                ' Entering the reason's number fills in its name.
                Assert.Equal(p, f.Controls("Parada").Text)
                Assert.True(Campo(f, "hInicio", "1000"))
                Assert.True(Campo(f, "hTermino", "1030"))
                Assert.Empty(Mensagens(Sub() Chama(f, "cmdIns_Click", f.Controls("cmdIns"), EventArgs.Empty)))
                Assert.Equal(CInt(motivo), Consulta("Select ParadaNr From APTParada Where APTNr=@p0 And RecursoNr=@p1 And Turno=3 And hTermino='1030'", nr, rec))
                ' Switching to shift 4 shows no stoppages. Returning to 3 reloads the one saved,
                ' with its start shown as "10:00".
                Assert.True(Campo(f, "Turno", "4"))
                Dim g As DataGridView = f.Controls("FGrade")
                Assert.Equal("", g.Rows(0).Cells("APTNr").FormattedValue)
                Assert.True(Campo(f, "Turno", "3"))
                Dim linha = g.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("Recurso").Value) = p)
                Assert.Equal("10:00", linha.Cells("hInicio").Value)
                ' The APTNr cell is made current before Delete, so the key handler deletes that
                ' row.
                g.CurrentCell = linha.Cells("APTNr")
                Assert.Equal({"Confirma a exclusão do apontamento?"}, Mensagens(Sub() Chama(f, "FGrade_KeyDown", g, New KeyEventArgs(Keys.Delete)), DialogResult.Yes))
                Assert.Null(Consulta("Select APTNr From APTParada Where APTNr=@p0", nr))
            End Using
        Finally
            ' Stoppages are removed by resource before the reason they reference.
            Consulta("Delete From APTParada Where RecursoNr=@p0; Delete From MotivoParada Where ParadaNr=@p1", rec, motivo)
            Limpa(p)
        End Try
    End Sub

    <Fact>
    Sub ParadaRecusaMotivoSuspensoTerminoAntesDoInicioECampoVazio()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("PA"), rec = Recurso(p, 1D)
        ' One reason is suspended and one active. The suspended one must fail validation and the
        ' active one pass.
        Dim motivo = Consulta("Insert Into MotivoParada (Parada, Suspenso) Values (@p0, 1); Select SCOPE_IDENTITY()", p)
        Dim ativo = Consulta("Insert Into MotivoParada (Parada) Values (@p0); Select SCOPE_IDENTITY()", p & "B")
        Try
            Using f = Abre(New AGE.APTParada)
                Assert.True(Campo(f, "Turno", "3"))
                Assert.True(Campo(f, "PVendaNr", "1"))
                Assert.True(Campo(f, "RecursoNr", rec.ToString))
                Assert.False(Campo(f, "ParadaNr", motivo.ToString))
                Assert.True(Campo(f, "ParadaNr", ativo.ToString))
                Assert.True(Campo(f, "hInicio", "1100"))
                Dim grava = Function() Mensagens(Sub() Chama(f, "cmdIns_Click", f.Controls("cmdIns"), EventArgs.Empty))
                ' With no end time, saving names the missing field.
                Assert.Equal({"Necessário informar.: Término"}, grava())
                Assert.True(Campo(f, "hTermino", "1030"))
                ' An end of 1030 is before the 1100 start.
                Assert.Equal({"Horário término deve ser maior ou igual a horário início."}, grava())
            End Using
            Assert.Null(Consulta("Select APTNr From APTParada Where RecursoNr=@p0", rec))
        Finally
            Consulta("Delete From MotivoParada Where ParadaNr In (@p0, @p1)", motivo, ativo)
            Limpa(p)
        End Try
    End Sub

    <Fact>
    Sub EspecificacaoIncluiNumeradaEditaEExclui()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("EQ"), pa = Produto(p, 1)
        Try
            Using f = Abre(New AGE.EspQualidade)
                Dim grava = Function() Mensagens(Sub() Chama(f, "cmdIns_Click", f.Controls("cmdIns"), EventArgs.Empty))
                Assert.True(Campo(f, "Codigo", p))
                ' Two specifications are saved in turn for the same product. They are numbered as
                ' Items 1 and 2 in insertion order, which the next query checks for "Cor".
                For Each e In {"Espessura", "Cor"}
                    Assert.True(Campo(f, "Especificacao", e)) : Assert.True(Campo(f, "Unidade", "mm"))
                    Assert.True(Campo(f, "ValorMin", "2,5")) : Assert.True(Campo(f, "ValorMax", "3"))
                    Assert.Empty(grava())
                Next
                Assert.Equal(2, CInt(Consulta("Select Item From EspQualidade Where ProdutoNr=@p0 And Especificacao='Cor' And ValorMin=2.5", pa)))
                Dim g As DataGridView = f.Controls("FGrade")
                g.CurrentCell = g.Rows(0).Cells("Especificacao")
                ' A double-click on row 0 loads item 1 for editing. A save then updates ValorMax
                ' to 3,2 instead of adding a row.
                Chama(f, "FGrade_DoubleClick", g, EventArgs.Empty)
                Assert.Equal("1", f.Controls("Item").Text)
                Assert.True(Campo(f, "ValorMax", "3,2"))
                Assert.Empty(grava())
                Assert.Equal(3.2D, CDec(Consulta("Select ValorMax From EspQualidade Where ProdutoNr=@p0 And Item=1", pa)))
                ' After a save the screen clears Item. Codigo is entered again to reload the
                ' product's grid.
                Assert.Equal("", f.Controls("Item").Text)
                Assert.True(Campo(f, "Codigo", p))
                Assert.Equal("Cor", g.Rows(1).Cells("Especificacao").Value)
                g.CurrentCell = g.Rows(1).Cells("Especificacao")
                ' Deleting row 1 removes item 2 ("Cor") after confirmation.
                Assert.Equal({"Confirma a exclusão da Especificação?"}, Mensagens(Sub() Chama(f, "FGrade_KeyDown", g, New KeyEventArgs(Keys.Delete)), DialogResult.Yes))
                Assert.Null(Consulta("Select Item From EspQualidade Where ProdutoNr=@p0 And Item=2", pa))
                ' Saving with no specification names the empty field.
                Assert.Equal({"Necessário informar.: Especificação"}, grava())
                ' An unknown product code is refused.
                Assert.False(Campo(f, "Codigo", p & "X"))
            End Using
        Finally
            Consulta("Delete From EspQualidade Where ProdutoNr=@p0", pa)
            Limpa(p)
        End Try
    End Sub

    <Fact>
    Sub GestaoMostraAOrdemComProduzidoRefugoGraficoEExcel()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("GP"), pa = ComEstrutura(p), local As Object = Nothing, nr = Ordem(p, pa, local)
        ' The movement number is set 1000 past the highest existing one. A movement for the order
        ' is inserted directly: 60 produced and an item of −2 scrap.
        Dim oc = CDec(Consulta("Select IsNull(Max(OcorrenciaNr),0)+1000 From MVEstoque"))
        Consulta("Insert Into MVEstoque (OcorrenciaNr, PVendaNr, Dia, OperacaoNr, LocalNr, OPSerie, OPNr, Turno) Values (@p0, 1, @p2, 1, @p3, '1', @p1, 1);
                  Insert Into MVEstoqueItem (OcorrenciaNr, Item, ProdutoNr, LocalNr, nLote, Qtde, RefugoNr) Values (@p0, 1, @p4, @p3, '', 60, Null), (@p0, 2, @p4, @p3, '', -2, 1)", oc, nr, Today, local, pa)
        Try
            ' This form is shown directly on the main window rather than through Abre. Its
            ' controls sit in containers, so they are searched recursively with Find.
            Using f As New AGE.GestaoProducao
                f.Show(MainWindow())
                Dim campo = Function(nome As String, valor As String)
                                Dim c = f.Controls.Find(nome, True)(0)
                                c.Text = valor
                                ' Each field is validated with OForm.Funcs.VDActiveControl, and
                                ' the lambda returns the messages that validation produced.
                                Return Mensagens(Sub() OForm.Funcs.VDActiveControl(c))
                            End Function
                Dim pesquisa = Function(visao As String) Mensagens(Sub() Chama(f, "ShowPesquisa", f.Controls.Find(visao, True)(0)))
                Dim dados = CType(f.Controls.Find("dgDados", True)(0), DataGridView)
                Assert.Empty(campo("Codigo", p & "A"))
                ' Before a company is given, the orders query is refused with a message. After
                ' PVendaNr 1 it runs without one.
                Assert.Equal({"Consulta Ordens_2, não disponível."}, pesquisa("cmdOrdens"))
                Assert.Empty(campo("PVendaNr", "1"))
                Assert.Empty(pesquisa("cmdOrdens"))
                Assert.Equal(1, dados.Rows.Count)
                Assert.Equal(CDec(nr), CDec(dados.Rows(0).Cells("OPNr").Value))
                ' Produced 60 and scrap 2. Saldo is 100 ordered − 60 produced = 40.
                Assert.Equal({60D, 2D, 40D}, {CDec(dados.Rows(0).Cells("Produzido").Value), CDec(dados.Rows(0).Cells("Refugo").Value), CDec(dados.Rows(0).Cells("Saldo").Value)})
                Assert.StartsWith("Ordens de Produção - ", f.Controls.Find("HGrade", True)(0).Text)
                ' Exporting must produce exactly one spreadsheet.
                Assert.Single(Planilhas(Sub() Chama(f, "ExportExcel", f.Controls.Find("cmdExcel", True)(0))))
                Assert.True(Chama(f, "IChart", f.Controls.Find("cmdChart", True)(0), "CHProdOrdens"))
                Dim chart As Object = f.Controls.Find("ChartProducao", True)(0)
                ' The chart is used late-bound through Object. One order gives one point in the
                ' first series.
                Assert.Equal(1, chart.Series(0).Points.Count)
            End Using
        Finally
            ' The direct movement is removed through the order number, along with stock, location
            ' and order.
            LimpaApontamentos(nr, local)
            Limpa(p)
        End Try
    End Sub
End Class
