''' <summary>
''' The purchasing screens through their own handlers: a field is left as the program leaves it
''' (OForm.Funcs.VDActiveControl runs its look-up and handlers), a grid cell as Tab leaves it
''' (OGrid.Funcs.ExecValidating), and a screen's save runs as F5 runs it. Each test makes its own
''' company data, supplier, buyer, products and tax rules (states YA and YB) and removes them.
''' </summary>
Public Class ComprasTests
    ''' <summary>Data of one test: the company in YA, a supplier in YB with its buyer, two products and the rules that tax them.</summary>
    Private Class Cenario
        Implements IDisposable
        ''' <summary>
        ''' Six hex characters of a new GUID, appended to the names and codes the scenario creates
        ''' so that this test's rows can be told apart from other data. The tax codes take only its
        ''' first two characters.
        ''' </summary>
        Public ReadOnly Tag As String = Guid.NewGuid.ToString("N").Substring(0, 6)
        ''' <summary>
        ''' The constructor fills each number from the identity or counter of the row it inserts.
        ''' Dispose deletes by these same numbers.
        ''' </summary>
        Public OperacaoNr As Integer, UsoNr As Integer, Operacao As String, Uso As String, FormaPagtoNr As Integer, Plano As String
        Public Fornecedor As Integer, Comprador As Integer, Produtos As New List(Of Integer), BancoNr As Integer, BancoContaNr As Integer, CalendarioNr As Integer
        ''' <summary>
        ''' Kept in insertion order: index 0 belongs to state YA and is the company's address, index
        ''' 1 to YB and is the supplier's.
        ''' </summary>
        Private ReadOnly municipios As New List(Of Integer), enderecos As New List(Of Integer)
        ''' <summary>
        ''' empresa holds company 1's prior settings as one ';'-joined string, and email holds user
        ''' 1's prior address. Dispose puts both back.
        ''' </summary>
        Private ReadOnly empresa As Object, email As Object

        ''' <summary>
        ''' The order of the steps matters. Each address needs its municipality; the company update
        ''' needs the YA address, the bank account and the calendar; the Fornecedor row needs both
        ''' collaborators; the CFOP rules need the operation and the use.
        ''' </summary>
        Sub New()
            Operacao = "Compra " & Tag : Uso = "Revenda " & Tag : Plano = "P" & Tag
            ' YA comes first, so index 0 of each list is the company's state and index 1 the
            ' supplier's.
            For Each uf In {"YA", "YB"}
                municipios.Add(Consulta("Insert Into Municipio (Pais, UF, Municipio) Values (N'Brasil', @p0, @p1); Select SCOPE_IDENTITY()", uf, "Cidade " & Tag))
                enderecos.Add(Consulta("Insert Into Endereco (CEP, Endereco, MunicipioNr) Values (2000000, @p0, @p1); Select SCOPE_IDENTITY()", "Rua " & Tag, municipios.Last))
            Next
            ' Reads company 1's settings before they are changed. IsNull turns each NULL into 0 or
            ' an empty string, so Dispose can split the text and turn those back into NULL with
            ' NullIf.
            empresa = Consulta("Select Concat(IsNull(CodLogc, 0), ';', IsNull(CRTRNr, 0), ';', IsNull(SMTP, ''), ';', IsNull(PortaSMTP, 0), ';', IsNull(BancoContaNr, 0), ';', IsNull(CalendarioNr, 0)) From PVenda Where PVendaNr=1")
            ' A bank number above every existing one. On an empty Banco table IsNull gives 900, so
            ' the number is 901.
            BancoNr = Consulta("Select IsNull(Max(BancoNr), 900) + 1 From Banco")
            Consulta("Insert Into Banco (BancoNr, Banco) Values (@p0, @p1)", BancoNr, "Banco " & Tag)
            ' SCOPE_IDENTITY in the same batch returns the identity the insert just created, and
            ' that value comes back as the query's result.
            BancoContaNr = Consulta("Insert Into BancoConta (BancoNr, PVendaNr, ContaBancaria) Values (@p0, 1, @p1); Select SCOPE_IDENTITY()", BancoNr, Tag)
            CalendarioNr = Consulta("Insert Into Feriado (Calendario) Values (@p0); Select SCOPE_IDENTITY()", "Calendário " & Tag)
            email = Consulta("Select email From Usuarios Where UsuarioNr=1")
            ' Points company 1 at the YA address, the new account and calendar, and an SMTP server
            ' on 127.0.0.1. The port comes from AGE_SMTP_PORT, or 12525 when that variable is
            ' unset, which the e-mail test depends on.
            Consulta("Update PVenda Set CodLogc=@p0, CRTRNr=3, SMTP='127.0.0.1', PortaSMTP=@p1, SMTPAutent=0, BancoContaNr=@p2, CalendarioNr=@p3 Where PVendaNr=1",
                     enderecos(0), CInt(If(Environment.GetEnvironmentVariable("AGE_SMTP_PORT"), "12525")), BancoContaNr, CalendarioNr)
            ' User 1's address is replaced for the test and restored from email in Dispose.
            Consulta("Update Usuarios Set email='compras@empresa.test' Where UsuarioNr=1")
            ' The buyer is a natural person flagged as team member and allowed to buy. The
            ' Fornecedor row links the supplier to it, and the order screen shows its name once
            ' the supplier is typed.
            Comprador = Consulta("Insert Into Colaborador (Colaborador, Pessoa, CNPJCPF, EhEquipe, Comprar) Values (@p0, N'Física', '12345678909', 1, 1); Select SCOPE_IDENTITY()", "Comprador " & Tag)
            ' The supplier is a legal person at the YB address and an ICMS contributor. The e-mail
            ' test expects the PDF at the tagged address given here.
            Fornecedor = Consulta("Insert Into Colaborador (Colaborador, Pessoa, CNPJCPF, CodLogc, ContribuinteICMS, CRTNr, EMailC) Values (@p0, N'Jurídica', '33444555000172', @p1, 1, 3, @p2); Select SCOPE_IDENTITY()",
                                  "Fornecedor " & Tag, enderecos(1), "vendas" & Tag & "@fornecedor.test")
            Consulta("Insert Into Fornecedor (ColaboradorNr, CompradorNr) Values (@p0, @p1)", Fornecedor, Comprador)
            ' Each tuple holds a letter, a purchase price, a tax code and an IPI rate: A costs
            ' 2.50 with 5% IPI, B costs 1.20 with none. Every total the tests assert is derived
            ' from these values.
            For Each p In {("A", 2.5D, "8888" & Tag.Substring(0, 2) & "01", 5D), ("B", 1.2D, "8888" & Tag.Substring(0, 2) & "02", 0D)}
                ' @p0 fills both Codigo and Produto, so "CA" plus Tag and "CB" plus Tag serve as
                ' code and name alike. The name tests type them in the Produto column.
                Dim nr = Consulta("Insert Into Produto (Codigo, Produto, UReduzida, IPICodigo, PesoBruto) Values (@p0, @p0, 'UN', @p1, 1); Select SCOPE_IDENTITY()", "C" & p.Item1 & Tag, p.Item3)
                Produtos.Add(nr)
                ' The purchase price is kept per company. The order grid refuses a product whose
                ' price is zero, as one test sets.
                Consulta("Insert Into ProdutoEmpresa (PVendaNr, ProdutoNr, PrecoCusto, TempoReposicao) Values (1, @p0, @p1, 1)", nr, p.Item2)
                Consulta("Insert Into TIPI (IPICodigo, Descricao, AIPI) Values (@p0, @p0, @p1)", p.Item3, p.Item4)
            Next
            ' ICMS rates by origin and destination state. YB to YA is 12%, the rate of every order
            ' here: 25.00 × 12% + 24.00 × 12% = 3.00 + 2.88 = 5.88 of ICMS.
            Consulta("Insert Into ICMSUF (UFR, UFA, AICMSC) Values ('YB', 'YA', 12), ('YB', 'YB', 17), ('YA', 'YA', 18)")
            ' The next free operation number among movement-0 operations, or 1 when there are
            ' none.
            OperacaoNr = Consulta("Select IsNull(Max(OperacaoNr), 0) + 1 From OperacaoCVP Where MovimentoNr=0")
            Consulta("Insert Into OperacaoCVP (MovimentoNr, OperacaoNr, Operacao, Mov, comercial) Values (0, @p0, @p1, 1, 1)", OperacaoNr, Operacao)
            UsoNr = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", Uso)
            ' Ties the operation and use to company 1, with both GeraFinanceiro and GeraEstoque
            ' set to 1.
            Consulta("Insert Into OperacaoEvento (PVendaNr, MovimentoNr, OperacaoNr, UsoNr, GeraFinanceiro, GeraEstoque) Values (1, 0, @p0, @p1, 1, 1)", OperacaoNr, UsoNr)
            ' One CFOP rule per destination, with Grupo equal to it and code '102'. The first test
            ' expects CDCFOP 2102 for the YB to YA purchase.
            For Each d In {(1, 1), (2, 2)}
                Consulta("Insert Into CFOP (MovimentoNr, CRTRNr, CRTANr, OperacaoNr, UsoNr, DestinoNr, FabricadoPor, Grupo, Codigo, DTICMS, DTIPI, DTPIS, DTCOFINS, APIS, ACOFINS) " &
                         "Values (0, -1, -1, @p0, @p1, @p2, -1, @p3, '102', 1, 1, 1, 1, 1.65, 7.6)", OperacaoNr, UsoNr, d.Item1, d.Item2)
            Next
            ' A payment form and a plan of two occurrences 30 days apart, the first one 30 days
            ' out. FATCompras starts the first installment from that plan.
            FormaPagtoNr = Consulta("Insert Into FormaPagto (FormaPagto) Values (@p0); Select SCOPE_IDENTITY()", "Boleto " & Tag)
            Consulta("Insert Into PlanoPagto (Plano, Descricao, Ocorrencias, Qtde, Unidade, ParcelaP, UnidadePP) Values (@p0, N'30 e 60 dias', 2, 30, 'D', 30, 'D')", Plano)
        End Sub

        ''' <summary>
        ''' Deletes children before parents: titles before payables, items before orders, rules
        ''' before products. The company is restored before its bank account, calendar and address
        ''' are removed, so PVenda never refers to a deleted row.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Titles are found through their payables, which carry the supplier. Deleting Pagar
            ' first would leave no way to match them.
            Consulta("Delete From PGTitulos Where PagarNr In (Select PagarNr From Pagar Where ColaboradorNr=@p0); Delete From Pagar Where ColaboradorNr=@p0", Fornecedor)
            ' Items are matched to their order header, which carries the supplier, so the headers
            ' are deleted only afterwards.
            Consulta("Delete From PedidoCItem Where Exists (Select 1 From PedidoCompra P Where P.Serie=PedidoCItem.Serie And P.PedidoNr=PedidoCItem.PedidoNr And P.ColaboradorNr=@p0)", Fornecedor)
            ' The sales orders of this supplier are the entry orders generated from its purchase
            ' orders. Their items go first, matched through the header in the same way.
            Consulta("Delete From PedidoVItem Where Exists (Select 1 From PedidoVenda P Where P.Serie=PedidoVItem.Serie And P.PedidoNr=PedidoVItem.PedidoNr And P.ColaboradorNr=@p0)", Fornecedor)
            Consulta("Delete From PedidoVenda Where ColaboradorNr=@p0", Fornecedor)
            ' Referenced documents and purchase orders, both found by the supplier; the items were
            ' already removed above.
            Consulta("Delete From PedidoDocRef Where ColaboradorNr=@p0; Delete From PedidoCompra Where ColaboradorNr=@p0", Fornecedor)
            For Each nr In Produtos
                ' Requisition headers are found through their items' product, so they go before
                ' the items. The opposite order would leave headers with nothing to find them by.
                Consulta("Delete From ReqCompra Where Exists (Select 1 From ReqCItem I Where I.Serie=ReqCompra.Serie And I.RCNr=ReqCompra.RCNr And I.ProdutoNr=@p0)", nr)
                Consulta("Delete From ReqCItem Where ProdutoNr=@p0", nr)
            Next
            ' The Fornecedor row goes before the collaborators; @p0 and @p1 remove both the
            ' supplier and the buyer.
            Consulta("Delete From Fornecedor Where ColaboradorNr=@p0; Delete From Colaborador Where ColaboradorNr In (@p0, @p1)", Fornecedor, Comprador)
            For Each nr In Produtos
                ' Runs before Produto is deleted, because the subquery reads the tax code from the
                ' product row.
                Consulta("Delete From TIPI Where IPICodigo=(Select IPICodigo From Produto Where ProdutoNr=@p0)", nr)
                Consulta("Delete From ProdutoEmpresa Where ProdutoNr=@p0; Delete From Produto Where ProdutoNr=@p0", nr)
            Next
            ' CFOP rules and the event row refer to the operation and use, so they go before
            ' OperacaoCVP and CFOPUso.
            Consulta("Delete From CFOP Where OperacaoNr=@p0 And UsoNr=@p1; Delete From OperacaoEvento Where OperacaoNr=@p0 And UsoNr=@p1", OperacaoNr, UsoNr)
            Consulta("Delete From OperacaoCVP Where MovimentoNr=0 And OperacaoNr=@p0; Delete From CFOPUso Where UsoNr=@p1", OperacaoNr, UsoNr)
            ' Deleting by origin YA or YB removes the three scenario rates, together with the
            ' payment form and plan.
            Consulta("Delete From ICMSUF Where UFR In ('YA', 'YB'); Delete From FormaPagto Where FormaPagtoNr=@p0; Delete From PlanoPagto Where Plano=@p1", FormaPagtoNr, Plano)
            ' Six parts, in the order the constructor concatenated them: address, CRTRNr, SMTP,
            ' port, bank account, calendar.
            Dim e = empresa.ToString.Split(";"c)
            ' NullIf turns 0 and the empty string back into NULL, so a setting that was NULL
            ' before the test is NULL again. This runs before the account, calendar and address it
            ' pointed to are deleted.
            Consulta("Update PVenda Set CodLogc=NullIf(@p0, 0), CRTRNr=NullIf(@p1, 0), SMTP=NullIf(@p2, ''), PortaSMTP=NullIf(@p3, 0), BancoContaNr=NullIf(@p4, 0), CalendarioNr=NullIf(@p5, 0) Where PVendaNr=1",
                     CInt(e(0)), CInt(e(1)), e(2), CInt(e(3)), CInt(e(4)), CInt(e(5)))
            ' A test may add holidays to the scenario's calendar; they go before the calendar.
            Consulta("Delete From FeriadoItem Where CalendarioNr=@p0; Delete From Feriado Where CalendarioNr=@p0", CalendarioNr)
            ' The account goes before its bank, and only after PVenda stopped referring to it.
            Consulta("Delete From BancoConta Where BancoContaNr=@p0; Delete From Banco Where BancoNr=@p1", BancoContaNr, BancoNr)
            Consulta("Update Usuarios Set email=@p0 Where UsuarioNr=1", email)
            ' Addresses go before their municipalities. The company's address was released by the
            ' restore above.
            For Each nr In enderecos : Consulta("Delete From Endereco Where CodLog=@p0", nr) : Next
            For Each nr In municipios : Consulta("Delete From Municipio Where MunicipioNr=@p0", nr) : Next
        End Sub

        ''' <summary>
        ''' Reads the code back from the database; i is 0 for product A and 1 for product B.
        ''' </summary>
        Public Function Codigo(i As Integer) As String
            Return Consulta("Select Codigo From Produto Where ProdutoNr=@p0", Produtos(i))
        End Function
    End Class

    ''' <summary>
    ''' Creates the screen and shows it owned by the main window. Callers dispose it through Using.
    ''' </summary>
    Private Function Abre(Of T As {Form, New})() As T
        Dim f As New T
        f.Show(MainWindow())
        Return f
    End Function

    ''' <summary>Types the value and leaves the field, as Tab does.</summary>
    Private Function Campo(f As Form, nome As String, valor As String) As List(Of String)
        ' Searches nested containers as well and takes the first match. When nothing matches,
        ' indexing the empty array throws.
        Dim c = f.Controls.Find(nome, True)(0)
        ' Setting Text raises no key events. The screen's look-up and handlers run only through
        ' VDActiveControl below.
        c.Text = valor
        ' The messages the field's handlers show come back as a list. Callers that do not assert
        ' on them ignore it.
        Return Mensagens(Sub() OForm.Funcs.VDActiveControl(c))
    End Function

    ''' <summary>Types the value in the grid's cell and leaves it with Tab.</summary>
    Private Function Celula(f As Form, linha As Integer, coluna As String, valor As String, Optional grade As String = "dgdados") As List(Of String)
        ' The cast throws if the named control is not a DataGridView. Most screens use the default
        ' dgdados.
        Dim g = CType(f.Controls.Find(grade, True)(0), DataGridView)
        ' The indexer takes the column name and the row index. BeginEdit acts on the current cell,
        ' so this must come first.
        g.CurrentCell = g(coluna, linha)
        ' False leaves the cell's text unselected. The cast below holds only for text columns,
        ' whose editor is a DataGridViewTextBoxEditingControl.
        g.BeginEdit(False)
        Dim ed = CType(g.EditingControl, DataGridViewTextBoxEditingControl)
        ed.Text = valor
        ' ExecValidating receives the editor and Tab, as leaving the cell by keyboard does. The
        ' grid's own checks run, and any messages they show are returned.
        Return Mensagens(Sub() OGrid.Funcs.ExecValidating(ed, Keys.Tab))
    End Function

    ''' <summary>The order's header: operation, use, dates, company, the scenario's supplier and payment.</summary>
    Private Sub Cabecalho(f As Form, c As Cenario)
        ' Typed in the screen's order. Dates are typed as ddMMyyyy digits without separators, as
        ' the fields take them.
        Campo(f, "Operacao", c.Operacao)
        Campo(f, "Uso", c.Uso)
        Campo(f, "EmitidoEm", Date.Today.ToString("ddMMyyyy"))
        Campo(f, "PrevisaoEntrega", Date.Today.AddDays(7).ToString("ddMMyyyy"))
        Campo(f, "PVendaNr", "1")
        ' Typing the supplier fills its name and its buyer. The first test asserts the buyer's
        ' name.
        Campo(f, "ColaboradorNr", c.Fornecedor.ToString)
        Campo(f, "Plano", c.Plano)
        Campo(f, "FormaPagtoNr", c.FormaPagtoNr.ToString)
        Campo(f, "Transporte", "1")
    End Sub

    ''' <summary>
    ''' UPDateForm with True is the save the summary calls F5's; it returns the messages that save
    ''' shows.
    ''' </summary>
    Private Function Grava(f As Form) As List(Of String)
        Return Mensagens(Sub() Chama(f, "UPDateForm", True))
    End Function

    ''' <summary>Saves an order of the scenario's supplier with 10 of the first product and 20 of the second; its number.</summary>
    Private Function PedidoGravado(f As Form, c As Cenario) As Decimal
        ' The order totals 10 × 2.50 + 20 × 1.20 = 49.00 of goods, plus 5% IPI on 25.00 (1.25),
        ' which gives 50.25.
        Cabecalho(f, c)
        Celula(f, 1, "Codigo", c.Codigo(0))
        Celula(f, 1, "QtdeEmb", "10")
        Celula(f, 2, "Codigo", c.Codigo(1))
        Celula(f, 2, "QtdeEmb", "20")
        ' The save's only message ends in the number, so "...número: 57" gives 57. Single throws
        ' if the save shows no message or several.
        Return CDec(Grava(f).Single.Split(" "c).Last)
    End Function

    <Fact>
    Sub PedidoCompraGravaItensComTributosReabreDuplicaEExclui()
        ' Using disposes f before c, so the screen closes before the scenario deletes its rows.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.PedidoCompra)()
            Cabecalho(f, c)
            Assert.Equal("Comprador " & c.Tag, f.Controls("Comprador").Text)
            Celula(f, 1, "Codigo", c.Codigo(0))
            Celula(f, 1, "QtdeEmb", "10")
            Celula(f, 2, "Codigo", c.Codigo(1))
            Celula(f, 2, "QtdeEmb", "20")
            ' 10 x 2,50 + 20 x 1,20 = 49,00 of goods, with 5% IPI on the first: 50,25.
            Assert.Equal("50,25", f.Controls("VFiscal").Text)
            ' The counter holds the number the next order will take. The save must use it and
            ' advance it by one.
            Dim proximo = CDec(Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='PedidoCompra' And Serie=1"))
            Assert.Equal({"Pedido gerado com o número: " & proximo}, Grava(f))
            ' After a successful save the number field is empty, ready for a new order.
            Assert.Equal("", f.Controls("PedidoNr").Text)
            Assert.Equal(proximo + 1, CDec(Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='PedidoCompra' And Serie=1")))
            ' A new order is a draft (-2) until it is released; its payment comes with it.
            Assert.Equal("50.25 -2 1 " & c.Plano, Consulta("Select Concat(VFiscal, ' ', ComprovanteStatus, ' ', GeraFatura, ' ', Plano) From PedidoCompra Where Serie=1 And PedidoNr=@p0", proximo))
            ' Interstate purchase (YB to YA): CFOP 2102 and 12% ICMS on each item.
            Assert.Equal("2 5.88 2102", Consulta("Select Concat(Count(*), ' ', Sum(VICMS), ' ', Min(CDCFOP)) From PedidoCItem Where Serie=1 And PedidoNr=@p0", proximo))
            ' Typing the saved number reloads the order: supplier, total, status and items all
            ' come from the database.
            Campo(f, "PedidoNr", proximo.ToString)
            Assert.Equal(c.Fornecedor.ToString, f.Controls("ColaboradorNr").Text)
            Assert.Equal("50,25", f.Controls("VFiscal").Text)
            ' Status -2 is shown as Rascunho.
            Assert.Equal("Rascunho", f.Controls("PedidoStatus").Text)
            ' Items start at grid row 1, so row 2 holds product B.
            Assert.Equal(c.Codigo(1), CType(f.Controls("dgdados"), DataGridView)("Codigo", 2).Value)
            ' The copy takes the next number and the same items.
            Assert.True(f.Controls("DPPedidoNr").Enabled)
            ' DupPedido, with the copy button as sender, shows no message and clears the number.
            ' The next save therefore inserts a new order with the same items.
            Assert.Empty(Mensagens(Sub() Chama(f, "DupPedido", f.Controls("DPPedidoNr"))))
            Assert.Equal("", f.Controls("PedidoNr").Text)
            ' The copy takes the counter's next value, one above the original.
            Dim copia = CDec(Grava(f).Single.Split(" "c).Last)
            Assert.Equal(proximo + 1, copia)
            ' Equal item count, quantity and goods in both orders show that every item was copied.
            Dim itens = "Select Concat(Count(*), ' ', Sum(Qtde), ' ', Sum(VMercadoria)) From PedidoCItem Where Serie=1 And PedidoNr=@p0"
            Assert.Equal(Consulta(itens, proximo), Consulta(itens, copia))
            ' Only an order released to the portfolio (-1) may be deleted.
            Campo(f, "PedidoNr", copia.ToString)
            ' Yes would answer any question, but the draft shows none and stays; only a released
            ' order reaches the confirmation.
            Assert.Empty(Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
            ' The release is written straight to the database. CancelInput clears the screen so
            ' that retyping the number loads the new status.
            Consulta("Update PedidoCompra Set ComprovanteStatus=-1 Where Serie=1 And PedidoNr=@p0", copia)
            Chama(f, "CancelInput", False)
            Campo(f, "PedidoNr", copia.ToString)
            ' Yes answers the confirmation, and the second message reports the deletion.
            Assert.Equal({"Deseja realmente excluir o Pedido?", "Pedido excluído"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
            ' Neither the copy's header nor its items remain, while the original order is still
            ' there.
            Assert.Equal("0 0", Consulta("Select Concat(Count(*), ' ', (Select Count(*) From PedidoCItem Where Serie=1 And PedidoNr=@p0)) From PedidoCompra Where Serie=1 And PedidoNr=@p0", copia))
            Assert.Equal(1, CInt(Consulta("Select Count(*) From PedidoCompra Where Serie=1 And PedidoNr=@p0", proximo)))
        End Using
    End Sub

    <Fact>
    Sub PedidoCompraRecusaSemItensProdutoSemPrecoEEmissaoFutura()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.PedidoCompra)()
            ' The counter before the refused saves. It is compared at the end to show that no
            ' refusal used up a number.
            Dim contador = Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='PedidoCompra' And Serie=1")
            Cabecalho(f, c)
            ' The header is complete, but there is no item in the grid.
            Assert.Equal({"Nenhum produto informado"}, Grava(f))
            ' A product without a purchase price is not taken.
            Consulta("Update ProdutoEmpresa Set PrecoCusto=0 Where ProdutoNr=@p0", c.Produtos(1))
            Assert.Equal({"Não é possivel inserir produto com Preço de Compra R$ 0,00."}, Celula(f, 1, "Codigo", c.Codigo(1)))
            ' The refused code leaves the row without a product id.
            Assert.Null(CType(f.Controls("dgdados"), DataGridView)("ProdutoNr", 1).Value)
            ' The order cannot be dated after today.
            Campo(f, "EmitidoEm", Date.Today.AddDays(1).ToString("ddMMyyyy"))
            ' The message holds today's date in the current culture's short format, as
            ' ToShortDateString gives it.
            Assert.Equal({"Emissão do pedido não pode ser maior que hoje(" & Date.Today.ToShortDateString & ")."}, Grava(f))
            Assert.Equal(contador, Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='PedidoCompra' And Serie=1"))
        End Using
    End Sub

    ''' <summary>A future Emissão refused on Tab stays refused: the field keeps the focus when the same date
    ''' is typed and Tab pressed again, and F5 (the screen's ProcessCmdKey) while it is still in the field
    ''' saves nothing.</summary>
    <Fact>
    Sub PedidoCompraEmissaoFuturaRecusadaNoTabNaoSeGravaComF5()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.PedidoCompra)()
            Cabecalho(f, c)
            Celula(f, 1, "Codigo", c.Codigo(0))
            Celula(f, 1, "QtdeEmb", "10")
            ' Read after the item is typed. The F5 below must not advance this counter.
            Dim contador = Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='PedidoCompra' And Serie=1")
            Dim emissao = f.Controls.Find("EmitidoEm", True)(0)
            ' Makes the date field active, so SelectNextControl starts from it as Tab would.
            f.ActiveControl = emissao
            ' Runs twice, so the second pass checks that typing the same refused date again is
            ' still refused rather than passed as already validated.
            For i = 1 To 2
                emissao.Text = Date.Today.AddDays(1).ToString("ddMMyyyy")
                ' Forward, tab stops only, nested controls, wrapping: the same move Tab makes.
                ' Validation that cancels the move keeps the focus in the field.
                f.SelectNextControl(emissao, True, True, False, True)
                Assert.Same(emissao, f.ActiveControl)
            Next
            ' ProcessCmdKey receives an empty Message and F5, as the key handler would. The
            ' messages are collected but not asserted.
            Mensagens(Sub() Chama(f, "ProcessCmdKey", New Message, Keys.F5))
            Assert.Equal(contador, Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='PedidoCompra' And Serie=1"))
            ' After the refusals the field holds today's date, not the typed one.
            Assert.Equal(Date.Today.ToString("ddMMyyyy"), emissao.Text)
        End Using
    End Sub

    <Fact>
    Sub PedidoCompraRecusaNumeroSemPedidoEMostraORelatorio()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.PedidoCompra)()
            Dim numero = f.Controls("PedidoNr")
            ' Tab from the number field, moving within the field's own container.
            Dim tab = Sub() numero.Parent.SelectNextControl(numero, True, True, False, True)
            ' Saved with F5, the order stays on the screen; Tab over its number keeps it there.
            Cabecalho(f, c)
            Celula(f, 1, "Codigo", c.Codigo(0))
            Celula(f, 1, "QtdeEmb", "10")
            ' The F5 save shows one message, ending in the order's number.
            Dim nr = CDec(Mensagens(Sub() Chama(f, "ProcessCmdKey", New Message, Keys.F5)).Single.Split(" "c).Last)
            numero.Focus()
            ' Tab over the number the save left must keep it rather than clear the screen.
            tab()
            Assert.Equal(nr.ToString, numero.Text)
            ' A number without an order is refused: after Tab and a click on the items the cursor is still in it.
            numero.Focus() : numero.Text = (nr + 1000).ToString
            tab()
            ' Focusing the grid does not take the focus away from a refused number.
            f.Controls("dgdados").Focus()
            Assert.True(numero.Focused)
            ' The report of the order released to the portfolio: its header and its item.
            Consulta("Update PedidoCompra Set ComprovanteStatus=-1 Where Serie=1 And PedidoNr=@p0", nr)
            Chama(f, "CancelInput", False)
            Campo(f, "PedidoNr", nr.ToString)
            Assert.Equal({1, 1}, Relatorio(Sub() Chama(f, "ShowDTBrowse", f.Controls("cmdReport"))))
        End Using
    End Sub

    <Fact>
    Sub PedidoCompraGeraPedidoDeEntradaUmaVez()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.PedidoCompra)()
            Dim nr = PedidoGravado(f, c)
            ' The screen is cleared and the saved order reloaded, so its buttons follow the stored
            ' state.
            Chama(f, "CancelInput", False)
            Campo(f, "PedidoNr", nr.ToString)
            ' Enabled for an order that has no entry order yet.
            Assert.True(f.Controls("cmdNFEntrada").Enabled)
            ' The next sales-order number, which the generated entry order takes and the message
            ' shows.
            Dim entrada = CDec(Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='PedidoVenda' And Serie=1"))
            ' Yes answers the confirmation. The success message joins its lines with vbCr.
            Assert.Equal({"Confirma a geração da NF de Entrada?", "Pedido de Entrada gerado com sucesso." & vbCr & vbCr & "Realize o faturamento do pedido e o registro de entrada." & vbCr &
                          "No Faturamento informe Serie-Pedido: 1-" & entrada}, Mensagens(Sub() Chama(f, "ShowNFEntrada", f.Controls("cmdNFEntrada")), DialogResult.Yes))
            ' An entry order (movement 0) of the supplier, bought by the buyer, with the order's goods and
            ' items (its total is left to its invoicing); it neither bills nor moves stock itself, and
            ' the purchase order names it.
            Assert.Equal(String.Join(" ", 0, c.Fornecedor, c.Comprador, -1, 0, 0, "49.00", "", 1, nr),
                         Consulta("Select Concat(MovimentoNr, ' ', ColaboradorNr, ' ', VendedorNr, ' ', ComprovanteStatus, ' ', GeraFatura, ' ', GeraEstoque, ' ', VMercadoria, ' ', VFiscal, ' ', SerieC, ' ', PedidoNrC) From PedidoVenda Where Serie=1 And PedidoNr=@p0", entrada))
            ' Two items summing 49.00, the order's goods without its 1.25 of IPI.
            Assert.Equal("2 49.00", Consulta("Select Concat(Count(*), ' ', Sum(VMercadoria)) From PedidoVItem Where Serie=1 And PedidoNr=@p0", entrada))
            ' The purchase order now names the entry order. Reloaded, its button is disabled, so
            ' the entry order is generated once.
            Assert.Equal("1 " & entrada, Consulta("Select Concat(SerieE, ' ', PedidoNrE) From PedidoCompra Where Serie=1 And PedidoNr=@p0", nr))
            Campo(f, "PedidoNr", nr.ToString)
            Assert.False(f.Controls("cmdNFEntrada").Enabled)
        End Using
    End Sub

    <Fact>
    Sub PedidoCompraEnviaPDFPorEmailSoDepoisDeLiberado()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.PedidoCompra)()
            Dim nr = PedidoGravado(f, c)
            ' Reloaded right after PedidoGravado, so the order is still a draft (-2).
            Campo(f, "PedidoNr", nr.ToString)
            Dim email = f.Controls("cmdEmail")
            ' The e-mail is refused while the order is a draft, and the message asks for release.
            Assert.Equal({"Opção não disponível para Pedido com status 'Rascunho'" & vbCr & vbCr & "Solicite liberação pelo responsável. "}, Mensagens(Sub() Chama(f, "ShowEMail", email)))
            Consulta("Update PedidoCompra Set ComprovanteStatus=-1 Where Serie=1 And PedidoNr=@p0", nr)
            Chama(f, "CancelInput", False)
            Campo(f, "PedidoNr", nr.ToString)
            ' The mail folder under AGE_DATA. Counting its files before and after shows that
            ' exactly one message arrived.
            Dim caixa = IO.Path.Combine(Environment.GetEnvironmentVariable("AGE_DATA"), "mail", "new")
            Dim antes = IO.Directory.GetFiles(caixa).Length
            Assert.Equal({"Pedido enviado para vendas" & c.Tag & "@fornecedor.test"}, Mensagens(Sub() Chama(f, "ShowEMail", email)))
            ' Reads every file and takes the one addressed to the supplier's tagged address.
            ' Single throws if none or several match.
            Dim enviado = IO.Directory.GetFiles(caixa).Select(Function(x) IO.File.ReadAllText(x)).Single(Function(x) x.Contains("To: vendas" & c.Tag & "@fornecedor.test"))
            Assert.Contains("Subject: Empresa Modelo Ltda - Pedido de Compra 1 - " & nr, enviado)
            ' The attachment is named from the order's series and number, so order 57 of series 1
            ' gives PC_1_57.pdf.
            Assert.Contains("filename=PC_1_" & nr & ".pdf", enviado)
            Assert.Equal(antes + 1, IO.Directory.GetFiles(caixa).Length)
        End Using
    End Sub

    ''' <summary>A released order of the scenario (ComprovanteStatus -1), loaded in FATCompras with its invoice document.</summary>
    Private Function Faturamento(c As Cenario, nr As Decimal, documento As String) As AGE.FATCompras
        ' FATCompras loads only a released order, so the status is set to -1 before the screen
        ' opens.
        Consulta("Update PedidoCompra Set ComprovanteStatus=-1 Where Serie=1 And PedidoNr=@p0", nr)
        Dim f = Abre(Of AGE.FATCompras)()
        ' Series and number load the order. The three invoice fields are typed afterwards, each
        ' through its own handler.
        Campo(f, "Serie", "1")
        Campo(f, "PedidoNr", nr.ToString)
        Campo(f, "ComprovanteTP", "1")
        Campo(f, "ComprovanteSerie", "1")
        Campo(f, "ComprovanteNr", documento)
        Return f
    End Function

    <Fact>
    Sub FATComprasGeraParcelasForaDosFeriadosEGravaAPagar()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' Declared outside the inner Using, so the number survives the order screen's
            ' disposal.
            Dim nr As Decimal
            ' The order screen closes before the invoicing screen opens.
            Using p = Abre(Of AGE.PedidoCompra)()
                nr = PedidoGravado(p, c)
            End Using
            ' The first installment falls 30 days after the invoice (today); the holidays of the
            ' company's calendar on that day and the next push it two days on.
            For Each d In {30, 31}
                ' Holidays on the company's calendar, the one the constructor set on PVenda, at
                ' today + 30 and + 31.
                Consulta("Insert Into FeriadoItem (CalendarioNr, Dia, Feriado) Values (@p0, @p1, N'Feriado')", c.CalendarioNr, Date.Today.AddDays(d))
            Next
            Using f = Faturamento(c, nr, "NF" & c.Tag)
                Assert.Equal("Fornecedor " & c.Tag, f.Controls("Colaborador").Text)
                ' The invoice value is the order's total.
                Assert.Equal("50,25", f.Controls("ComprovanteVl").Text)
                ' The plan gives today + 30. That day is a holiday and so is + 31, so the first
                ' due date becomes + 32.
                Assert.Equal(Date.Today.AddDays(32), CDate(f.Controls("DTPrimeira").Text))
                ' Returns True when the installments were generated.
                Assert.True(Chama(f, "GerarParcelas", f.Controls("cmdGerar")))
                Dim g = CType(f.Controls("dgdados"), DataGridView)
                ' Row 0 carries the total, and rows 1 and 2 the installments.
                Assert.Equal("50,25", g("Valor", 0).FormattedValue)
                ' 50.25 / 2 = 25.125: the first installment gets 25.13 and the second the
                ' remaining 25.12. The second falls 30 days after the first, at + 62, a day with
                ' no holiday.
                Assert.Equal({"1 25,13 " & Date.Today.AddDays(32).ToString("dd/MM/yyyy"), "2 25,12 " & Date.Today.AddDays(62).ToString("dd/MM/yyyy")},
                             {1, 2}.Select(Function(i) g("Parcela", i).FormattedValue & " " & g("Valor", i).FormattedValue & " " & g("Vencimento", i).FormattedValue))
                ' Once installments exist the document number is locked.
                Assert.False(f.Controls("ComprovanteNr").Enabled)
                ' The save shows no message and clears the order from the screen.
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal("", f.Controls("PedidoNr").Text)
            End Using
            ' The payable of the supplier's invoice, its two titles, and the order billed (100).
            Dim pagar = Consulta("Select PagarNr From Pagar Where ColaboradorNr=@p0 And ComprovanteNr=@p1", c.Fornecedor, "NF" & c.Tag)
            ' Company 1, the invoice value, the order number, the scenario's plan, and Cancelado
            ' 0.
            Assert.Equal("1 50.25 " & nr & " " & c.Plano & " 0", Consulta("Select Concat(PVendaNr, ' ', ComprovanteVL, ' ', PedidoNr, ' ', Plano, ' ', Cancelado) From Pagar Where PagarNr=@p0", pagar))
            ' Two titles summing 50.25, drawn on the bank account the constructor set for the
            ' company.
            Assert.Equal("2 50.25 " & c.BancoContaNr & " 1", Consulta("Select Concat(Count(*), ' ', Sum(Valor), ' ', Max(BancoContaNr), ' ', Min(TituloTP)) From PGTitulos Where PagarNr=@p0", pagar))
            Assert.Equal(Date.Today.AddDays(32), CDate(Consulta("Select Min(Vencimento) From PGTitulos Where PagarNr=@p0", pagar)))
            ' The order is marked 100 and keeps the invoice's document number.
            Assert.Equal("100 NF" & c.Tag, Consulta("Select Concat(ComprovanteStatus, ' ', ComprovanteNr) From PedidoCompra Where Serie=1 And PedidoNr=@p0", nr))
        End Using
    End Sub

    <Fact>
    Sub FATComprasCancelaParcelasERecusaEntradaDataEDocumentoRepetido()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' Two orders of the same supplier. CancelInput clears the screen between them so the
            ' second is a new order.
            Dim nr1, nr2 As Decimal
            Using p = Abre(Of AGE.PedidoCompra)()
                nr1 = PedidoGravado(p, c)
                Chama(p, "CancelInput", False)
                nr2 = PedidoGravado(p, c)
            End Using
            ' Both invoices use the same document number, to test the repeated-document check.
            Dim documento = "D" & c.Tag
            Using f = Faturamento(c, nr1, documento)
                Dim g = CType(f.Controls("dgdados"), DataGridView)
                ' Generates the installments so that cancelling them has something to remove.
                Assert.True(Chama(f, "GerarParcelas", f.Controls("cmdGerar")))
                Assert.Equal("1", g("Parcela", 1).FormattedValue)
                ' Cancelling the installments empties the grid and opens the invoice again.
                Chama(f, "CancelarParcelas", f.Controls("NovoPlano"))
                Assert.Equal("", g("Parcela", 1).FormattedValue)
                Assert.True(f.Controls("ComprovanteNr").Enabled)
                ' An entry as large as the order, and a first installment before the invoice, are refused.
                f.Controls("VLEntrada").Text = "50,25"
                ' VDActiveControl returns False when the field's validation refuses the value.
                Assert.False(OForm.Funcs.VDActiveControl(f.Controls("VLEntrada")))
                f.Controls("VLEntrada").Text = ""
                ' Validating the emptied field again lets the rest of the test continue without an
                ' entry.
                OForm.Funcs.VDActiveControl(f.Controls("VLEntrada"))
                Campo(f, "DTPrimeira", Date.Today.AddDays(-1).ToString("ddMMyyyy"))
                ' The document is dated today, so yesterday is refused.
                Assert.Equal({"Data da primeira parcela deve ser maior ou igual a data de emissão do documento."}, Mensagens(Sub() Chama(f, "GerarParcelas", f.Controls("cmdGerar"))))
                Campo(f, "DTPrimeira", Date.Today.AddDays(10).ToString("ddMMyyyy"))
                Assert.True(Chama(f, "GerarParcelas", f.Controls("cmdGerar")))
                ' + 10 is kept as it is: this scenario's calendar has no holidays.
                Assert.Equal(Date.Today.AddDays(10).ToString("dd/MM/yyyy"), g("Vencimento", 1).FormattedValue)
                ' The first invoice is saved with no message.
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
            End Using
            ' The same invoice of the supplier is not entered twice.
            Dim pagar = Consulta("Select PagarNr From Pagar Where ColaboradorNr=@p0 And ComprovanteNr=@p1", c.Fornecedor, documento)
            Using f = Faturamento(c, nr2, documento)
                Assert.True(Chama(f, "GerarParcelas", f.Controls("cmdGerar")))
                ' The same document of the same supplier is refused on save.
                Assert.Equal({"Documento já lançado - Contas a Pagar nº " & pagar}, Mensagens(Sub() Chama(f, "UPDateForm")))
            End Using
            ' Only the first payable exists for the supplier.
            Assert.Equal(1, CInt(Consulta("Select Count(*) From Pagar Where ColaboradorNr=@p0", c.Fornecedor)))
            ' The second order keeps the -1 that Faturamento set: it was not billed.
            Assert.Equal(-1, CInt(Consulta("Select ComprovanteStatus From PedidoCompra Where Serie=1 And PedidoNr=@p0", nr2)))
        End Using
    End Sub

    <Fact>
    Sub ReqCompraEnviaDoisItensParaAprovacaoERecusaSemItemEPrevisaoAnterior()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.ReqCompra)()
            ' Typing company 1 fills its name.
            Campo(f, "PVendaNr", "1")
            Assert.Equal("Empresa", f.Controls.Find("PVenda", True)(0).Text)
            Campo(f, "Serie", "1")
            Campo(f, "EmitidoEm", Date.Today.ToString("ddMMyyyy"))
            ' An earlier forecast date is refused as the field is left; the message ends with a
            ' space, as the screen writes it.
            Assert.Equal({"Previsão Entrega não deve ser menor que Emissão "}, Campo(f, "PrevisaoEntrega", Date.Today.AddDays(-1).ToString("ddMMyyyy")))
            Campo(f, "PrevisaoEntrega", Date.Today.AddDays(5).ToString("ddMMyyyy"))
            ' EnviaAprovacao receives the Iniciar control as sender.
            Dim envia = Sub() Chama(f, "EnviaAprovacao", f.Controls.Find("Iniciar", True)(0))
            ' Yes would answer a confirmation, but the check for products comes first.
            Assert.Equal({"Necessário informar ao menos 1 Produto"}, Mensagens(envia, DialogResult.Yes))
            Celula(f, 1, "Codigo", c.Codigo(0))
            ' The product's name equals its code, "CA" plus Tag.
            Assert.Equal("C" & "A" & c.Tag, CType(f.Controls.Find("dgdados", True)(0), DataGridView)("Produto", 1).Value)
            Celula(f, 1, "Qtde", "3")
            Celula(f, 2, "Codigo", c.Codigo(1))
            Celula(f, 2, "Qtde", "5")
            ' The requisition counter before sending. The send must take this number and advance
            ' the counter by one.
            Dim proximo = CInt(Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='ReqCompra' And Serie=1"))
            ' The confirmation is the only message shown.
            Assert.Equal({"Confirma envio para aprovação?"}, Mensagens(envia, DialogResult.Yes))
            Assert.Equal(proximo + 1, CInt(Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='ReqCompra' And Serie=1")))
            ' Sent for approval (2) with its two items.
            Assert.Equal("2 1 2 8.000", Consulta("Select Concat(R.Status, ' ', R.UsuarioNr, ' ', Count(*), ' ', Sum(I.Qtde)) From ReqCompra R Inner Join ReqCItem I On I.Serie=R.Serie And I.RCNr=R.RCNr Where R.Serie=1 And R.RCNr=@p0 Group By R.Status, R.UsuarioNr", proximo))
            ' Reloads the sent requisition by company, series and number.
            Campo(f, "PVendaNr", "1")
            Campo(f, "Serie", "1")
            Campo(f, "RCNr", proximo.ToString)
            ' Status 2 is shown as Em Aprovação.
            Assert.Equal("Em Aprovação", f.Controls.Find("DSStatus", True)(0).Text)
            Assert.Equal(c.Codigo(1), CType(f.Controls.Find("dgdados", True)(0), DataGridView)("Codigo", 2).Value)
            ' Once sent, the emission date can no longer be edited.
            Assert.False(f.Controls.Find("EmitidoEm", True)(0).Enabled)
        End Using
    End Sub

    ''' <summary>A new requisition's first item picked in the products' list of the column (the cell's icon and a
    ''' double click when duplo, else the Down key and Enter): the row takes the product, its quantity is typed and
    ''' F5 saves it.</summary>
    Private Sub ReqCompraPelaLista(coluna As String, duplo As Boolean)
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.ReqCompra)()
            ' The header as the user types it, each field left through its own handler.
            Campo(f, "PVendaNr", "1") : Campo(f, "Serie", "1")
            Campo(f, "EmitidoEm", Date.Today.ToString("ddMMyyyy")) : Campo(f, "PrevisaoEntrega", Date.Today.AddDays(5).ToString("ddMMyyyy"))
            Dim g As MeGrid.Grid = f.Controls.Find("dgdados", True)(0)
            ' The cell of the given column in row 1 enters edit mode, and its editor takes the
            ' focus so the key or click reaches it.
            g.CurrentCell = g(coluna, 1)
            g.BeginEdit(False)
            g.EditingControl.Focus()
            ' NaLista gets product A's code and the action that opens the list: a click on the
            ' Browse panel's BoxLabel when duplo, or Down in the editor otherwise.
            Assert.Empty(NaLista(c.Codigo(0), Sub() If duplo Then Chama(f.Controls("Browse").Controls("BoxLabel"), "OnClick", EventArgs.Empty) Else Tecla(g.EditingControl, Keys.Down), duplo))
            Celula(f, 1, "Qtde", "3")
            ' The counter before F5 equals the number in the save's message.
            Dim nr = Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='ReqCompra' And Serie=1")
            ' F5 is sent to the grid as a key. The message gives series and number, as "1-" and
            ' the counter.
            Assert.Equal({"Requisição inserida com o número 1-" & nr}, Mensagens(Sub() Tecla(g, Keys.F5)))
            ' One item: product A with quantity 3.
            Assert.Equal(c.Produtos(0) & " 3.000", Consulta("Select Concat(ProdutoNr, ' ', Qtde) From ReqCItem Where Serie=1 And RCNr=@p0", nr))
        End Using
    End Sub

    <Fact>
    Sub ReqCompraEscolheOProdutoNaListaDoCodigo()
        ' The Codigo column, with the product picked from the list by a double click.
        ReqCompraPelaLista("Codigo", True)
    End Sub

    ''' <summary>Código empty, the Produto cell opens for the product's name.</summary>
    <Fact>
    Sub ReqCompraEscolheOProdutoNaListaDoProdutoSemCodigo()
        ' The Produto column, with the product picked from the list by Down and Enter.
        ReqCompraPelaLista("Produto", False)
    End Sub

    ''' <summary>Código empty, the products' names typed in Produto: each row takes its product (a name of no product is
    ''' not taken, as a code of none is not), the quantities are typed and F5 saves both items. A new requisition of
    ''' 23 items typed by code takes a 24th by its name in the grid's last row, and F5 saves all 24.</summary>
    <Fact>
    Sub ReqCompraDigitaONomeDoProdutoSemCodigo()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.ReqCompra)()
            Campo(f, "PVendaNr", "1") : Campo(f, "Serie", "1")
            Campo(f, "EmitidoEm", Date.Today.ToString("ddMMyyyy")) : Campo(f, "PrevisaoEntrega", Date.Today.AddDays(5).ToString("ddMMyyyy"))
            Dim g As MeGrid.Grid = f.Controls.Find("dgdados", True)(0)
            ' Typing the name in Produto looks the product up by name.
            Celula(f, 1, "Produto", "CA" & c.Tag)
            ' The name fills the code and the unit UN taken from the product's UReduzida.
            Assert.Equal(c.Codigo(0) & " UN", g("Codigo", 1).FormattedValue & " " & g("UNCom", 1).FormattedValue)
            Celula(f, 1, "Qtde", "3")
            ' A name that matches no product shows no message and leaves row 2 without name or id.
            Assert.Empty(Celula(f, 2, "Produto", "X" & c.Tag))
            Assert.Equal("", g("Produto", 2).FormattedValue & g("ProdutoNr", 2).FormattedValue)
            Celula(f, 2, "Produto", "CB" & c.Tag)
            Celula(f, 2, "Qtde", "5")
            Dim nr = Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='ReqCompra' And Serie=1")
            Assert.Equal({"Requisição inserida com o número 1-" & nr}, Mensagens(Sub() Tecla(g, Keys.F5)))
            ' Items in Item order: A with 3, then B with 5.
            Assert.Equal(c.Produtos(0) & " 3.000 " & c.Produtos(1) & " 5.000", Consulta("Select Group_Concat(Concat(ProdutoNr, ' ', Qtde) Order By Item Separator ' ') From ReqCItem Where Serie=1 And RCNr=@p0", nr))
            ' After F5 the screen is cleared, so the header is typed again for a second
            ' requisition.
            Campo(f, "PVendaNr", "1") : Campo(f, "Serie", "1")
            Campo(f, "EmitidoEm", Date.Today.ToString("ddMMyyyy")) : Campo(f, "PrevisaoEntrega", Date.Today.AddDays(5).ToString("ddMMyyyy"))
            ' Items 1 to 23, each product A with quantity equal to its row.
            For i = 1 To 23
                Celula(f, i, "Codigo", c.Codigo(0)) : Celula(f, i, "Qtde", i.ToString)
            Next
            ' The 24th item goes in by name in the grid's last row.
            Celula(f, 24, "Produto", "CB" & c.Tag)
            Celula(f, 24, "Qtde", "7")
            ' 25 rows: the 24 items and one more.
            Assert.Equal(25, g.Rows.Count)
            nr = Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='ReqCompra' And Serie=1")
            Assert.Equal({"Requisição inserida com o número 1-" & nr}, Mensagens(Sub() Tecla(g, Keys.F5)))
            ' 1 + 2 + … + 23 = 276, plus 7 for the 24th item, gives 283.
            Assert.Equal("24 283.000", Consulta("Select Concat(Count(*), ' ', Sum(Qtde)) From ReqCItem Where Serie=1 And RCNr=@p0", nr))
        End Using
    End Sub

    ''' <summary>A new requisition saved with F5 keeps who entered it (UserCad); opened again, changed and saved,
    ''' who changed it (UserAlt).</summary>
    <Fact>
    Sub ReqCompraGravaQuemCadastraEQuemAltera()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.ReqCompra)()
            Campo(f, "PVendaNr", "1") : Campo(f, "Serie", "1")
            Campo(f, "EmitidoEm", Date.Today.ToString("ddMMyyyy")) : Campo(f, "PrevisaoEntrega", Date.Today.AddDays(5).ToString("ddMMyyyy"))
            Dim g As MeGrid.Grid = f.Controls.Find("dgdados", True)(0)
            Celula(f, 1, "Codigo", c.Codigo(0)) : Celula(f, 1, "Qtde", "3")
            Dim nr = Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='ReqCompra' And Serie=1")
            Mensagens(Sub() Tecla(g, Keys.F5))
            ' Concat turns the number into text to compare with "1", the user of the login above.
            Assert.Equal("1", Consulta("Select Concat('', UserCad) From ReqCompra Where Serie=1 And RCNr=@p0", nr))
            ' Reopened as the user does, each field typed and left with Tab.
            For Each v In {("PVendaNr", "1"), ("Serie", "1"), ("RCNr", nr.ToString)}
                ' Tecla sends a real Tab key to the field, unlike Campo, which calls the
                ' validation directly.
                Dim t = f.Controls.Find(v.Item1, True)(0) : t.Text = v.Item2 : Tecla(t, Keys.Tab)
            Next
            ' Changing the quantity marks the requisition as changed for the next F5.
            Celula(f, 1, "Qtde", "4")
            Mensagens(Sub() Tecla(g, Keys.F5))
            ' UserCad keeps the creator, UserAlt records the changer, and the item now holds 4.
            Assert.Equal("1 1 4.000", Consulta("Select Concat(R.UserCad, ' ', R.UserAlt, ' ', I.Qtde) From ReqCompra R Inner Join ReqCItem I On I.Serie=R.Serie And I.RCNr=R.RCNr Where R.Serie=1 And R.RCNr=@p0", nr))
        End Using
    End Sub

    ''' <summary>A requisition of 25 items, one more than the grid's rows below its first, reopened by number: every
    ''' item is shown, and F5 keeps all 25. One of 23 items reopened takes a 24th, its product's name typed in the
    ''' grid's last row, and F5 keeps all 24.</summary>
    <Fact>
    Sub ReqCompraReabreVinteECincoItensEGravaTodos()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.ReqCompra)()
            ' The next requisition number in series 9, or 1 when that series is empty.
            Dim rc = CInt(Consulta("Select IsNull(Max(RCNr), 0) + 1 From ReqCompra Where Serie=9"))
            ' The header is inserted straight into the database with status 1, so the screen only
            ' has to reopen it.
            Consulta("Insert Into ReqCompra (Serie, RCNr, PVendaNr, UsuarioNr, EmitidoEm, PrevisaoEntrega, Status) Values (9, @p0, 1, 1, @p1, @p1, 1)", rc, Date.Today)
            For i = 1 To 25
                ' Item i has quantity i. Odd items are product B and even items product A, since i
                ' Mod 2 picks the index.
                Consulta("Insert Into ReqCItem (Serie, RCNr, Item, ProdutoNr, Qtde) Values (9, @p0, @p1, @p2, @p1)", rc, i, c.Produtos(i Mod 2))
            Next
            For Each v In {("PVendaNr", "1"), ("Serie", "9"), ("RCNr", rc.ToString)}
                ' Each field is left with a real Tab key, and none of them may show a message.
                Dim t = f.Controls.Find(v.Item1, True)(0) : t.Text = v.Item2 : Assert.Empty(Mensagens(Sub() Tecla(t, Keys.Tab)))
            Next
            Dim g As MeGrid.Grid = f.Controls.Find("dgdados", True)(0)
            ' Row 25 shows item 25, so every item loaded into the grid.
            Assert.Equal("25", g("Item", 25).FormattedValue)
            Mensagens(Sub() Tecla(g, Keys.F5))
            ' 1 + 2 + … + 25 = 325: no item was lost on save.
            Assert.Equal("25 325.000", Consulta("Select Concat(Count(*), ' ', Sum(Qtde)) From ReqCItem Where Serie=9 And RCNr=@p0", rc))
            ' A second requisition with 23 items, all of product A.
            Consulta("Insert Into ReqCompra (Serie, RCNr, PVendaNr, UsuarioNr, EmitidoEm, PrevisaoEntrega, Status) Values (9, @p0, 1, 1, @p1, @p1, 1)", rc + 1, Date.Today)
            For i = 1 To 23
                Consulta("Insert Into ReqCItem (Serie, RCNr, Item, ProdutoNr, Qtde) Values (9, @p0, @p1, @p2, @p1)", rc + 1, i, c.Produtos(0))
            Next
            For Each v In {("PVendaNr", "1"), ("Serie", "9"), ("RCNr", (rc + 1).ToString)}
                Dim t = f.Controls.Find(v.Item1, True)(0) : t.Text = v.Item2 : Assert.Empty(Mensagens(Sub() Tecla(t, Keys.Tab)))
            Next
            ' The 24th item is typed by name in the last row of the reopened requisition.
            Celula(f, 24, "Produto", "CB" & c.Tag)
            Celula(f, 24, "Qtde", "7")
            Assert.Equal(25, g.Rows.Count)
            Mensagens(Sub() Tecla(g, Keys.F5))
            ' 1 + … + 23 = 276, plus 7, gives 283.
            Assert.Equal("24 283.000", Consulta("Select Concat(Count(*), ' ', Sum(Qtde)) From ReqCItem Where Serie=9 And RCNr=@p0", rc + 1))
        End Using
    End Sub

    ''' <summary>GestaoCompras searching the view of the given button, as its click runs, with the filters typed.</summary>
    Private Function Pesquisa(f As Form, botao As String, Optional metodo As String = "GetPedidos") As DataGridView
        ' The method receives the button as sender and must show no message. The result grid is
        ' dgDados.
        Assert.Empty(Mensagens(Sub() Chama(f, metodo, f.Controls.Find(botao, True)(0))))
        Return CType(f.Controls.Find("dgDados", True)(0), DataGridView)
    End Function

    <Fact>
    Sub GestaoComprasAchaORascunhoDoFornecedorLiberaAbreEExporta()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim nr As Decimal
            Using p = Abre(Of AGE.PedidoCompra)()
                nr = PedidoGravado(p, c)
            End Using
            Using f = Abre(Of AGE.GestaoCompras)()
                ' Filters by supplier; its name appears in Colaborador.
                Campo(f, "ColaboradorNr", c.Fornecedor.ToString)
                Assert.Equal("Fornecedor " & c.Tag, f.Controls.Find("Colaborador", True)(0).Text)
                ' Status 0 selects the drafts, as the title asserted next shows.
                Campo(f, "pdStatusNr", "0")
                Dim g = Pesquisa(f, "GetPedidos")
                Assert.Equal("Pedidos de Compra - Fornecedor " & c.Tag & " - Rascunhos", f.Controls.Find("HGrade", True)(0).Text)
                ' One row: the order, shown as Rascunho with its total.
                Assert.Equal({nr & " Rascunho 50,25"}, g.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("PedidoNr").FormattedValue & " " & r.Cells("Situacao").Value & " " & r.Cells("VFiscal").FormattedValue))
                ' The header grid sums the found orders.
                Assert.Equal("50,25", CType(f.Controls.Find("dgHeader", True)(0), DataGridView)("VFiscal", 0).FormattedValue)
                ' Released to the portfolio (-1) by its buyer, it leaves the drafts.
                Assert.Equal({"O Status do pedido selecionado será alterado para 'Carteira'." & vbCr & vbCr & " Deseja Continuar?"},
                             Mensagens(Sub() Chama(f, "LiberaCarteira", f.Controls.Find("cmdLiberaCarteira", True)(0)), DialogResult.Yes))
                ' After the release the draft search no longer finds the order.
                Assert.Equal(0, g.Rows.Count)
                ' ComprovanteStatus -1, and LiberadoCPor records user 1.
                Assert.Equal("-1 1", Consulta("Select Concat(ComprovanteStatus, ' ', LiberadoCPor) From PedidoCompra Where Serie=1 And PedidoNr=@p0", nr))
                ' Status 1 selects the portfolio.
                Campo(f, "pdStatusNr", "1")
                g = Pesquisa(f, "GetPedidos")
                Assert.Equal("Carteira", g("Situacao", 0).Value)
                ' Its chart: one bar of 50,25 for the order.
                Assert.True(Chama(f, "IChart", f.Controls.Find("cmdChart", True)(0)))
                ' Declared as Object, so Series, Points and YValues are resolved late.
                Dim grafico As Object = f.Controls.Find("ChartCompras", True)(0)
                Assert.Equal(50.25, CDbl(grafico.Series("Valor").Points(0).YValues(0)))
                ' The order opens in PedidoCompra.
                Chama(f, "GetOrigem", f.Controls.Find("cmdOrigem", True)(0))
                ' Single throws unless exactly one PedidoCompra is open. Using closes it
                ' afterwards.
                Using p = Application.OpenForms.OfType(Of AGE.PedidoCompra).Single
                    Assert.Equal(nr.ToString, p.Controls("PedidoNr").Text)
                    Assert.Equal("50,25", p.Controls("VFiscal").Text)
                End Using
                ' The search goes to a new workbook under Temp.
                Assert.Single(Planilhas(Sub() Chama(f, "ExportExcel", f.Controls.Find("cmdExcel", True)(0))))
                ' Requisitions are searched by company only: no search of a supplier's.
                Assert.Equal({"Consulta não disponível."}, Mensagens(Sub() Chama(f, "GetProdutos", f.Controls.Find("GetRequisicoes", True)(0))))
            End Using
        End Using
    End Sub

    <Fact>
    Sub GestaoComprasLevaOsProdutosRequisitadosAoPedidoAberto()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.GestaoCompras)()
            ' The next number in series 9.
            Dim rc = CInt(Consulta("Select IsNull(Max(RCNr), 0) + 1 From ReqCompra Where Serie=9"))
            ' A requisition with status 2, the status a sent requisition gets, holding A × 3 and B
            ' × 5.
            Consulta("Insert Into ReqCompra (Serie, RCNr, PVendaNr, UsuarioNr, EmitidoEm, PrevisaoEntrega, Status) Values (9, @p0, 1, 1, @p1, @p1, 2)", rc, Date.Today)
            Consulta("Insert Into ReqCItem (Serie, RCNr, Item, ProdutoNr, Qtde) Values (9, @p0, 1, @p1, 3), (9, @p0, 2, @p2, 5)", rc, c.Produtos(0), c.Produtos(1))
            Campo(f, "PVendaNr", "1")
            ' GetProdutos receives the GetRequisicoes button, which the summary's search uses for
            ' requisitions.
            Dim g = Pesquisa(f, "GetRequisicoes", "GetProdutos")
            ' Other requisitions may list products too, so only rows whose code ends with this Tag
            ' are kept.
            Dim linhas = g.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells("Codigo").Value.ToString.EndsWith(c.Tag)).ToList
            Assert.Equal({c.Codigo(0) & " 3,000", c.Codigo(1) & " 5,000"}, linhas.Select(Function(r) r.Cells("Codigo").Value & " " & r.Cells("Qtde").FormattedValue))
            ' Only the scenario's two rows stay selected, so only they are carried over.
            g.ClearSelection()
            linhas.ForEach(Sub(r) r.Selected = True)
            ' A standalone grid whose single row, "Pedido de Compra", is passed to EscIntegrar as
            ' the chosen destination.
            Dim destino = New DataGridView
            destino.Columns.Add("Opcao", "Opcao")
            destino.Rows.Add("Pedido de Compra")
            Dim integra = Sub() Chama(f, "EscIntegrar", f.Controls.Find("cmdIntegrar", True)(0), destino.Rows(0))
            ' Refused while no PedidoCompra is open with its header filled.
            Assert.Equal({"Necessário abrir formulário Pedido de Compra e preencher os dados do cabeçalho"}, Mensagens(integra))
            Using p = Abre(Of AGE.PedidoCompra)()
                Cabecalho(p, c)
                ' With the header typed, the selected products are carried into the order's grid
                ' without a message.
                Assert.Empty(Mensagens(integra))
                Dim itens = CType(p.Controls("dgdados"), DataGridView)
                Assert.Equal({c.Codigo(0) & " 3,000", c.Codigo(1) & " 5,000"}, {1, 2}.Select(Function(i) itens("Codigo", i).Value & " " & itens("QtdeEmb", i).FormattedValue))
                ' 3 x 2,50 + 5 x 1,20 = 13,50 of goods, with 5% IPI on the first: 13,88.
                Assert.Equal("13,88", p.Controls("VFiscal").Text)
                Dim nr = CDec(Grava(p).Single.Split(" "c).Last)
                ' Two items; Qtde and QtdeEmb both hold 3 + 5 = 8.
                Assert.Equal("2 8.000 8.000", Consulta("Select Concat(Count(*), ' ', Sum(Qtde), ' ', Sum(QtdeEmb)) From PedidoCItem Where Serie=1 And PedidoNr=@p0", nr))
            End Using
        End Using
    End Sub

    <Fact>
    Sub CotacaoCompraGravaNaCarteiraReabreComOFreteCotadoERecusaEmissaoFutura()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.CotacaoCompra)()
            ' PedidoGravado works on CotacaoCompra too, because the fields and grid it types have
            ' the same names.
            Dim nr = PedidoGravado(f, c)
            ' A quotation is an order of the supplier, in the portfolio (-1) with its two items.
            Assert.Equal("50.25 -1 2", Consulta("Select Concat(VFiscal, ' ', ComprovanteStatus, ' ', (Select Count(*) From PedidoCItem I Where I.Serie=P.Serie And I.PedidoNr=P.PedidoNr)) From PedidoCompra P Where Serie=1 And PedidoNr=@p0 And ColaboradorNr=@p1", nr, c.Fornecedor))
            ' CancelInput is called without an argument on this screen.
            Chama(f, "CancelInput")
            ' The quotation is reopened by the order number the save gave.
            Campo(f, "CotacaoNr", nr.ToString)
            Assert.Equal("Fornecedor " & c.Tag, f.Controls("Colaborador").Text)
            Assert.Equal("Carteira", f.Controls("PedidoStatus").Text)
            Assert.Equal(c.Codigo(1), CType(f.Controls("dgdados"), DataGridView)("Codigo", 2).Value)
            ' Its items stay as quoted; the supplier's freight of 10,00 is added to it.
            Campo(f, "Frete", "10")
            ' The freight is added to the total: 50.25 + 10.00 = 60.25.
            Assert.Equal("60,25", f.Controls("VFiscal").Text)
            ' The save shows no message.
            Assert.Empty(Grava(f))
            Assert.Equal("10.00 60.25 2", Consulta("Select Concat(Frete, ' ', VFiscal, ' ', (Select Count(*) From PedidoCItem I Where I.Serie=P.Serie And I.PedidoNr=P.PedidoNr)) From PedidoCompra P Where Serie=1 And PedidoNr=@p0", nr))
            ' A quotation dated after today is refused.
            Campo(f, "CotacaoNr", nr.ToString)
            Campo(f, "EmitidoEm", Date.Today.AddDays(1).ToString("ddMMyyyy"))
            Assert.Equal({"Emissão do pedido não pode ser maior que hoje(" & Date.Today.ToShortDateString & ")."}, Grava(f))
        End Using
    End Sub

    ''' <summary>Types an old-style header field and leaves it, through the screen's own validation.</summary>
    Private Function Valida(f As Form, nome As String, texto As String) As List(Of String)
        Dim ctrl = f.Controls(nome)
        ctrl.Text = texto
        ' Reads the form's private clsCtrls field by reflection. TextValidating is then called
        ' late-bound on it, which Visual Basic allows on an Object with Option Strict Off.
        Dim cls = f.GetType().GetField("clsCtrls", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
        ' A fresh CancelEventArgs is passed; the messages the validation shows are returned.
        Return Mensagens(Sub() cls.TextValidating(ctrl, New ComponentModel.CancelEventArgs))
    End Function

    ''' <summary>Types into an old-style grid cell and presses Enter, through the grid's validation.</summary>
    Private Function Digita(f As Form, linha As Integer, coluna As String, texto As String) As List(Of String)
        Dim g = CType(f.Controls("FGrade"), DataGridView)
        ' The grid takes the focus before its cell is made current and edited.
        g.Focus()
        g.CurrentCell = g(coluna, linha)
        ' The column name is the message shown if the cell is read-only.
        Assert.False(g.CurrentCell.ReadOnly, coluna)
        ' True selects the existing text, so the typed text replaces it.
        g.BeginEdit(True)
        g.EditingControl.Text = texto
        Dim dgv = f.GetType().GetField("clsDGV", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
        ' CellTabEnter on the private clsDGV receives the current cell and Enter, as the grid does
        ' when Enter is pressed.
        Return Mensagens(Sub() dgv.CellTabEnter(g.CurrentCell, New KeyEventArgs(Keys.Enter)))
    End Function

    <Fact>
    Sub InspecaoEntLiberaAoEstoqueRejeitaAoLocalDeRejeicaoERecusaSemInspecaoEDocumentoRepetido()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' Two stock locations named with the Tag, created for this test and deleted in
            ' Finally.
            Dim locais = {1, 2}.Select(Function(i) CInt(Consulta("Insert Into EstoqueLocal (Local, Suspenso) Values (@p0, 0); Select SCOPE_IDENTITY()", "Local " & i & c.Tag))).ToArray
            ' The current value of setting 8100, restored in Finally.
            Dim rejeicao = Consulta("Select Personalizacao From Personal Where PersonalNr=8100")
            Try
                ' Set to the second location. The later assertions expect the rejected goods
                ' there.
                Consulta("Update Personal Set Personalizacao=@p0 Where PersonalNr=8100", locais(1).ToString)
                For Each nr In c.Produtos
                    ' A quality specification for each product, so that their order items are
                    ' marked for inspection.
                    Consulta("Insert Into EspQualidade (ProdutoNr, Item, Especificacao, Unidade, ValorMin, ValorMax) Values (@p0, 1, N'Diâmetro', 'mm', 9.9, 10.1)", nr)
                Next
                Dim pedido As Decimal
                Using p = Abre(Of AGE.PedidoCompra)()
                    pedido = PedidoGravado(p, c)
                End Using
                ' Products with quality specifications are inspected on receipt; the order is invoiced (received).
                Assert.Equal("2 2", Consulta("Select Concat(Count(*), ' ', Sum(Inspecao)) From PedidoCItem Where Serie=1 And PedidoNr=@p0", pedido))
                ' Marked 100 directly, the billed status the invoicing test shows, so that
                ' inspection finds the order.
                Consulta("Update PedidoCompra Set ComprovanteStatus=100 Where Serie=1 And PedidoNr=@p0", pedido)
                ' The grid row holding product i, found by its code. First throws if the product
                ' is not listed.
                Dim linha = Function(f As Form, i As Integer) CType(f.Controls("FGrade"), DataGridView).Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("Codigo").Value) = c.Codigo(i)).Index
                Using f = Abre(Of AGE.InspecaoEnt)()
                    ' Typing the company loads the items awaiting inspection.
                    Assert.Empty(Valida(f, "PVendaNr", "1"))
                    Dim g = CType(f.Controls("FGrade"), DataGridView)
                    Dim a = linha(f, 0)
                    ' Product A's 10 units.
                    Assert.Equal("10,000", g("Qtde", a).FormattedValue)
                    Valida(f, "Dia", Date.Today.ToString("dd/MM/yyyy"))
                    ' The time is typed without validation.
                    f.Controls("hInspecao").Text = "14:30"
                    Valida(f, "InspetorNr", "1")
                    Valida(f, "ComprovanteNr", "NF" & c.Tag)
                    ' Saving before any item is checked is refused.
                    Assert.Equal({"Nenhum item Inspecionado."}, Mensagens(Sub() Chama(f, "UPDateForm")))
                    ' The first product is released to the first location.
                    Assert.Empty(Digita(f, a, "LocalNr", locais(0).ToString))
                    ' The checkboxes are set straight on the cell values.
                    g("Inspecionado", a).Value = True
                    g("Liberado", a).Value = True
                    ' Yes answers the save's question. The message counts one item inspected and
                    ' one released.
                    Assert.Equal({"Produtos: 1 Inspecionado(s) - 1 Liberado(s)"}, Mensagens(Sub() Chama(f, "UPDateForm"), DialogResult.Yes))
                End Using
                ' The stock movement the save created under the document number.
                Dim ocorrencia = Consulta("Select OcorrenciaNr From MVEstoque Where ComprovanteNr=@p0", "NF" & c.Tag)
                ' Inspected 1, the time "14:30" stored as 1430, inspector 1, and the movement's
                ' occurrence.
                Assert.Equal("1 1430 1 " & ocorrencia, Consulta("Select Concat(Inspecionado, ' ', hInspecao, ' ', InspetorNr, ' ', OcorrenciaNr) From PedidoCItem Where Serie=1 And PedidoNr=@p0 And Item=1", pedido))
                ' The 10 released units are in stock at the first location.
                Assert.Equal(10D, CDec(Consulta("Select EstoqueFisico From Estoque Where PVendaNr=1 And ProdutoNr=@p0 And LocalNr=@p1", c.Produtos(0), locais(0))))
                Using f = Abre(Of AGE.InspecaoEnt)()
                    Valida(f, "PVendaNr", "1")
                    Dim g = CType(f.Controls("FGrade"), DataGridView)
                    Dim b = linha(f, 1)
                    Valida(f, "Dia", Date.Today.ToString("dd/MM/yyyy"))
                    f.Controls("hInspecao").Text = "15:00"
                    Valida(f, "InspetorNr", "1")
                    ' The receipt already in stock is refused.
                    Assert.Equal({"Comprovante já lançado no estoque!"}, Valida(f, "ComprovanteNr", "NF" & c.Tag))
                    Assert.Equal("", f.Controls("ComprovanteNr").Text)
                    ' A new document number for the second inspection.
                    Valida(f, "ComprovanteNr", "NFB" & c.Tag)
                    ' The second product, inspected and not released, goes to the rejection location.
                    Digita(f, b, "LocalNr", locais(0).ToString)
                    g("Inspecionado", b).Value = True
                    Assert.Equal({"Produtos: 1 Inspecionado(s) - 0 Liberado(s)"}, Mensagens(Sub() Chama(f, "UPDateForm"), DialogResult.Yes))
                End Using
                ' An item inspected but not released is stored as 2.
                Assert.Equal(2, CInt(Consulta("Select Inspecionado From PedidoCItem Where Serie=1 And PedidoNr=@p0 And Item=2", pedido)))
                ' B's 20 units went to the second location, the one set in 8100, not the one
                ' typed.
                Assert.Equal(20D, CDec(Consulta("Select EstoqueFisico From Estoque Where PVendaNr=1 And ProdutoNr=@p0 And LocalNr=@p1", c.Produtos(1), locais(1))))
            Finally
                ' Runs even when an assertion fails. Stock rows go before the locations and before
                ' Cenario deletes the products.
                Consulta("Update Personal Set Personalizacao=@p0 Where PersonalNr=8100", rejeicao)
                For Each nr In c.Produtos
                    ' Movements are found through their items, so they go before the items. Stock
                    ' and specifications follow.
                    Consulta("Delete From MVEstoque Where OcorrenciaNr In (Select OcorrenciaNr From MVEstoqueItem Where ProdutoNr=@p0); Delete From MVEstoqueItem Where ProdutoNr=@p0; Delete From Estoque Where ProdutoNr=@p0; Delete From EspQualidade Where ProdutoNr=@p0", nr)
                Next
                For Each l In locais : Consulta("Delete From EstoqueLocal Where LocalNr=@p0", l) : Next
            End Try
        End Using
    End Sub

    ' The quotation's referenced documents and the purchase search by operation and use.

    <Fact>
    Sub CotacaoCompraGravaOsDocumentosReferenciados()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = Abre(Of AGE.CotacaoCompra)()
            Dim nr = PedidoGravado(f, c)
            Chama(f, "CancelInput")
            Campo(f, "CotacaoNr", nr.ToString)
            ' Its Documentos button opens the referenced documents.
            Chama(f.Controls("cmdDocs"), "OnClick", EventArgs.Empty)
            Assert.True(f.Controls("dkDocs").Visible)
            ' Inserts the typed document through the InsDoc control's click and returns its
            ' messages.
            Dim inclui = Function() Mensagens(Sub() Chama(f.Controls.Find("InsDoc", True)(0), "OnClick", EventArgs.Empty))
            ' A paper invoice, NF-e 0 and Tab past the key, and an NF-e by its key.
            Campo(f, "DocumentoNr", "1")
            Dim nfe = f.Controls.Find("DocNFe", True)(0)
            ' Types 0 into the NF-e field with the focus on it, then Tab moves past the key field.
            nfe.Focus() : nfe.Text = "0"
            nfe.Parent.SelectNextControl(nfe, True, True, False, True)
            Campo(f, "DocModelo", "1") : Campo(f, "DocSerie", "1") : Campo(f, "DocNumero", "321") : Campo(f, "DocData", "01122026")
            ' The paper invoice is added with no message.
            Assert.Empty(inclui())
            ' The second document is an NF-e, typed with its key.
            Campo(f, "DocumentoNr", "2") : Campo(f, "DocNFe", "1")
            Campo(f, "DocChave", "35261211222333000181550010000001231000001239")
            Campo(f, "DocData", "01122026")
            Assert.Empty(inclui())
            ' Both documents are listed in the grid.
            Assert.Equal(2, CType(f.Controls.Find("fgDocs", True)(0), DataGridView).Rows.Count)
            Assert.Equal("1:0:321 2:1:123", Consulta("Select Group_Concat(Concat(DocumentoNr, ':', DocNFe, ':', DocNumero) Order By DocumentoNr Separator ' ') From PedidoDocRef Where Serie=1 And PedidoNr=@p0 And ColaboradorNr=@p1", nr, c.Fornecedor))
        End Using
    End Sub

    <Fact>
    Sub GestaoComprasPesquisaPelaOperacaoEPeloUsoMarcados()
        Assert.True(Login("admin", "admin"))
        ' A tag of its own, since this use is created outside the scenario.
        Dim tag = Guid.NewGuid.ToString("N").Substring(0, 6)
        ' Created before Cenario, so Finally deletes it after Cenario's Dispose has removed the
        ' orders that refer to it.
        Dim uso = CInt(Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", "Consumo " & tag))
        Try
            Using c As New Cenario
                Dim pedidos As New List(Of Decimal)
                Using p = Abre(Of AGE.PedidoCompra)()
                    pedidos.Add(PedidoGravado(p, c))
                    pedidos.Add(PedidoGravado(p, c))
                End Using
                ' The second is of the seeded operation 1 and another use.
                Consulta("Update PedidoCompra Set OperacaoNr=1, UsoNr=@p1 Where Serie=1 And PedidoNr=@p0", pedidos(1), uso)
                Using f = Abre(Of AGE.GestaoCompras)()
                    Campo(f, "ColaboradorNr", c.Fornecedor.ToString)
                    ' Checks or unchecks the list item whose second column equals nr. If none
                    ' matches, FindIndex gives -1 and SetItemChecked throws.
                    Dim marca = Sub(lista As String, nr As Integer, marcado As Boolean)
                                    Dim l = CType(f.Controls.Find(lista, True)(0), CheckedListBox)
                                    l.SetItemChecked(l.Items.Cast(Of DataRowView).ToList.FindIndex(Function(x) CInt(x(1)) = nr), marcado)
                                End Sub
                    ' Runs the order search and returns the numbers found.
                    Dim achados = Function() Pesquisa(f, "GetPedidos").Rows.Cast(Of DataGridViewRow).Select(Function(r) CDec(r.Cells("PedidoNr").Value)).ToList
                    marca("Operacao", c.OperacaoNr, True)
                    ' With the scenario's operation checked, only the first order matches.
                    Assert.Equal({pedidos(0)}, achados())
                    Assert.EndsWith(" - " & c.Operacao, f.Controls.Find("HGrade", True)(0).Text)
                    marca("Operacao", c.OperacaoNr, False)
                    marca("Uso", uso, True)
                    ' With the operation unchecked and the new use checked, only the second order
                    ' matches.
                    Assert.Equal({pedidos(1)}, achados())
                End Using
            End Using
        Finally
            ' Runs after Cenario has deleted both orders, whether or not the test passed.
            Consulta("Delete From CFOPUso Where UsoNr=@p0", uso)
        End Try
    End Sub
End Class
