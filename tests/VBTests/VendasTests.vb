''' <summary>
''' The sales screens through their own handlers: a field is left as the program leaves it
''' (OForm.Funcs.VDActiveControl runs its look-up and handlers), a grid cell as Tab leaves it
''' (OGrid.Funcs.ExecValidating), and the screen's save runs as F5 runs it. Each test makes its own
''' company data, customers, products and tax rules (states XA and XB) and removes them.
''' </summary>
Public Class VendasTests
    ''' <summary>Data of one test: a company in XA, customers in XA and XB, two products and the rules that tax them.</summary>
    Private Class Cenario
        Implements IDisposable
        ''' <summary>
        ''' Six hex characters of a new GUID mark every name, code and city the scenario makes. This
        ''' keeps rows of other runs apart, and tests and Dispose find their own rows by it. Product
        ''' codes use the whole tag, and IPI codes use its first two characters: with tag 3f9a1c the
        ''' codes are A3f9a1c and B3f9a1c, and the IPI codes are 99993f01 and 99993f02.
        ''' </summary>
        Public ReadOnly Tag As String = Guid.NewGuid.ToString("N").Substring(0, 6)
        ''' <summary>
        ''' OperacaoNr and UsoNr together key the CFOP and OperacaoEvento rows that Dispose removes.
        ''' Operacao and Uso are the names typed into a screen's header, and FormaPagtoNr is typed
        ''' as the payment form.
        ''' </summary>
        Public OperacaoNr As Integer, UsoNr As Integer, Operacao As String, Uso As String, FormaPagtoNr As Integer
        ''' <summary>
        ''' Colaborador numbers of the two customers, and the products in creation order.
        ''' Produtos(0) is A, sold at 2,50 with 5% IPI. Produtos(1) is B, sold at 1,20 with no IPI.
        ''' </summary>
        Public ClienteXA As Integer, ClienteXB As Integer, Produtos As New List(Of Integer)
        ''' <summary>
        ''' Identity values of the cities and addresses made for XA and XB, in that order. Index 0
        ''' is the XA one, which both the company and the XA customer point at.
        ''' </summary>
        Private ReadOnly municipios As New List(Of Integer), enderecos As New List(Of Integer)
        ''' <summary>
        ''' Company 1's address as it was before the scenario moved it to XA. Dispose writes it back
        ''' unchanged.
        ''' </summary>
        Private ReadOnly codLogEmpresa As Object

        ''' <summary>
        ''' Builds the rows in dependency order. First come cities and addresses, then company 1
        ''' moved onto the XA address, then customers on those addresses. Next come products with
        ''' their company prices and IPI rates, the ICMS rates between XA and XB, the sale operation
        ''' with its event and CFOP rules, and the payment form. Inserts whose key is needed read it
        ''' back with SCOPE_IDENTITY.
        ''' </summary>
        Sub New()
            Operacao = "Venda " & Tag : Uso = "Revenda " & Tag
            For Each uf In {"XA", "XB"}
                ' The address inserted next takes municipios.Last, the city just made for the same
                ' state.
                municipios.Add(Consulta("Insert Into Municipio (Pais, UF, Municipio) Values (N'Brasil', @p0, @p1); Select SCOPE_IDENTITY()", uf, "Cidade " & Tag))
                enderecos.Add(Consulta("Insert Into Endereco (CEP, Endereco, MunicipioNr) Values (1000000, @p0, @p1); Select SCOPE_IDENTITY()", "Rua " & Tag, municipios.Last))
            Next
            ' Read before the update below, so Dispose can restore it.
            codLogEmpresa = Consulta("Select CodLogc From PVenda Where PVendaNr=1")
            ' Company 1 is placed in XA on the first address with CRTRNr 3. Each customer's state
            ' compared with XA decides the ICMS rate and CFOP destination the order tests expect.
            Consulta("Update PVenda Set CodLogc=@p0, CRTRNr=3 Where PVendaNr=1", enderecos(0))
            ' The XA customer shares the company's state, giving intrastate sales; the XB customer
            ' gives interstate ones.
            ClienteXA = NovoCliente("Cliente XA " & Tag, enderecos(0))
            ClienteXB = NovoCliente("Cliente XB " & Tag, enderecos(1))
            ' Each tuple holds a code prefix, sale price, IPI code and IPI rate: A sells at 2,50
            ' with 5% and B at 1,20 with 0%. For example, 10 of A at 2,50 is 25,00 of goods plus
            ' 1,25 of IPI.
            For Each p In {("A", 2.5D, "9999" & Tag.Substring(0, 2) & "01", 5D), ("B", 1.2D, "9999" & Tag.Substring(0, 2) & "02", 0D)}
                ' The code doubles as the product's description; unit UN and gross weight 1 are
                ' fixed.
                Dim nr = Consulta("Insert Into Produto (Codigo, Produto, UReduzida, IPICodigo, PesoBruto) Values (@p0, @p0, 'UN', @p1, 1); Select SCOPE_IDENTITY()", p.Item1 & Tag, p.Item3)
                Produtos.Add(nr)
                ' Company 1's terms for the product: cost 1, commission 5% and discount limit 10%.
                ' The 5% gives the commission tests their 0,55 on a base of 11,00. The 10% limit
                ' admits the 8% discount of a price typed as 2,30.
                Consulta("Insert Into ProdutoEmpresa (PVendaNr, ProdutoNr, PrecoVenda, PrecoCusto, Comissao, DescontoLimite) Values (1, @p0, @p1, 1, 5, 10)", nr, p.Item2)
                ' The IPI rate is kept in TIPI under the product's IPI code, one row per product.
                ' Dispose finds it again through the product.
                Consulta("Insert Into TIPI (IPICodigo, Descricao, AIPI) Values (@p0, @p0, @p1)", p.Item3, p.Item4)
            Next
            ' Rates by origin and destination: 18% inside XA, 12% from XA to XB, 17% inside XB.
            ' Dispose removes every row whose origin is XA or XB.
            Consulta("Insert Into ICMSUF (UFR, UFA, AICMSC, AICMSN) Values ('XA', 'XA', 18, 18), ('XA', 'XB', 12, 12), ('XB', 'XB', 17, 17)")
            ' The operation number is the next free one for movement 1, taken as Max + 1 rather
            ' than from an identity.
            OperacaoNr = Consulta("Select IsNull(Max(OperacaoNr), 0) + 1 From OperacaoCVP Where MovimentoNr=1")
            Consulta("Insert Into OperacaoCVP (MovimentoNr, OperacaoNr, Operacao, Mov, comercial) Values (1, @p0, @p1, -1, 1)", OperacaoNr, Operacao)
            UsoNr = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", Uso)
            ' The sale's event for company 1 turns on financial and commission generation, which
            ' the management and commission tests rely on.
            Consulta("Insert Into OperacaoEvento (PVendaNr, MovimentoNr, OperacaoNr, UsoNr, GeraFinanceiro, GeraComissao) Values (1, 1, @p0, @p1, 1, 1)", OperacaoNr, UsoNr)
            ' There is one CFOP rule per destination: DestinoNr 1 with group 5 and DestinoNr 2
            ' with group 6, both with code 102. PIS is 1,65% and COFINS 7,6%. The interstate order
            ' test expects 6102 on the XB customer's items.
            For Each d In {(1, 5), (2, 6)}
                Consulta("Insert Into CFOP (MovimentoNr, CRTRNr, CRTANr, OperacaoNr, UsoNr, DestinoNr, FabricadoPor, Grupo, Codigo, DTICMS, DTIPI, DTPIS, DTCOFINS, APIS, ACOFINS) " &
                         "Values (1, -1, -1, @p0, @p1, @p2, -1, @p3, '102', 1, 1, 1, 1, 1.65, 7.6)", OperacaoNr, UsoNr, d.Item1, d.Item2)
            Next
            ' The payment form typed into the header's FormaPagtoNr, named with the tag.
            FormaPagtoNr = Consulta("Insert Into FormaPagto (FormaPagto) Values (@p0); Select SCOPE_IDENTITY()", "Boleto " & Tag)
            ' Plan 30 is shared: it is inserted only when missing, and Dispose leaves it in place.
            If Consulta("Select Count(*) From PlanoPagto Where Plano='30'") = 0 Then Consulta("Insert Into PlanoPagto (Plano, Descricao) Values ('30', N'30 dias')")
        End Sub

        ''' <summary>A return's operation (an entry one, OperacaoCVP 0) with its events and CFOP 5202/6202
        ''' for returns (MovimentoNr 3); its name.</summary>
        Public Function OperacaoDevolucao() As String
            ' The next free operation number for movement 0, kept in DevolucaoNr so Dispose can
            ' remove these rows.
            DevolucaoNr = Consulta("Select IsNull(Max(OperacaoNr), 0) + 1 From OperacaoCVP Where MovimentoNr=0")
            Consulta("Insert Into OperacaoCVP (MovimentoNr, OperacaoNr, Operacao, Mov, comercial) Values (0, @p0, @p1, 1, 1)", DevolucaoNr, "Compra " & Tag)
            ' The event sits on movement 3, returns, reuses the sale's use and turns on stock
            ' generation.
            Consulta("Insert Into OperacaoEvento (PVendaNr, MovimentoNr, OperacaoNr, UsoNr, GeraEstoque) Values (1, 3, @p0, @p1, 1)", DevolucaoNr, UsoNr)
            ' These rules mirror the sale's, with code 202 in groups 5 and 6. A return from the XA
            ' customer is expected to get 5202.
            For Each d In {(1, 5), (2, 6)}
                Consulta("Insert Into CFOP (MovimentoNr, CRTRNr, CRTANr, OperacaoNr, UsoNr, DestinoNr, FabricadoPor, Grupo, Codigo, DTICMS, DTIPI) " &
                         "Values (3, -1, -1, @p0, @p1, @p2, -1, @p3, '202', 1, 1)", DevolucaoNr, UsoNr, d.Item1, d.Item2)
            Next
            ' The name the return screen's Operacao field is typed with.
            Return "Compra " & Tag
        End Function
        ''' <summary>
        ''' Stays -1 until OperacaoDevolucao runs. Until then, Dispose's return deletes run with -1
        ''' in place of a number this scenario made.
        ''' </summary>
        Private DevolucaoNr As Integer = -1

        ''' <summary>
        ''' Makes a legal-person collaborator registered as an ICMS payer with CRTNr 3 on the given
        ''' address, then its Cliente row. Both customers share the same CNPJ, and only their
        ''' address differs.
        ''' </summary>
        Private Function NovoCliente(nome As String, codLog As Integer) As Integer
            Dim nr = Consulta("Insert Into Colaborador (Colaborador, Pessoa, CNPJCPF, CodLogc, ContribuinteICMS, CRTNr) Values (@p0, N'Jurídica', '11444777000161', @p1, 1, 3); Select SCOPE_IDENTITY()", nome, codLog)
            Consulta("Insert Into Cliente (ColaboradorNr) Values (@p0)", nr)
            Return nr
        End Function

        ''' <summary>
        ''' Removes children before their parents. Order items, referenced documents and orders of
        ''' the two customers go before the customers; then products, rules and operations; then the
        ''' ICMS rates and payment form. Company 1 gets its old address back before the addresses
        ''' and cities are deleted, since it points at the first address until then.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Items carry no customer, so they are matched through their order's Serie and
            ' PedidoNr.
            Consulta("Delete From PedidoVItem Where Exists (Select 1 From PedidoVenda P Where P.Serie=PedidoVItem.Serie And P.PedidoNr=PedidoVItem.PedidoNr And P.ColaboradorNr In (@p0, @p1))", ClienteXA, ClienteXB)
            ' A referenced document goes either by the customer on it or by the order it belongs
            ' to.
            Consulta("Delete From PedidoDocRef Where ColaboradorNr In (@p0, @p1) Or PedidoNr In (Select PedidoNr From PedidoVenda Where ColaboradorNr In (@p0, @p1))", ClienteXA, ClienteXB)
            Consulta("Delete From PedidoVenda Where ColaboradorNr In (@p0, @p1)", ClienteXA, ClienteXB)
            Consulta("Delete From Cliente Where ColaboradorNr In (@p0, @p1); Delete From Colaborador Where ColaboradorNr In (@p0, @p1)", ClienteXA, ClienteXB)
            For Each nr In Produtos
                ' TIPI is deleted first, while the product row can still give its IPI code.
                Consulta("Delete From TIPI Where IPICodigo=(Select IPICodigo From Produto Where ProdutoNr=@p0)", nr)
                ' Price-table items of the product go too, because the price-table tests add them
                ' for company 1.
                Consulta("Delete From ProdutoEmpresa Where ProdutoNr=@p0; Delete From TabelaPrecoItem Where ProdutoNr=@p0; Delete From Produto Where ProdutoNr=@p0", nr)
            Next
            Consulta("Delete From CFOP Where OperacaoNr=@p0 And UsoNr=@p1; Delete From OperacaoEvento Where OperacaoNr=@p0 And UsoNr=@p1", OperacaoNr, UsoNr)
            ' Rows made by OperacaoDevolucao, matched through DevolucaoNr.
            Consulta("Delete From CFOP Where MovimentoNr=3 And OperacaoNr=@p0; Delete From OperacaoEvento Where MovimentoNr=3 And OperacaoNr=@p0; Delete From OperacaoCVP Where MovimentoNr=0 And OperacaoNr=@p0", DevolucaoNr)
            Consulta("Delete From OperacaoCVP Where MovimentoNr=1 And OperacaoNr=@p0; Delete From CFOPUso Where UsoNr=@p1", OperacaoNr, UsoNr)
            ' Every ICMS rate whose origin is XA or XB, covering the three rows the constructor
            ' inserted.
            Consulta("Delete From ICMSUF Where UFR In ('XA', 'XB'); Delete From FormaPagto Where FormaPagtoNr=@p0", FormaPagtoNr)
            ' Written back before the addresses below are deleted, as the company points at the
            ' first one until now.
            Consulta("Update PVenda Set CodLogc=@p0 Where PVendaNr=1", codLogEmpresa)
            For Each nr In enderecos : Consulta("Delete From Endereco Where CodLog=@p0", nr) : Next
            For Each nr In municipios : Consulta("Delete From Municipio Where MunicipioNr=@p0", nr) : Next
        End Sub
    End Class

    ''' <summary>
    ''' Opens a new PedidoVenda owned by the main window. Callers close it through Using.
    ''' </summary>
    Private Function AbrePedido() As Form
        Dim f As New AGE.PedidoVenda
        f.Show(MainWindow())
        Return f
    End Function

    ''' <summary>Types the value and leaves the field, as Tab does.</summary>
    Private Function Campo(f As Form, nome As String, valor As String) As List(Of String)
        ' Find with True searches nested panels, and the first match is taken; a missing name
        ' throws, failing the test.
        Dim c = f.Controls.Find(nome, True)(0)
        c.Text = valor
        ' VDActiveControl runs the field's look-up and leave handlers, as the program does when
        ' focus leaves it. The messages they show are returned, so a refused value is visible to
        ' the caller.
        Return Mensagens(Sub() OForm.Funcs.VDActiveControl(c))
    End Function

    ''' <summary>Types the value in the item grid's cell and leaves it with Tab.</summary>
    Private Function Celula(f As Form, linha As Integer, coluna As String, valor As String) As List(Of String)
        ' dgdados is a direct child of the form, so it is reached by key rather than by Find.
        Dim g = CType(f.Controls("dgdados"), DataGridView)
        ' The order grid's items start at row 1, the markup grid's at row 0, so callers pass the
        ' row they mean.
        g.CurrentCell = g(coluna, linha)
        ' BeginEdit(False) opens the editor without selecting its text, so EditingControl exists
        ' to take the value.
        g.BeginEdit(False)
        Dim ed = CType(g.EditingControl, DataGridViewTextBoxEditingControl)
        ed.Text = valor
        ' ExecValidating with Tab runs the cell's validation as leaving it with Tab does. A
        ' refused value comes back as a message, and the cell keeps its old value.
        Return Mensagens(Sub() OGrid.Funcs.ExecValidating(ed, Keys.Tab))
    End Function

    ''' <summary>
    ''' Fills the header in the order the screen needs. Operation and use come first, then company
    ''' 1, then the customer; a customer typed before the company is refused. After that come issue
    ''' date today, delivery in seven days, plan 30, the scenario's payment form and transport 0.
    ''' Dates are typed as ddMMyyyy digits.
    ''' </summary>
    Private Sub Cabecalho(f As Form, c As Cenario, cliente As Integer)
        Campo(f, "Operacao", c.Operacao)
        Campo(f, "Uso", c.Uso)
        Campo(f, "PVendaNr", "1")
        Campo(f, "ColaboradorNr", cliente.ToString)
        Campo(f, "EmitidoEm", Date.Today.ToString("ddMMyyyy"))
        Campo(f, "PrevisaoEntrega", Date.Today.AddDays(7).ToString("ddMMyyyy"))
        Campo(f, "Plano", "30")
        Campo(f, "FormaPagtoNr", c.FormaPagtoNr.ToString)
        Campo(f, "Transporte", "0")
    End Sub

    Private Function Grava(f As Form) As List(Of String)
        ' UPDateForm with True runs the save as F5 does. On an insert, the single message ends
        ' with the new order number, which callers take as its last word.
        Return Mensagens(Sub() Chama(f, "UPDateForm", True))
    End Function

    Private Function Codigo(nr As Integer) As String
        ' The product's code, as typed into the grid's Codigo column.
        Return Consulta("Select Codigo From Produto Where ProdutoNr=@p0", nr)
    End Function

    <Fact>
    Sub PedidoVendaGravaItensComTributosEReabre()
        Assert.True(Login("admin", "admin"))
        ' Using disposes in reverse order: the form closes first, then the scenario deletes the
        ' rows the form was showing.
        Using c As New Cenario, f = AbrePedido()
            ' The XB customer makes this an interstate sale from the company in XA.
            Cabecalho(f, c, c.ClienteXB)
            Celula(f, 1, "Codigo", Codigo(c.Produtos(0)))
            Celula(f, 1, "QtdeEmb", "10")
            ' 2,30 typed against the 2,50 list price, within the 10% discount limit.
            Celula(f, 1, "PrecoEmb", "2,30")
            Celula(f, 2, "Codigo", Codigo(c.Produtos(1)))
            Celula(f, 2, "QtdeEmb", "20")
            ' 10 x 2,30 + 20 x 1,20 = 47,00 of goods, with 5% IPI on the first: 48,15.
            Assert.Equal("48,15", f.Controls("VFiscal").Text)
            ' The counter for company 0, document PedidoVenda, serie 1 holds the number the next
            ' order takes. The save must use it and advance it by one.
            Dim proximo = CDec(Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='PedidoVenda' And Serie=1"))
            Assert.Equal({"Pedido inserido com o número " & proximo}, Grava(f))
            ' After an insert, the screen is cleared for a new order.
            Assert.Equal("", f.Controls("PedidoNr").Text)
            Assert.Equal(proximo + 1, CDec(Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='PedidoVenda' And Serie=1")))
            Assert.Equal(48.15D, CDec(Consulta("Select VFiscal From PedidoVenda Where Serie=1 And PedidoNr=@p0", proximo)))
            ' Interstate sale (XA to XB): CFOP 6102 and 12% ICMS on each item; the discount from the
            ' price typed (2,30 against 2,50) is 8%.
            Dim itens = Consulta("Select Concat(Count(*), ' ', Sum(VICMS), ' ', Min(CDCFOP), ' ', Max(ADesconto)) From PedidoVItem Where Serie=1 And PedidoNr=@p0", proximo)
            ' 12% of 47,00 of goods is 5,64 of ICMS. The discount is (2,50 − 2,30) / 2,50 = 8%.
            Assert.Equal("2 5.64 6102 8.00", itens)
            ' Typing the number and leaving the field loads the saved order back.
            Campo(f, "PedidoNr", proximo.ToString)
            Assert.Equal(c.ClienteXB.ToString, f.Controls("ColaboradorNr").Text)
            Assert.Equal("48,15", f.Controls("VFiscal").Text)
            ' After the reload, row 2 still holds the second product: items keep their order.
            Assert.Equal(Codigo(c.Produtos(1)), CType(f.Controls("dgdados"), DataGridView)("Codigo", 2).Value)
        End Using
    End Sub

    <Fact>
    Sub PedidoVendaRateiaOFretePeloValorDosItens()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = AbrePedido()
            Cabecalho(f, c, c.ClienteXB)
            Celula(f, 1, "Codigo", Codigo(c.Produtos(0)))
            Celula(f, 1, "QtdeEmb", "10")
            Celula(f, 1, "PrecoEmb", "2,30")
            Celula(f, 2, "Codigo", Codigo(c.Produtos(1)))
            Celula(f, 2, "QtdeEmb", "20")
            ' 10,00 of freight split by the items' value (Personal 5700 = 1): 23,00 and 24,00 of 47,00.
            Campo(f, "Frete", "10,00")
            Dim g = CType(f.Controls("dgdados"), DataGridView)
            ' 23,00 / 47,00 × 10,00 = 4,8936, shown as 4,89. 24,00 / 47,00 × 10,00 = 5,106, shown
            ' as 5,11, and the two add to 10,00.
            Assert.Equal({4.89D, 5.11D}, {CDec(g("vfFrete", 1).Value), CDec(g("vfFrete", 2).Value)})
            ' The order number is the last word of the save's only message; Single throws if
            ' anything else was shown.
            Dim nr = CDec(Grava(f).Single.Split(" "c).Last)
            ' The shares are stored as shown, item by item.
            Assert.Equal("4.89 5.11", Consulta("Select Group_Concat(vfFrete Order By Item Separator ' ') From PedidoVItem Where Serie=1 And PedidoNr=@p0", nr))
            ' The order's fiscal value must equal its items' goods, freight and IPI: 47,00 + 10,00
            ' + 1,15 = 58,15.
            Assert.Equal(CDec(Consulta("Select Sum(VMercadoria + vfFrete + VIPI) From PedidoVItem Where Serie=1 And PedidoNr=@p0", nr)), CDec(Consulta("Select VFiscal From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr)))
        End Using
    End Sub
    <Fact>
    Sub PedidoVendaGravaOLocalDeEntregaEReabre()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = AbrePedido()
            ' A random CEP from 98000000 upward, so a look-up by it finds only this test's
            ' address.
            Dim cep = 98000000 + New Random().Next(999999)
            ' The scenario's XB city, found by the tag in its name.
            Dim municipio = Consulta("Select MunicipioNr From Municipio Where Municipio=@p0 And UF='XB'", "Cidade " & c.Tag)
            ' A delivery address in XB made by the test and removed in Finally.
            Dim codLog = CInt(Consulta("Insert Into Endereco (CEP, Logradouro, Endereco, Bairro, MunicipioNr) Values (@p0, 'Rua', @p1, 'Centro', @p2); Select SCOPE_IDENTITY()", cep, "Entrega " & c.Tag, municipio))
            Try
                ' The XA customer, with delivery to an address in XB.
                Cabecalho(f, c, c.ClienteXA)
                Celula(f, 1, "Codigo", Codigo(c.Produtos(0)))
                Celula(f, 1, "QtdeEmb", "4")
                ' The delivery address by its CEP, with its number.
                Chama(f, "ShowEntrega", f.Controls("cmdRecebedor"))
                Campo(f, "ECEP", cep.ToString)
                ' The CEP look-up fills EEndereco with street type and name joined, and EUF with
                ' XB.
                Assert.Equal("Rua Entrega " & c.Tag & " XB", f.Controls.Find("EEndereco", True)(0).Text & " " & f.Controls.Find("EUF", True)(0).Text)
                Campo(f, "ENumero", "12")
                Dim nr = CDec(Grava(f).Single.Split(" "c).Last)
                ' The order keeps the address by its CodLog, plus the number typed.
                Assert.Equal($"{codLog} 12", Consulta("Select Concat(eCodLog, ' ', ENumero) From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr))
                Campo(f, "PedidoNr", nr.ToString)
                Assert.Equal("Rua Entrega " & c.Tag, f.Controls.Find("EEndereco", True)(0).Text)
                Assert.Equal("12", f.Controls.Find("ENumero", True)(0).Text)
            Finally
                ' The order's reference is cleared first, so the address row can be deleted.
                Consulta("Update PedidoVenda Set eCodLog=Null Where eCodLog=@p0; Delete From Endereco Where CodLog=@p0", codLog)
            End Try
        End Using
    End Sub
    <Fact>
    Sub PedidoVendaRecebeOsProdutosSelecionadosNaGestao()
        Assert.True(Login("admin", "admin"))
        ' A plain form holds a grid shaped like a management screen's: Codigo and Qtde columns,
        ' full-row selection and no new row. With those settings, SelectAll selects just the two
        ' data rows.
        Using c As New Cenario, f = AbrePedido(), tela As New Form, origem As New DataGridView With {.AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
            Cabecalho(f, c, c.ClienteXA)
            ' The products selected in a management screen's grid (GestaoCompras' PopPedidoVenda) go to the order's items.
            origem.Columns.Add("Codigo", "Código") : origem.Columns.Add("Qtde", "Qtde")
            origem.Rows.Add(Codigo(c.Produtos(0)), 3D) : origem.Rows.Add(Codigo(c.Produtos(1)), 4D)
            tela.Controls.Add(origem) : tela.Show()
            origem.SelectAll()
            ' InvokePopulateProdutos reads the selected rows' Codigo and Qtde columns into the
            ' order's items, with no message shown.
            Assert.Empty(Mensagens(Sub() CType(f, AGE.PedidoVenda).InvokePopulateProdutos(origem, "Codigo", "Qtde", "")))
            Dim g = CType(f.Controls("dgdados"), DataGridView)
            ' The products land from row 1, in the source grid's order.
            Assert.Equal({Codigo(c.Produtos(0)), Codigo(c.Produtos(1))}, {g("Codigo", 1).Value.ToString, g("Codigo", 2).Value.ToString})
            ' 3 x 2,50 + 4 x 1,20 = 12,30 of goods, with 5% IPI on the first: 12,68.
            Assert.Equal("12,68", f.Controls("VFiscal").Text)
        End Using
    End Sub
    <Fact>
    Sub PedidoVendaSemClienteNaoGrava()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = AbrePedido()
            ' Operation and use are given, but no company yet.
            Campo(f, "Operacao", c.Operacao)
            Campo(f, "Uso", c.Uso)
            ' The customer comes after the company: typed before it, it is refused.
            Campo(f, "ColaboradorNr", c.ClienteXA.ToString)
            ' The customer's name stays empty because it was refused.
            Assert.Equal("", f.Controls("Colaborador").Text)
            ' The customer field is emptied before company 1 is typed.
            Campo(f, "ColaboradorNr", "")
            Campo(f, "PVendaNr", "1")
            ' Read now so the end can check that no refused save took a number.
            Dim contador = Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='PedidoVenda' And Serie=1")
            ' Without a customer the operation's events are not read, and the save stops there.
            Assert.Empty(Grava(f))
            Assert.Equal("", f.Controls("PedidoNr").Text)
            Campo(f, "ColaboradorNr", c.ClienteXA.ToString)
            Assert.Equal("Cliente XA " & c.Tag, f.Controls("Colaborador").Text)
            ' With the customer given, the save stops at the next missing header field.
            Assert.Equal({"Necessário informar."}, Grava(f))
            Cabecalho(f, c, c.ClienteXA)
            ' With the full header, missing items are the last reason left.
            Assert.Equal({"Nenhum produto informado"}, Grava(f))
            Assert.Equal(contador, Consulta("Select Contador From Contadores Where PVendaNr=0 And Doc='PedidoVenda' And Serie=1"))
        End Using
    End Sub
    ''' <summary>Saves an order of the scenario's customer with one item; its number.</summary>
    Private Function PedidoGravado(f As Form, c As Cenario, cliente As Integer) As Decimal
        ' One item, 4 units of product A: 10,00 of goods and 10,50 with IPI, which the later tests
        ' rely on.
        Cabecalho(f, c, cliente)
        Celula(f, 1, "Codigo", Codigo(c.Produtos(0)))
        Celula(f, 1, "QtdeEmb", "4")
        Dim msg = Grava(f)
        ' Single throws if the save showed any other message, so a failed save stops the test
        ' here.
        Return CDec(msg.Single.Split(" "c).Last)
    End Function

    ''' <summary>Saves an order of the scenario's customer with one item in a screen of its own, then closed; its number.</summary>
    Private Function PedidoGravado(c As Cenario, cliente As Integer) As Decimal
        ' The screen closes before returning, so another screen can open the order.
        Using f = AbrePedido()
            Return PedidoGravado(f, c, cliente)
        End Using
    End Function

    ''' <summary>Saves an order of the customer in XA, reads it back and opens its referenced documents on
    ''' document 1; its number.</summary>
    Private Function DocumentoDoPedido(f As Form, c As Cenario) As Decimal
        ' Saves the order, loads it back, opens the documents panel and starts document 1, ready
        ' for its fields.
        Dim nr = PedidoGravado(f, c, c.ClienteXA)
        Campo(f, "PedidoNr", nr.ToString)
        Chama(f, "ShowDocs", f.Controls("cmdDocs"))
        Campo(f, "DocumentoNr", "1")
        Return nr
    End Function

    ''' <summary>An order whose item has lost its CFOP rule opens with the item marked: the code's tooltip tells the missing rule.</summary>
    <Fact>
    Sub PedidoVendaAbrePedidoComItemSemRegraDeCFOPMarcado()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = AbrePedido()
            Consulta("Update Produto Set Origem=0 Where ProdutoNr=@p0", c.Produtos(0))
            Dim nr = PedidoGravado(f, c, c.ClienteXB)
            ' The interstate rule (DestinoNr 2) is removed after the save, so the XB order now has
            ' no CFOP rule for its item.
            Consulta("Delete From CFOP Where OperacaoNr=@p0 And UsoNr=@p1 And DestinoNr=2", c.OperacaoNr, c.UsoNr)
            ' The load shows no message; the missing rule shows only in the code cell's tooltip.
            Assert.Empty(Campo(f, "PedidoNr", nr.ToString))
            Assert.StartsWith("CFOP não definido.", CType(f.Controls("dgdados"), DataGridView)("Codigo", 1).ToolTipText)
        End Using
    End Sub

    <Fact>
    Sub PedidoVendaDocumentoReferenciadoIncluiEExclui()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = AbrePedido()
            Dim nr = DocumentoDoPedido(f, c)
            Campo(f, "DocNFe", "1")
            Campo(f, "DocChave", "35261211222333000181550010000001231000001239")
            ' Typing the key fills DocNumero by itself.
            Assert.Equal("123", f.Controls.Find("DocNumero", True)(0).Text)
            Campo(f, "DocData", "01122026")
            ' InsertDoc stores the document at once, as the PedidoDocRef count below shows without
            ' any order save.
            Assert.Empty(Mensagens(Sub() Chama(f, "InsertDoc", f.Controls.Find("InsDoc", True)(0))))
            ' The saved key typed again: the saved document's date is shown, and locked.
            Campo(f, "DocChave", "") : Campo(f, "DocChave", "35261211222333000181550010000001231000001239")
            ' A stored key brings back its date in dd/MM/yyyy, with the field disabled.
            Assert.Equal({"01/12/2026", "False"}, {f.Controls.Find("DocData", True)(0).Text, f.Controls.Find("DocData", True)(0).Enabled.ToString})
            Dim g = CType(f.Controls.Find("fgDocs", True)(0), DataGridView)
            Assert.Equal(1, g.Rows.Count)
            Assert.Equal(1, CInt(Consulta("Select Count(*) From PedidoDocRef Where Serie=1 And PedidoNr=@p0 And DocNumero=123", nr)))
            ' RemoveDocRow asks first; Yes removes both the grid row and the stored row.
            Assert.Equal({"Confirma a exclusão do Documento?"}, Mensagens(Sub() Chama(f, "RemoveDocRow", g.Rows(0)), DialogResult.Yes))
            Assert.Equal(0, g.Rows.Count)
            Assert.Equal(0, CInt(Consulta("Select Count(*) From PedidoDocRef Where Serie=1 And PedidoNr=@p0", nr)))
        End Using
    End Sub
    <Fact>
    Sub PedidoVendaDeleteTiraOItemDoPedidoNovoEDoGravado()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = AbrePedido()
            Cabecalho(f, c, c.ClienteXA)
            ' Each tuple holds a row, a product index and a quantity: A ×4, B ×6, A ×2.
            For Each i In {(1, 0, "4"), (2, 1, "6"), (3, 0, "2")}
                Celula(f, i.Item1, "Codigo", Codigo(c.Produtos(i.Item2)))
                Celula(f, i.Item1, "QtdeEmb", i.Item3)
            Next
            Dim g = CType(f.Controls("dgdados"), MeGrid.Grid)
            ' Delete goes to the grid's OnKeyDown with the quantity cell current, as a key press
            ' would.
            Dim apaga = Sub(linha As Integer)
                            g.CurrentCell = g("QtdeEmb", linha)
                            Chama(g, "OnKeyDown", New KeyEventArgs(Keys.Delete))
                        End Sub
            ' Delete on the second item: the third moves up and the cursor stays in the quantity column.
            apaga(2)
            Assert.Equal({Codigo(c.Produtos(0)), Codigo(c.Produtos(0))}, {g("Codigo", 1).Value, g("Codigo", 2).Value})
            Assert.Equal("QtdeEmb", g.CurrentCell.OwningColumn.Name)
            ' 4 and 2 x 2,50 with 5% IPI.
            Assert.Equal("15,75", f.Controls("VFiscal").Text)
            ' Saved with the two remaining items of A: 4 and 2.
            Dim nr = CDec(Grava(f).Single.Split(" "c).Last)
            Campo(f, "PedidoNr", nr.ToString)
            ' Row 1, the item of 4, is removed from the saved order. The next save leaves one item
            ' of 2 units, as the count and sum show.
            apaga(1)
            Grava(f)
            Assert.Equal("1 2.000", Consulta("Select Concat(Count(*), ' ', Sum(Qtde)) From PedidoVItem Where Serie=1 And PedidoNr=@p0", nr))
        End Using
    End Sub
    <Fact>
    Sub PedidoVendaDocumentoReferenciadoSemChaveTomaAEmissao()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = AbrePedido()
            Dim nr = DocumentoDoPedido(f, c)
            ' NF-e 0 and Tab: the key is passed by, and the issue date of the paper invoice stays open.
            Dim nfe = f.Controls.Find("DocNFe", True)(0)
            ' Focus first, so the move below leaves DocNFe as Tab would.
            nfe.Focus() : nfe.Text = "0"
            ' SelectNextControl moves forward to the next tab stop, nested containers included and
            ' wrapping at the end. Leaving DocNFe this way runs its handlers.
            nfe.Parent.SelectNextControl(nfe, True, True, False, True)
            Assert.True(f.Controls.Find("DocData", True)(0).Enabled)
            ' Without a key, the paper invoice is described by model, serie, number and date.
            Campo(f, "DocModelo", "1") : Campo(f, "DocSerie", "1") : Campo(f, "DocNumero", "321") : Campo(f, "DocData", "01122026")
            Assert.Empty(Mensagens(Sub() Chama(f, "InsertDoc", f.Controls.Find("InsDoc", True)(0))))
            ' Stored with DocNFe 0 and number 321.
            Assert.Equal("0 321", Consulta("Select Concat(DocNFe, ' ', DocNumero) From PedidoDocRef Where Serie=1 And PedidoNr=@p0", nr))
        End Using
    End Sub
    <Fact>
    Sub PedidoVendaAbreOsAnexosDoPedido()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = AbrePedido()
            Dim nr = PedidoGravado(f, c, c.ClienteXA)
            Campo(f, "PedidoNr", nr.ToString)
            ' Filled once by the timer; once it is non-empty, later ticks do nothing.
            Dim chave = ""
            ' A Windows Forms timer ticks on the UI thread, so its handler runs while ShowAnexos
            ' is busy with the Anexos screen. The handler reads that screen's fields and closes
            ' it, which lets the call return.
            Using t As New Timer With {.Interval = 150}
                AddHandler t.Tick, Sub()
                                       Dim a = Application.OpenForms.OfType(Of AGE.Anexos).FirstOrDefault(Function(x) x.Visible)
                                       If a Is Nothing OrElse chave <> "" Then Return
                                       ' Form name, serie and number, joined by spaces.
                                       chave = String.Join(" ", a.Controls("Form").Text, a.Controls("ChaveSerie").Text, a.Controls("ChaveNr").Text)
                                       a.Close()
                                   End Sub
                t.Start()
                Chama(f, "ShowAnexos")
            End Using
            ' The attachments of the order: the screen, its serie and number.
            Assert.Equal("PedidoVenda 1 " & nr, chave)
        End Using
    End Sub
    <Fact>
    Sub PedidoVendaDuplicaEExclui()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = AbrePedido()
            Dim nr = PedidoGravado(f, c, c.ClienteXA)
            Campo(f, "PedidoNr", nr.ToString)
            ' The duplicate button is enabled once a saved order is loaded.
            Assert.True(f.Controls("DPPedidoNr").Enabled)
            ' An order not yet invoiced is copied as it is on the screen, without asking.
            Assert.Empty(Mensagens(Sub() Chama(f, "DupPedido", f.Controls("DPPedidoNr"))))
            Assert.Equal("", f.Controls("PedidoNr").Text)
            Dim copia = CDec(Grava(f).Single.Split(" "c).Last)
            ' The copy takes the next number, because no other order is saved in between.
            Assert.Equal(nr + 1, copia)
            ' Product, quantity and goods value of the items match between original and copy.
            Assert.Equal(Consulta("Select Concat(ProdutoNr, ' ', Qtde, ' ', VMercadoria) From PedidoVItem Where Serie=1 And PedidoNr=@p0", nr),
                         Consulta("Select Concat(ProdutoNr, ' ', Qtde, ' ', VMercadoria) From PedidoVItem Where Serie=1 And PedidoNr=@p0", copia))
            Campo(f, "PedidoNr", copia.ToString)
            ' DeleteForm asks, then reports the deletion; Yes answers the question.
            Assert.Equal({"Deseja realmente excluir o Pedido?", "Pedido excluído"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
            Assert.Equal(0, CInt(Consulta("Select Count(*) From PedidoVenda Where Serie=1 And PedidoNr=@p0", copia)))
            Assert.Equal(0, CInt(Consulta("Select Count(*) From PedidoVItem Where Serie=1 And PedidoNr=@p0", copia)))
            ' The original order stays.
            Assert.Equal(1, CInt(Consulta("Select Count(*) From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr)))
        End Using
    End Sub
    <Fact>
    Sub GestaoVendasPesquisaPorClienteESituacaoELiberaRegras()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim nr As Decimal
            Using f = AbrePedido()
                ' Two orders, one per customer, saved in the same screen; only the XA one should
                ' be found.
                nr = PedidoGravado(f, c, c.ClienteXA)
                PedidoGravado(f, c, c.ClienteXB)
            End Using
            Using g As New AGE.GestaoVendas
                g.Show(MainWindow())
                Dim dados = CType(g.Controls.Find("dgDados", True)(0), DataGridView)
                ' Looks up a control anywhere in the screen by name, for the button handlers
                ' called below.
                Dim botao = Function(nome As String) g.Controls.Find(nome, True)(0)
                Campo(g, "PVendaNr", "1")
                Campo(g, "ColaboradorNr", c.ClienteXA.ToString)
                ' Orders of company 1 and the customer: query PD_3.
                Assert.Empty(Mensagens(Sub() Chama(g, "GetPedidos", botao("GetPedidos"))))
                Assert.Equal(1, dados.Rows.Count)
                Assert.Equal(nr, CDec(dados.Rows(0).Cells("PedidoNr").Value))
                ' A newly saved order is listed as Carteira.
                Assert.Equal("Carteira", dados.Rows(0).Cells("Situacao").Value)
                ' The grid's header ends with the customer filter.
                Assert.EndsWith(" - Cliente XA " & c.Tag, g.Controls.Find("HGrade", True)(0).Text)
                ' Concluded orders only (PD_3_5): none.
                Campo(g, "pdStatusNr", "5")
                Assert.Empty(Mensagens(Sub() Chama(g, "GetPedidos", botao("GetPedidos"))))
                Assert.Equal(0, dados.Rows.Count)
                Campo(g, "pdStatusNr", "1")
                ' Back to status 1, where the order is listed again for the release.
                Chama(g, "GetPedidos", botao("GetPedidos"))
                Assert.Equal(1, dados.Rows.Count)
                ' LiberaRegras acts on the selected row.
                dados.Rows(0).Selected = True
                Assert.Equal({"O pedido selecionado ignorará as regras financeiras." & vbCr & vbCr & " Deseja Continuar?"},
                             Mensagens(Sub() Chama(g, "LiberaRegras", botao("cmdLiberaRegras")), DialogResult.Yes))
                ' The flag is both stored and shown in the grid.
                Assert.Equal(1, CInt(Consulta("Select LiberadoRegras From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr)))
                Assert.True(CBool(dados.Rows(0).Cells("LiberadoRegras").Value))
                ' The search goes to a workbook (the Excel stand-in writes it to Temp\ of the program's folder).
                Assert.Single(Planilhas(Sub() Chama(g, "ExportExcel", botao("cmdExcel"))))
                ' The products sold to the customer, and their chart.
                Assert.Empty(Mensagens(Sub() Chama(g, "GetProdutos", botao("GetProdutos"))))
                ' The customer bought 4 units of product A.
                Assert.Equal(4D, CDec(dados.Rows(0).Cells("Qtde").Value))
                ' IChart returns True, and the chart holds one point for the one product.
                Assert.True(Chama(g, "IChart", botao("cmdChart"), "CHGVProduto"))
                ' Typed Object, so its Series is reached late-bound.
                Dim chart As Object = g.Controls.Find("ChartVendas", True)(0)
                Assert.Equal(1, chart.Series(0).Points.Count)
            End Using
        End Using
    End Sub
    <Fact>
    Sub GestaoVendasPesquisaPelaOperacaoMarcadaOsPedidosDosDoisClientes()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim pedidos As New List(Of Decimal)
            Using f = AbrePedido()
                pedidos.Add(PedidoGravado(f, c, c.ClienteXA))
                pedidos.Add(PedidoGravado(f, c, c.ClienteXB))
            End Using
            Using g As New AGE.GestaoVendas
                g.Show(MainWindow())
                Dim dados = CType(g.Controls.Find("dgDados", True)(0), DataGridView)
                ' The operation filter is a CheckedListBox bound to DataRowView rows holding
                ' OperacaoNr.
                Dim ops = CType(g.Controls.Find("Operacao", True)(0), CheckedListBox)
                ' The operations listed are those sold; the scenario's one is checked.
                ops.SetItemChecked(ops.Items.Cast(Of DataRowView).ToList.FindIndex(Function(x) CInt(x("OperacaoNr")) = c.OperacaoNr), True)
                Campo(g, "PVendaNr", "1")
                ' Company and operation (PD_9): the orders of both customers, and only theirs.
                Assert.Empty(Mensagens(Sub() Chama(g, "GetPedidos", g.Controls.Find("GetPedidos", True)(0))))
                ' The orders come in the order they were saved: XA's, then XB's.
                Assert.Equal(pedidos, dados.Rows.Cast(Of DataGridViewRow).Select(Function(r) CDec(r.Cells("PedidoNr").Value)).ToList)
                Assert.EndsWith(" - " & c.Operacao, g.Controls.Find("HGrade", True)(0).Text)
                ' Sales per customer with the same filters (CL_9): one line each.
                Assert.Empty(Mensagens(Sub() Chama(g, "GetClientes", g.Controls.Find("GetClientes", True)(0))))
                ' One row per customer, XA before XB.
                Assert.Equal({"Cliente XA " & c.Tag, "Cliente XB " & c.Tag}, dados.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Colaborador").Value)).ToArray)
            End Using
        End Using
    End Sub
    <Fact>
    Sub GestaoVendasLiberaParaACarteiraSemPendenciaEDentroDoLimite()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' The next receivable number as Max + 1, used for the test's own title and removed in
            ' Finally.
            Dim receber = CInt(Consulta("Select IsNull(Max(ReceberNr), 0) + 1 From Receber"))
            ' Saved in a screen of its own, which is closed before the management screen opens.
            Dim nr = PedidoGravado(c, c.ClienteXA)
            ' Held as a draft (10,50: 4 x 2,50 with 5% IPI); the customer's credit is controlled, 10,00 of limit.
            Consulta("Update PedidoVenda Set ComprovanteStatus=-2 Where Serie=1 And PedidoNr=@p0", nr)
            Consulta("Update Cliente Set ControlaCredito=1, LimiteCredito=10 Where ColaboradorNr=@p0", c.ClienteXA)
            Try
                Using g As New AGE.GestaoVendas
                    g.Show(MainWindow())
                    Dim dados = CType(g.Controls.Find("dgDados", True)(0), DataGridView)
                    ' Each attempt searches again, selects the first row and presses
                    ' LiberaCarteira, answering Yes to any question.
                    Dim libera = Function() Mensagens(Sub()
                                                          Chama(g, "GetPedidos", g.Controls.Find("GetPedidos", True)(0))
                                                          dados.Rows(0).Selected = True
                                                          Chama(g, "LiberaCarteira", g.Controls.Find("cmdLiberaCarteira", True)(0))
                                                      End Sub, DialogResult.Yes)
                    Campo(g, "PVendaNr", "1")
                    Campo(g, "ColaboradorNr", c.ClienteXA.ToString)
                    ' Status 0 lists the held orders.
                    Campo(g, "pdStatusNr", "0")
                    ' 10,50 is more than the 10,00 limit.
                    Assert.Equal({"Pedido com valor maior do que limite de crédito disponível."}, libera())
                    ' An overdue title blocks it whatever the limit.
                    Consulta("Update Cliente Set LimiteCredito=100 Where ColaboradorNr=@p0", c.ClienteXA)
                    ' An open receivable of 20,00 for the customer, with its installment due five
                    ' days ago.
                    Consulta("Insert Into Receber (ReceberNr, PVendaNr, ColaboradorNr, ComprovanteVL, Cancelado) Values (@p0, 1, @p1, 20, 0)", receber, c.ClienteXA)
                    Consulta("Insert Into RCTitulos (ReceberNr, Parcela, Vencimento, Valor) Values (@p0, 1, @p1, 20)", receber, Date.Today.AddDays(-5))
                    Assert.Equal({"Cliente com pendência financeira."}, libera())
                    ' The refused attempts leave the order held.
                    Assert.Equal(-2, CInt(Consulta("Select ComprovanteStatus From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr)))
                    ' Received, it is released to the portfolio and leaves the drafts.
                    Consulta("Update RCTitulos Set RecebidoEm=@p1, ValorRecebido=20, Compensado=1 Where ReceberNr=@p0", receber, Date.Today)
                    Assert.Equal({"O Status do pedido selecionado será alterado para 'Carteira'." & vbCr & vbCr & " Deseja Continuar?"}, libera())
                    Assert.Equal(-1, CInt(Consulta("Select ComprovanteStatus From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr)))
                    ' Released, the order no longer matches the held search, so the grid is empty.
                    Assert.Equal(0, dados.Rows.Count)
                End Using
            Finally
                Consulta("Delete From RCTitulos Where ReceberNr=@p0; Delete From Receber Where ReceberNr=@p0", receber)
            End Try
        End Using
    End Sub

    <Fact>
    Sub GestaoVendasFiltraPeloNumeroDoPedido()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim nr As Decimal
            Using f = AbrePedido()
                PedidoGravado(f, c, c.ClienteXA)
                nr = PedidoGravado(f, c, c.ClienteXA)
            End Using
            ' PedidosDoCliente returns with the search already run, so both orders are listed.
            Using g = PedidosDoCliente(c.ClienteXA)
                Dim dados = CType(g.Controls.Find("dgDados", True)(0), DataGridView)
                ' An order number is a whole number: its cell filters the search by it.
                dados.CurrentCell = dados.Rows.Cast(Of DataGridViewRow).Single(Function(r) CDec(r.Cells("PedidoNr").Value) = nr).Cells("PedidoNr")
                Assert.Empty(Mensagens(Sub() Chama(g, "FilterTable", g.Controls.Find("Filtrar", True)(0))))
                ' The header shows the filter as Pedido = number.
                Assert.EndsWith(" - Pedido = " & nr, g.Controls.Find("HGrade", True)(0).Text)
                Assert.Equal({nr}, dados.Rows.Cast(Of DataGridViewRow).Select(Function(r) CDec(r.Cells("PedidoNr").Value)))
            End Using
        End Using
    End Sub

    ''' <summary>Opens GestaoVendas and searches the orders of the customer in company 1.</summary>
    Private Function PedidosDoCliente(cliente As Integer) As Form
        ' Company 1 and the customer are typed and the search runs before the screen is returned;
        ' the caller disposes it.
        Dim g As New AGE.GestaoVendas
        g.Show(MainWindow())
        Campo(g, "PVendaNr", "1")
        Campo(g, "ColaboradorNr", cliente.ToString)
        Chama(g, "GetPedidos", g.Controls.Find("GetPedidos", True)(0))
        Return g
    End Function

    <Fact>
    Sub GestaoVendasAbreOPedidoSelecionadoNoPedidoVenda()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim nr = PedidoGravado(c, c.ClienteXA)
            Using g = PedidosDoCliente(c.ClienteXA)
                ' The button that opens the selected order is visible for an order search.
                Assert.True(g.Controls.Find("cmdOrigem", True)(0).Visible)
                Chama(g, "GetOrigem", g.Controls.Find("cmdOrigem", True)(0))
                ' Single expects exactly one PedidoVenda open, the one GetOrigem opened; Using
                ' closes it.
                Using p = Application.OpenForms.OfType(Of AGE.PedidoVenda).Single
                    Assert.Equal(nr, CDec(p.Controls("PedidoNr").Text))
                    Assert.Equal(c.ClienteXA.ToString, p.Controls("ColaboradorNr").Text)
                    Assert.Equal(Codigo(c.Produtos(0)), CType(p.Controls("dgdados"), DataGridView)("Codigo", 1).Value)
                    ' Changed and saved there as an order opened from the menu: the change is kept.
                    Celula(p, 1, "QtdeEmb", "5")
                    ' Saved from the screen GetOrigem opened; the quantity goes from 4 to 5.
                    Grava(p)
                    Assert.Equal(5, CInt(Consulta("Select Qtde From PedidoVItem Where Serie=1 And PedidoNr=@p0", nr)))
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Sub GestaoVendasAtualizaOCustoDosItensSemLoteDosPedidosSelecionados()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim pedidos As New List(Of Decimal)
            Using f = AbrePedido()
                pedidos.Add(PedidoGravado(f, c, c.ClienteXA))
                pedidos.Add(PedidoGravado(f, c, c.ClienteXA))
            End Using
            ' The product's cost changes after the orders; the second order's item has a lot.
            Consulta("Update ProdutoEmpresa Set PrecoCusto=1.75 Where PVendaNr=1 And ProdutoNr=@p0", c.Produtos(0))
            ' A lot on the second order's item keeps that item out of the update.
            Consulta("Update PedidoVItem Set nLote='L1' Where Serie=1 And PedidoNr=@p0", pedidos(1))
            Using g = PedidosDoCliente(c.ClienteXA)
                Dim dados = CType(g.Controls.Find("dgDados", True)(0), DataGridView)
                ' Both orders are selected.
                For Each r As DataGridViewRow In dados.Rows : r.Selected = True : Next
                Dim info = ""
                Using t As New Timer With {.Interval = 150}
                    AddHandler t.Tick, Sub()
                                           ' The EditControl dialog is found by name and acted on
                                           ' once.
                                           Dim d = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = "EditControl" AndAlso x.Visible)
                                           If d Is Nothing OrElse info <> "" Then Return
                                           info = d.Controls.Find("lbPedidos", True)(0).Text
                                           Dim b = d.Controls.Find("dkConfirma", True)(0)
                                           ' BeginInvoke runs the confirmation after the tick
                                           ' handler returns, from the dialog's own message loop.
                                           d.BeginInvoke(Sub() Chama(d, "ExecuteCall", b))
                                       End Sub
                    t.Start()
                    Assert.Equal({"1, Pedido(s) atualizado(s)"}, Mensagens(Sub() Chama(g, "ShowEditControl", g.Controls.Find("cmdCusto", True)(0))))
                End Using
                ' The dialog counts two selected orders, while only one is updated.
                Assert.Equal("2, Pedido(s) selecionado(s)", info)
            End Using
            ' The order without a lot takes the new cost, 1,75; the one with a lot keeps 1.
            Assert.Equal(1.75D, CDec(Consulta("Select PrecoCusto From PedidoVItem Where Serie=1 And PedidoNr=@p0", pedidos(0))))
            Assert.Equal(1D, CDec(Consulta("Select PrecoCusto From PedidoVItem Where Serie=1 And PedidoNr=@p0", pedidos(1))))
        End Using
    End Sub

    <Fact>
    Sub GestaoVendasLevaOsItensDoPedidoAImpressaoDeEtiquetas()
        Assert.True(Login("admin", "admin"))
        ' A product label with counter 40, removed in Finally.
        Dim etiqueta = CInt(Consulta("Insert Into Etiqueta (Etiqueta, Contador) Values ('Produto', 40); Select SCOPE_IDENTITY()"))
        Try
            Using c As New Cenario
                Using f = AbrePedido()
                    Cabecalho(f, c, c.ClienteXA)
                    ' Two items, A ×4 and B ×6, so the printing screen should receive two.
                    Celula(f, 1, "Codigo", Codigo(c.Produtos(0))) : Celula(f, 1, "QtdeEmb", "4")
                    Celula(f, 2, "Codigo", Codigo(c.Produtos(1))) : Celula(f, 2, "QtdeEmb", "6")
                    Grava(f)
                End Using
                Using g = PedidosDoCliente(c.ClienteXA)
                    Dim lidos = ""
                    ' The label is chosen from the list; the printing screen opens with the order's two items.
                    Using t As New Timer With {.Interval = 150}
                        AddHandler t.Tick, Sub()
                                               ' Once the printing screen is open, it is read and
                                               ' closed; until then the tick looks for the label
                                               ' browse.
                                               Dim p = Application.OpenForms.OfType(Of AGE.PrintETQ).FirstOrDefault(Function(x) x.Visible)
                                               If p IsNot Nothing Then
                                                   lidos = p.Controls("Etiqueta").Text & " " & p.Controls("Ate").Text
                                                   p.Close()
                                                   Return
                                               End If
                                               Dim b = Application.OpenForms.OfType(Of ETL.ETLBrowse).FirstOrDefault(Function(x) x.Visible)
                                               If b Is Nothing OrElse lidos <> "" Then Return
                                               Dim l = CType(b.Controls("fgBrowse"), DataGridView)
                                               ' The browse row of this test's label; until the
                                               ' browse lists it, the tick waits.
                                               Dim r = l.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(x) CInt(x.Cells("EtiquetaNr").Value) = etiqueta)
                                               If r Is Nothing Then Return
                                               ' Marks the choice as made, so later ticks do not
                                               ' pick again before the printing screen opens.
                                               lidos = "-"
                                               l.CurrentCell = r.Cells("Etiqueta")
                                               ' Escolha runs through BeginInvoke, after the tick
                                               ' returns.
                                               b.BeginInvoke(Sub() Chama(b, "Escolha"))
                                           End Sub
                        t.Start()
                        Mensagens(Sub() Chama(g, "ShowEtiqueta", g.Controls.Find("cmdEtiqueta", True)(0)))
                    End Using
                    ' Label Produto, with Ate at 2 for the two items.
                    Assert.Equal("Produto 2", lidos)
                End Using
                ' The counter is expected to go from 40 to 42, by the two items.
                Assert.Equal(42D, CDec(Consulta("Select Contador From Etiqueta Where EtiquetaNr=@p0", etiqueta)))
            End Using
        Finally
            Consulta("Delete From Etiqueta Where EtiquetaNr=@p0", etiqueta)
        End Try
    End Sub
    <Fact>
    Sub TabelaPrecoIncluiProdutosAjustaEOPedidoUsaOPreco()
        Assert.True(Login("admin", "admin"))
        ' A unique table name; Finally deletes by it, whatever number the table took.
        Dim nome = "Tabela " & Guid.NewGuid.ToString("N").Substring(0, 6)
        Using c As New Cenario
            Try
                Dim nr As Integer
                ' Finds a product's row, skipping rows without a ProdutoNr such as the grid's new
                ' row.
                Dim linha = Function(g As DataGridView, produto As Integer) g.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells("ProdutoNr").Value IsNot Nothing AndAlso CInt(r.Cells("ProdutoNr").Value) = produto)
                Using f As New AGE.TabelaPreco
                    f.Show(MainWindow())
                    Dim g = CType(f.Controls("dgDados"), DataGridView)
                    ' A new name, the company, and every product the company sells with its price.
                    Campo(f, "Tabela", nome)
                    Campo(f, "PVendaNr", "1")
                    ' The add button is enabled once the name and company are given.
                    Assert.True(f.Controls("cmdAddProds").Enabled)
                    Chama(f, "AddProdutos", f.Controls("cmdAddProds"))
                    Assert.Equal(1.2D, CDec(linha(g, c.Produtos(1)).Cells("PrecoVenda").Value))
                    ' No answers the question about another company; the first message carries the
                    ' new number.
                    Dim msg = Mensagens(Sub() Chama(f, "UPDateForm"), DialogResult.No)
                    Assert.Equal("Deseja lançar os produto(s) para mais uma Empresa?", msg.Last)
                    ' The number is the first message's last word, without its closing period.
                    nr = CInt(msg.First.Split(" "c).Last.TrimEnd("."c))
                    Assert.Equal(2.5D, CDec(Consulta("Select PrecoVenda From TabelaPrecoItem Where TabelaPrecoNr=@p0 And PVendaNr=1 And ProdutoNr=@p1", nr, c.Produtos(0))))
                    ' Read back for the company, 10% on the first product, saved over the stored item.
                    Campo(f, "TabelaPrecoNr", nr.ToString)
                    Assert.Equal(nome, f.Controls("Tabela").Text)
                    Campo(f, "PVendaNr", "1")
                    ' Only product A's row is selected, so the 10% reaches it alone: 2,50 × 1,10 =
                    ' 2,75.
                    g.ClearSelection()
                    linha(g, c.Produtos(0)).Selected = True
                    f.Controls("Ajuste").Text = "10"
                    Chama(f, "AplicarAjuste", f.Controls("cmdAplicar"))
                    ' This save only asks about another company, with no message reporting a
                    ' number.
                    Assert.Equal({"Deseja lançar os produto(s) para mais uma Empresa?"}, Mensagens(Sub() Chama(f, "UPDateForm"), DialogResult.No))
                    Assert.Equal(2.75D, CDec(Consulta("Select PrecoVenda From TabelaPrecoItem Where TabelaPrecoNr=@p0 And PVendaNr=1 And ProdutoNr=@p1", nr, c.Produtos(0))))
                    Assert.Equal(1.2D, CDec(Consulta("Select PrecoVenda From TabelaPrecoItem Where TabelaPrecoNr=@p0 And PVendaNr=1 And ProdutoNr=@p1", nr, c.Produtos(1))))
                End Using
                ' An order on that table sells at its price, and the table can then no longer be deleted.
                Dim pedido As Decimal
                Using f = AbrePedido()
                    Cabecalho(f, c, c.ClienteXA)
                    ' The table typed in the header sets the items' prices.
                    Campo(f, "TabelaPrecoNr", nr.ToString)
                    Celula(f, 1, "Codigo", Codigo(c.Produtos(0)))
                    Celula(f, 1, "QtdeEmb", "2")
                    ' 2,75 comes from the table, not the company's 2,50.
                    Assert.Equal(2.75D, CDec(CType(f.Controls("dgdados"), DataGridView)("PrecoEmb", 1).Value))
                    pedido = CDec(Grava(f).Single.Split(" "c).Last)
                End Using
                Using f As New AGE.TabelaPreco
                    f.Show(MainWindow())
                    Campo(f, "TabelaPrecoNr", nr.ToString)
                    ' The deletion is asked, then refused because order 1-number uses the table.
                    Assert.Equal({"Confirma a exclusão da Tabela de Preço?", $"Pedido de Venda 1-{pedido}, possuí esta Tabela"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                End Using
                ' The table is still stored.
                Assert.Equal(1, CInt(Consulta("Select Count(*) From TabelaPreco Where TabelaPrecoNr=@p0", nr)))
            Finally
                ' Items first, then the table, both matched by the unique name.
                Consulta("Delete From TabelaPrecoItem Where TabelaPrecoNr In (Select TabelaPrecoNr From TabelaPreco Where Tabela=@p0); Delete From TabelaPreco Where Tabela=@p0", nome)
            End Try
        End Using
    End Sub
    ''' <summary>Runs acao while a timer, in the EditControl dialog it opens, types valor in NewValue and
    ''' presses dkConfirma (ExecuteCall), closing the dialog if it stays.</summary>
    Private Function NoDialogo(valor As String, acao As Action) As List(Of String)
        ' Set on the first tick that finds the dialog, so later ticks leave it alone.
        Dim feito = False
        Using t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   Dim d = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = "EditControl" AndAlso x.Visible)
                                   If d Is Nothing OrElse feito Then Return
                                   feito = True
                                   ' NewValue takes the value before the confirmation runs.
                                   d.Controls("NewValue").Text = valor
                                   d.BeginInvoke(Sub()
                                                     Chama(d, "ExecuteCall", d.Controls("dkConfirma"))
                                                     ' Closed only if ExecuteCall left it open, as
                                                     ' happens when the value is refused.
                                                     If Not d.IsDisposed Then d.Close()
                                                 End Sub)
                               End Sub
            t.Start()
            ' No answers any question the action asks, such as the price table's question about
            ' another company.
            Return Mensagens(acao, DialogResult.No)
        End Using
    End Function

    <Fact>
    Sub TabelaPrecoRemoveOAjusteEDuplicaComOutroNome()
        Assert.True(Login("admin", "admin"))
        Dim nome = "Tabela " & Guid.NewGuid.ToString("N").Substring(0, 6)
        Using c As New Cenario
            Try
                Using f As New AGE.TabelaPreco
                    f.Show(MainWindow())
                    Dim g = CType(f.Controls("dgDados"), DataGridView)
                    Dim linha = Function(produto As Integer) g.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells("ProdutoNr").Value IsNot Nothing AndAlso CInt(r.Cells("ProdutoNr").Value) = produto)
                    Campo(f, "Tabela", nome)
                    Campo(f, "PVendaNr", "1")
                    Chama(f, "AddProdutos", f.Controls("cmdAddProds"))
                    ' 10% on the products just added, then removed: their prices are back, still to be saved.
                    g.SelectAll()
                    f.Controls("Ajuste").Text = "10"
                    Chama(f, "AplicarAjuste", f.Controls("cmdAplicar"))
                    ' RemoverAjuste brings 2,50 back before anything is saved.
                    Chama(f, "RemoverAjuste", f.Controls("cmdRemover"))
                    Assert.Equal(2.5D, CDec(linha(c.Produtos(0)).Cells("PrecoVenda").Value))
                    ' The new table's number comes from the first message's last word.
                    Dim nr = CInt(Mensagens(Sub() Chama(f, "UPDateForm"), DialogResult.No).First.Split(" "c).Last.TrimEnd("."c))
                    Campo(f, "TabelaPrecoNr", nr.ToString)
                    Campo(f, "PVendaNr", "1")
                    ' 10% on every product, then removed: the prices read are back.
                    g.SelectAll()
                    f.Controls("Ajuste").Text = "10"
                    Chama(f, "AplicarAjuste", f.Controls("cmdAplicar"))
                    ' 10% on 2,50 gives 2,75.
                    Assert.Equal(2.75D, CDec(linha(c.Produtos(0)).Cells("PrecoVenda").Value))
                    Chama(f, "RemoverAjuste", f.Controls("cmdRemover"))
                    Assert.Equal(2.5D, CDec(linha(c.Produtos(0)).Cells("PrecoVenda").Value))
                    Assert.Equal(1.2D, CDec(linha(c.Produtos(1)).Cells("PrecoVenda").Value))
                    ' A copy under the same name is refused; under another, a new table with the products.
                    Assert.True(f.Controls("Duplicar").Enabled)
                    ' The same name is refused with one message.
                    Assert.Equal({"Informar nome diferente da Tabela atual."}, NoDialogo(nome, Sub() Chama(f, "ShowEditControl", f.Controls("Duplicar"))))
                    Dim msg = NoDialogo(nome & "B", Sub() Chama(f, "ShowEditControl", f.Controls("Duplicar")))
                    Dim copia = CInt(Consulta("Select TabelaPrecoNr From TabelaPreco Where Tabela=@p0", nome & "B"))
                    ' The copy reports its own number.
                    Assert.Equal({$"Tabela de Preço gravada com o número {copia}."}, msg)
                    Assert.NotEqual(nr, copia)
                    ' Same products and prices, compared as ProdutoNr:PrecoVenda lists in product
                    ' order.
                    Assert.Equal(Consulta("Select Group_Concat(Concat(ProdutoNr, ':', PrecoVenda) Order By ProdutoNr) From TabelaPrecoItem Where TabelaPrecoNr=@p0", nr),
                                 Consulta("Select Group_Concat(Concat(ProdutoNr, ':', PrecoVenda) Order By ProdutoNr) From TabelaPrecoItem Where TabelaPrecoNr=@p0", copia))
                End Using
            Finally
                ' Both tables are removed by name.
                Consulta("Delete From TabelaPrecoItem Where TabelaPrecoNr In (Select TabelaPrecoNr From TabelaPreco Where Tabela In (@p0, @p1)); Delete From TabelaPreco Where Tabela In (@p0, @p1)", nome, nome & "B")
            End Try
        End Using
    End Sub
    <Fact>
    Sub TabelaPrecoNovaLancadaParaOutraEmpresaFicaNaMesmaTabela()
        Assert.True(Login("admin", "admin"))
        Dim nome = "Tabela " & Guid.NewGuid.ToString("N").Substring(0, 6)
        ' A second company made by the test, deleted last after the table's items.
        Dim emp = CInt(Consulta("Insert Into PVenda (PVenda, NomeCurto) Values (@p0, @p0); Select SCOPE_IDENTITY()", nome))
        Using c As New Cenario
            Try
                Using f As New AGE.TabelaPreco
                    f.Show(MainWindow())
                    Campo(f, "Tabela", nome)
                    Campo(f, "PVendaNr", "1")
                    Chama(f, "AddProdutos", f.Controls("cmdAddProds"))
                    ' Saved, and yes to one more company: its products go into the same table.
                    Mensagens(Sub() Chama(f, "UPDateForm"), DialogResult.Yes)
                    ' The second company is typed, and its products are saved into the same table.
                    Campo(f, "PVendaNr", emp.ToString)
                    Mensagens(Sub() Chama(f, "UPDateForm"), DialogResult.No)
                End Using
                ' One table by that name, holding both companies' items.
                Assert.Equal(1, CInt(Consulta("Select Count(*) From TabelaPreco Where Tabela=@p0", nome)))
                ' Product A's price for the second company is expected to be 2,50 as well.
                Assert.Equal(2.5D, CDec(Consulta("Select I.PrecoVenda From TabelaPrecoItem I Inner Join TabelaPreco T On T.TabelaPrecoNr=I.TabelaPrecoNr Where T.Tabela=@p0 And I.PVendaNr=@p1 And I.ProdutoNr=@p2", nome, emp, c.Produtos(0))))
            Finally
                Consulta("Delete From TabelaPrecoItem Where TabelaPrecoNr In (Select TabelaPrecoNr From TabelaPreco Where Tabela=@p0); Delete From TabelaPreco Where Tabela=@p0", nome)
                Consulta("Delete From PVenda Where PVendaNr=@p0", emp)
            End Try
        End Using
    End Sub
    <Fact>
    Sub MarkupSomaOsPercentuaisGravaEditaERemoveItem()
        Assert.True(Login("admin", "admin"))
        Dim nome = "Markup " & Guid.NewGuid.ToString("N").Substring(0, 6)
        Try
            Using f As New AGE.Markup
                f.Show(MainWindow())
                Dim g = CType(f.Controls("dgdados"), DataGridView)
                ' Reads a markup's stored multiplier.
                Dim multiplicador = Function(m As Integer) CDec(Consulta("Select Multiplicador From Markup Where MarkupNr=@p0", m))
                Campo(f, "Markup", nome)
                ' The markup grid's items start at row 0.
                Celula(f, 0, "Descricao", "ICMS") : Celula(f, 0, "Aliquota", "18")
                Celula(f, 1, "Descricao", "Margem")
                ' A rate above 100 is refused; 18 + 25 gives 1,43.
                Assert.Equal({"Percentual entre 0 e 100, e a soma até 100"}, Celula(f, 1, "Aliquota", "101"))
                ' An empty list means 25 was accepted.
                Assert.Equal({}, Celula(f, 1, "Aliquota", "25"))
                ' 1 + (18 + 25) / 100 = 1,43, shown with four decimals.
                Assert.Equal("1,4300", f.Controls("Multiplicador").Text)
                ' The number is the last word of the save's only message, without its period.
                Dim nr = CInt(Mensagens(Sub() Chama(f, "UPDateForm")).Single.Split(" "c).Last.TrimEnd("."c))
                Assert.Equal(1.43D, multiplicador(nr))
                ' Read back, one rate changed and one item added: the items are merged by number.
                Campo(f, "MarkupNr", nr.ToString)
                Assert.Equal(nome, f.Controls("Markup").Text)
                ' Two items plus the grid's empty new row.
                Assert.Equal(3, g.Rows.Count)
                Celula(f, 1, "Aliquota", "30")
                Celula(f, 2, "Descricao", "Frete") : Celula(f, 2, "Aliquota", "2")
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                ' 18 + 30 + 2 = 50, so the multiplier is 1,50.
                Assert.Equal(1.5D, multiplicador(nr))
                ' Items are kept by number: 1 and 2 are updated and 3 is added.
                Assert.Equal("1:18.0000 2:30.0000 3:2.0000", Consulta("Select Group_Concat(Concat(Item, ':', Aliquota) Order By Item Separator ' ') From MarkupItem Where MarkupNr=@p0", nr))
                ' The first item removed: the multiplier drops to 1,32.
                Campo(f, "MarkupNr", nr.ToString)
                ' Ticks the first row's Exclui box; RemoveRow is then called with that cell and
                ' row.
                g("Exclui", 0).Value = True
                Assert.Equal({"Confirma a exclusão do Item?"}, Mensagens(Sub() Chama(f, "RemoveRow", g("Exclui", 0), g.Rows(0)), DialogResult.Yes))
                ' 30 + 2 = 32, so the multiplier is 1,32.
                Assert.Equal(1.32D, multiplicador(nr))
                Assert.Equal(2, CInt(Consulta("Select Count(*) From MarkupItem Where MarkupNr=@p0", nr)))
                ' Yes deletes the whole markup.
                Assert.Equal({"Confirma a exclusão do Markup?"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                Assert.Equal(0, CInt(Consulta("Select Count(*) From Markup Where MarkupNr=@p0", nr)))
            End Using
        Finally
            ' Items, then markup, by the unique name.
            Consulta("Delete From MarkupItem Where MarkupNr In (Select MarkupNr From Markup Where Markup=@p0); Delete From Markup Where Markup=@p0", nome)
        End Try
    End Sub
    <Fact>
    Sub MarkupSuspendeEDuplicaComOsItens()
        Assert.True(Login("admin", "admin"))
        Dim nome = "Markup " & Guid.NewGuid.ToString("N").Substring(0, 6)
        Try
            Using f As New AGE.Markup
                f.Show(MainWindow())
                Campo(f, "Markup", nome)
                Celula(f, 0, "Descricao", "ICMS") : Celula(f, 0, "Aliquota", "18")
                Celula(f, 1, "Descricao", "Margem") : Celula(f, 1, "Aliquota", "25")
                Dim nr = CInt(Mensagens(Sub() Chama(f, "UPDateForm")).Single.Split(" "c).Last.TrimEnd("."c))
                Campo(f, "MarkupNr", nr.ToString)
                Dim suspenso = CType(f.Controls("Suspenso"), Galdenix.Check)
                Assert.True(suspenso.Enabled)
                ' Checked before SuspendeMarkup stores it.
                suspenso.Checked = True
                Assert.Equal({"Markup Suspenso com sucesso."}, Mensagens(Sub() Chama(f, "SuspendeMarkup", suspenso)))
                Assert.Equal(1, CInt(Consulta("Select Suspenso From Markup Where MarkupNr=@p0", nr)))
                ' The copy takes a new number with the same rates and multiplier.
                Dim msg = NoDialogo(nome & "B", Sub() Chama(f, "ShowEditControl", f.Controls("Duplicar")))
                Dim copia = CInt(Consulta("Select MarkupNr From Markup Where Markup=@p0", nome & "B"))
                Assert.Equal({$"Markup gravado com o número {copia}."}, msg)
                Assert.NotEqual(nr, copia)
                ' Same multiplier: 1,43.
                Assert.Equal(1.43D, CDec(Consulta("Select Multiplicador From Markup Where MarkupNr=@p0", copia)))
                ' Items are copied with their descriptions and rates.
                Assert.Equal("1:ICMS:18.0000 2:Margem:25.0000", Consulta("Select Group_Concat(Concat(Item, ':', Descricao, ':', Aliquota) Order By Item Separator ' ') From MarkupItem Where MarkupNr=@p0", copia))
            End Using
        Finally
            Consulta("Delete From MarkupItem Where MarkupNr In (Select MarkupNr From Markup Where Markup In (@p0, @p1)); Delete From Markup Where Markup In (@p0, @p1)", nome, nome & "B")
        End Try
    End Sub
    ''' <summary>Opens ApuraComissao with company 1 and the period from yesterday to today.</summary>
    Private Function AbreApuracao() As Form
        ' Company 1, from yesterday to today, with dates typed as ddMMyyyy. The titles received
        ' today fall inside the period.
        Dim g As New AGE.ApuraComissao
        g.Show(MainWindow())
        Campo(g, "PVendaNr", "1")
        Campo(g, "De", Date.Today.AddDays(-1).ToString("ddMMyyyy"))
        Campo(g, "Ate", Date.Today.ToString("ddMMyyyy"))
        Return g
    End Function

    <Fact>
    Sub ApuraComissaoCalculaAComissaoDosTitulosRecebidosDoVendedorEGeraOPagar()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' A person on the team who sells, used as the seller the commission is computed for.
            Dim vendedor = CInt(Consulta("Insert Into Colaborador (Colaborador, Pessoa, CNPJCPF, EhEquipe, Vender) Values (@p0, N'Física', '52998224725', 1, 1); Select SCOPE_IDENTITY()", "Vendedor " & c.Tag))
            ' The next receivable number as Max + 1, removed in Finally.
            Dim receber = CInt(Consulta("Select IsNull(Max(ReceberNr), 0) + 1 From Receber"))
            ' A cost centre for the payable.
            Dim cdc = CInt(Consulta("Insert Into CDC (CDC, DSCDC) Values (@p0, 'Comercial'); Select SCOPE_IDENTITY()", "C" & c.Tag))
            ' A 30-day plan with one occurrence, named by the tag, for the payable.
            Consulta("Insert Into PlanoPagto (Plano, Descricao, Ocorrencias, Qtde, Unidade, ParcelaP, UnidadePP, Juros, Skip, FDS) Values (@p0, '30 dias', 1, 30, 'D', 30, 'D', 0, 0, 0)", "C" & c.Tag)
            ' The company's bank for payments, which the payable requires.
            Dim banco = Consulta("Select BancoContaNr From PVenda Where PVendaNr=1")
            ' Bank 341 is made only if missing, and is not removed afterwards.
            Consulta("If Not Exists(Select 1 From Banco Where BancoNr=341) Insert Into Banco (BancoNr, Banco) Values (341, 'Banco')")
            ' An account of company 1 at bank 341. Finally deletes it after giving the company its
            ' old account back.
            Dim conta = CInt(Consulta("Insert Into BancoConta (BancoNr, PVendaNr, ContaBancaria, Saldo, Vinculado, Emitidos, OperacaoTR) Values (341, 1, @p0, 0, 0, 0, 3); Select SCOPE_IDENTITY()", c.Tag))
            Consulta("Update PVenda Set BancoContaNr=@p0 Where PVendaNr=1", conta)
            Try
                Dim nr As Decimal
                Using f = AbrePedido()
                    Cabecalho(f, c, c.ClienteXA)
                    ' The order's seller.
                    Campo(f, "VendedorNr", vendedor.ToString)
                    Celula(f, 1, "Codigo", Codigo(c.Produtos(0)))
                    Celula(f, 1, "QtdeEmb", "4")
                    nr = CDec(Grava(f).Single.Split(" "c).Last)
                End Using
                ' Invoiced (status 100), with one installment of 10,00 received with a fine of 1,00.
                Consulta("Update PedidoVenda Set ComprovanteStatus=100 Where Serie=1 And PedidoNr=@p0", nr)
                ' A receivable of 10,00 linked to the order by serie '1' and its number.
                Consulta("Insert Into Receber (ReceberNr, PVendaNr, ColaboradorNr, PedidoSerie, PedidoNr, ComprovanteVL, Cancelado) Values (@p0, 1, @p1, '1', @p2, 10, 0)", receber, c.ClienteXA, nr)
                ' Received today: 10,00 of installment plus 1,00 of fine, 11,00 in all.
                Consulta("Insert Into RCTitulos (ReceberNr, Parcela, Vencimento, Valor, vMulta, RecebidoEm, ValorRecebido) Values (@p0, 1, @p1, 10, 1, @p1, 11)", receber, Date.Today)
                Using g = AbreApuracao()
                    Dim dados = CType(g.Controls.Find("dgDados", True)(0), DataGridView)
                    ' Without a manager, seller or promoter, the search is refused.
                    Assert.Equal({"Necessário informar" & vbCr & vbCr & "Gerente" & vbCr & "ou Vendedor" & vbCr & "ou Promotor"}, Mensagens(Sub() Chama(g, "GetPesquisa", g.Controls.Find("cmdApurar", True)(0))))
                    Campo(g, "VendedorNr", vendedor.ToString)
                    Assert.Empty(Mensagens(Sub() Chama(g, "GetPesquisa", g.Controls.Find("cmdApurar", True)(0))))
                    Assert.Equal(1, dados.Rows.Count)
                    ' Base 10,00 + 1,00 of fine at the order's 5%: 0,55.
                    Assert.Equal(11D, CDec(dados.Rows(0).Cells("BCComissao").Value))
                    Assert.Equal(0.55D, CDec(dados.Rows(0).Cells("VLComissao").Value))
                    ' The header grid totals the commission: one title, 0,55.
                    Assert.Equal(0.55D, CDec(CType(g.Controls.Find("dgHeader", True)(0), DataGridView).Rows(0).Cells("VLComissao").Value))
                    ' The payable screen opens with the seller and the total; given its document, plan, cost
                    ' centre and payment form, it is saved and the title takes its number.
                    Dim aberto = ""
                    Using t As New Timer With {.Interval = 200}
                        AddHandler t.Tick, Sub()
                                               ' The Pagar screen opened by ShowPagar is filled
                                               ' once.
                                               Dim p = Application.OpenForms.OfType(Of AGE.Pagar).FirstOrDefault(Function(x) x.Visible)
                                               If p Is Nothing OrElse aberto <> "" Then Return
                                               ' Seller number and total, as the screen opened with
                                               ' them.
                                               aberto = p.Controls("ColaboradorNr").Text & " " & p.Controls("ComprovanteVl").Text
                                               ' Each field is typed and then left, so its handlers
                                               ' run: type 2, serie C, number tag, the plan, the
                                               ' cost centre and the payment form.
                                               For Each v In {("ComprovanteTP", "2"), ("ComprovanteSerie", "C"), ("ComprovanteNr", c.Tag), ("Plano", "C" & c.Tag), ("CDCNr", cdc.ToString), ("FormaPagtoNr", c.FormaPagtoNr.ToString)}
                                                   Dim x = p.Controls.Find(v.Item1, True)(0)
                                                   x.Focus() : x.Text = v.Item2
                                                   x.Parent.SelectNextControl(x, True, True, False, True)
                                               Next
                                               ' cmdGerar makes the installments, then UPDateForm
                                               ' saves; the screen is closed if still open.
                                               Chama(p, "cmdGerar_Click", p.Controls("cmdGerar"), EventArgs.Empty)
                                               Chama(p, "UPDateForm")
                                               If Not p.IsDisposed Then p.Close()
                                           End Sub
                        t.Start()
                        Assert.Empty(Mensagens(Sub() Chama(g, "ShowPagar", g.Controls.Find("cmdPagar", True)(0))))
                    End Using
                    ' The screen opened with the seller and 0,55.
                    Assert.Equal(vendedor & " 0,55", aberto)
                    ' Pagar calls RefazPesquisa back after the save, which clears the apuration.
                    Assert.Equal(0, dados.Rows.Count)
                    ' The seller's payable holds 0,55.
                    Assert.Equal(0.55D, CDec(Consulta("Select Sum(Valor) From PGTitulos Where PagarNr In (Select PagarNr From Pagar Where ColaboradorNr=@p0)", vendedor)))
                    ' The received title records the payable that pays its commission.
                    Assert.Equal(Consulta("Select PagarNr From Pagar Where ColaboradorNr=@p0", vendedor), Consulta("Select ComissaoPagarNr From RCTitulos Where ReceberNr=@p0", receber))
                End Using
            Finally
                Consulta("Delete From RCTitulos Where ReceberNr=@p0; Delete From Receber Where ReceberNr=@p0", receber)
                Consulta("Delete From PGTitulos Where PagarNr In (Select PagarNr From Pagar Where ColaboradorNr=@p0); Delete From Pagar Where ColaboradorNr=@p0", vendedor)
                Consulta("Delete From CDC Where CDCNr=@p0; Delete From PlanoPagto Where Plano=@p1", cdc, "C" & c.Tag)
                ' The old account goes back first, then the test's account is deleted.
                Consulta("Update PVenda Set BancoContaNr=@p0 Where PVendaNr=1; Delete From BancoConta Where BancoContaNr=@p1", banco, conta)
                ' Deleted last, after its payables.
                Consulta("Delete From Colaborador Where ColaboradorNr=@p0", vendedor)
            End Try
        End Using
    End Sub
    <Fact>
    Sub ApuraComissaoDoGerenteDoVendedorDoPedido()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim gerente = CInt(Consulta("Insert Into Colaborador (Colaborador, Pessoa, CNPJCPF, EhEquipe, Vender) Values (@p0, N'Física', '52998224725', 1, 1); Select SCOPE_IDENTITY()", "Gerente " & c.Tag))
            ' The seller points at the manager through GerenteNr.
            Dim vendedor = CInt(Consulta("Insert Into Colaborador (Colaborador, Pessoa, CNPJCPF, EhEquipe, Vender, GerenteNr) Values (@p0, N'Física', '52998224725', 1, 1, @p1); Select SCOPE_IDENTITY()", "Vendedor " & c.Tag, gerente))
            Dim receber = CInt(Consulta("Select IsNull(Max(ReceberNr), 0) + 1 From Receber"))
            ' The customer's seller, whose manager takes 2% of the product.
            Consulta("Update Cliente Set VendedorNr=@p0 Where ColaboradorNr=@p1", vendedor, c.ClienteXA)
            ' 2% manager commission on product A.
            Consulta("Update ProdutoEmpresa Set ComissaoG=2 Where ProdutoNr=@p0", c.Produtos(0))
            Try
                Dim nr = PedidoGravado(c, c.ClienteXA)
                ' Invoiced, with its installment of 10,00 received.
                Consulta("Update PedidoVenda Set ComprovanteStatus=100 Where Serie=1 And PedidoNr=@p0", nr)
                Consulta("Insert Into Receber (ReceberNr, PVendaNr, ColaboradorNr, PedidoSerie, PedidoNr, ComprovanteVL, Cancelado) Values (@p0, 1, @p1, '1', @p2, 10, 0)", receber, c.ClienteXA, nr)
                Consulta("Insert Into RCTitulos (ReceberNr, Parcela, Vencimento, Valor, RecebidoEm, ValorRecebido) Values (@p0, 1, @p1, 10, @p1, 10)", receber, Date.Today)
                Using g = AbreApuracao()
                    ' The search is by manager only.
                    Campo(g, "GerenteNr", gerente.ToString)
                    Assert.Empty(Mensagens(Sub() Chama(g, "GetPesquisa", g.Controls.Find("cmdApurar", True)(0))))
                    ' Single expects exactly one title row.
                    Dim linha = CType(g.Controls.Find("dgDados", True)(0), DataGridView).Rows.Cast(Of DataGridViewRow).Single
                    Assert.Equal(nr, CDec(linha.Cells("PedidoNr").Value))
                    ' 2% of 10,00.
                    Assert.Equal(0.2D, CDec(linha.Cells("VLComissao").Value))
                End Using
            Finally
                Consulta("Delete From RCTitulos Where ReceberNr=@p0; Delete From Receber Where ReceberNr=@p0", receber)
                ' The customer's seller is cleared before the collaborators are deleted.
                Consulta("Update Cliente Set VendedorNr=Null Where ColaboradorNr=@p0; Delete From Colaborador Where ColaboradorNr In (@p1, @p2)", c.ClienteXA, vendedor, gerente)
            End Try
        End Using
    End Sub
    ''' <summary>An order of the customer with both products (4 and 6), invoiced as FATVendas leaves it:
    ''' status 100 with its NF-e model, serie, number and key; the key.</summary>
    Private Function PedidoFaturado(c As Cenario, numero As Integer) As String
        ' The key joins fixed digits with the number padded to nine places, so each number gives
        ' its own key; 9101 becomes 000009101.
        Dim chave = "3526121122233300018155001" & numero.ToString("000000000") & "1000000001"
        Using f = AbrePedido()
            Cabecalho(f, c, c.ClienteXA)
            Celula(f, 1, "Codigo", Codigo(c.Produtos(0))) : Celula(f, 1, "QtdeEmb", "4")
            Celula(f, 2, "Codigo", Codigo(c.Produtos(1))) : Celula(f, 2, "QtdeEmb", "6")
            ' Saved as any order, then marked invoiced directly in the table.
            Dim nr = CDec(Grava(f).Single.Split(" "c).Last)
            ' Status 100 with model 55, serie 1, the number, the key and today's date.
            Consulta("Update PedidoVenda Set ComprovanteStatus=100, ComprovanteModelo='55', ComprovanteSerie='1', ComprovanteNr=@p1, ComprovanteChave=@p2, ComprovanteDT=@p3 Where Serie=1 And PedidoNr=@p0", nr, numero, chave, Date.Today)
        End Using
        Return chave
    End Function

    Private Function AbreDevolucao(c As Cenario) As Form
        ' The return operation is made before its name is typed.
        Dim operacao = c.OperacaoDevolucao()
        Dim f As New AGE.Devolucao
        f.Show(MainWindow())
        Campo(f, "Operacao", operacao)
        Campo(f, "Uso", c.Uso)
        Campo(f, "EmitidoEm", Date.Today.ToString("ddMMyyyy"))
        Campo(f, "PrevisaoEntrega", Date.Today.ToString("ddMMyyyy"))
        Campo(f, "PVendaNr", "1")
        ' The XA customer, so the return is intrastate.
        Campo(f, "ColaboradorNr", c.ClienteXA.ToString)
        Campo(f, "Transporte", "9")
        Return f
    End Function

    ''' <summary>Refers the return to an invoiced document by its NF-e key, or without a key by its
    ''' serie and number, and includes it (the button's handler of the moment).</summary>
    Private Function Documento(f As Form, nr As String, chave As String, Optional numero As String = "") As List(Of String)
        Campo(f, "DocumentoNr", nr)
        ' DocNFe is 1 with a key and 0 without.
        Campo(f, "DocNFe", If(chave = "", "0", "1"))
        If chave <> "" Then
            Campo(f, "DocChave", chave)
        Else
            ' Without a key: model 55, serie 1 and the invoice number.
            Campo(f, "DocModelo", "55") : Campo(f, "DocSerie", "1") : Campo(f, "DocNumero", numero)
        End If
        ' OnClick names the handler to run, read at call time, and Chama runs it on the button.
        Dim ins = CType(f.Controls.Find("DocIns", True)(0), Galdenix.Button)
        Return Mensagens(Sub() Chama(f, ins.OnClick, ins))
    End Function

    <Fact>
    Sub DevolucaoRegistraADevolucaoDeUmPedidoFaturadoReabreEExclui()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' Invoiced as number 9101, with A ×4 and B ×6.
            Dim chave = PedidoFaturado(c, 9101)
            Using f = AbreDevolucao(c)
                Dim g = CType(f.Controls("dgdados"), DataGridView)
                Dim docs = CType(f.Controls.Find("fgDocs", True)(0), DataGridView)
                ' The partner's CNPJ goes to who receives the goods.
                Assert.Equal("11444777000161", f.Controls.Find("ECNPJCPF", True)(0).Text)
                Assert.Empty(Documento(f, "1", chave))
                ' An outgoing document, number 9101.
                Assert.Equal("Saída", docs.Rows(0).Cells("DocTipo").Value)
                Assert.Equal(9101D, CDec(docs.Rows(0).Cells("DocNumero").Value))
                ' The document's products, with its quantities as the most to return.
                Chama(f, "AgrupaProduto", f.Controls("cmdAgrupa"))
                Assert.Equal(4D, CDec(g("QTPedido", 1).Value))
                Assert.Equal(6D, CDec(g("QTPedido", 2).Value))
                ' Quantities to return start at 0.
                Assert.Equal(0D, CDec(g("Qtde", 1).Value))
                Celula(f, 1, "Qtde", "3")
                ' 3 x 2,50 with 5% IPI; intrastate (XA to XA): CFOP 5202 and 18% ICMS.
                Assert.Equal("7,88", f.Controls("VFiscal").Text)
                ' CFOP 5202, from the return rule's group 5 and code 202.
                Assert.Equal(5202, CInt(g("CDCFOP", 1).Value))
                Dim msg = Grava(f).Single
                Assert.StartsWith("Pedido inserido: Série 1 Número ", msg)
                Dim nr = CDec(msg.Split(" "c).Last)
                ' Only the product with a quantity is saved.
                Assert.Equal("3 4 7.88 1", Consulta("Select Concat(MovimentoNr, ' ', FinalidadeNr, ' ', VFiscal, ' ', (Select Count(*) From PedidoVItem I Where I.Serie=P.Serie And I.PedidoNr=P.PedidoNr)) From PedidoVenda P Where Serie=1 And PedidoNr=@p0", nr))
                ' 18% of 7,50 is 1,35.
                Assert.Equal("3.000 1.35", Consulta("Select Concat(Qtde, ' ', VICMS) From PedidoVItem Where Serie=1 And PedidoNr=@p0", nr))
                ' The key is stored on document 1 of movement 3.
                Assert.Equal(chave, Consulta("Select DocChave From PedidoDocRef Where Serie=1 And PedidoNr=@p0 And MovimentoNr=3 And DocumentoNr=1", nr))
                ' Read back: its item, its document and the order it refers to.
                Campo(f, "PedidoNr", nr.ToString)
                Assert.Equal(c.ClienteXA.ToString, f.Controls("ColaboradorNr").Text)
                Assert.Equal(3D, CDec(g("Qtde", 1).Value))
                Assert.Equal("7,88", f.Controls("VFiscal").Text)
                Assert.Equal(1, docs.Rows.Count)
                ' The document shows the order it refers to as serie-number.
                Assert.StartsWith("1-", docs.Rows(0).Cells("SeriePedido").Value)
                Assert.Equal({"Deseja realmente excluir o Pedido?", "Pedido excluído"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                Assert.Equal(0, CInt(Consulta("Select Count(*) From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr)))
                ' Deleting the return removes its document references too.
                Assert.Equal(0, CInt(Consulta("Select Count(*) From PedidoDocRef Where Serie=1 And PedidoNr=@p0 And MovimentoNr=3", nr)))
            End Using
        End Using
    End Sub

    <Fact>
    Sub DevolucaoRecusaDocumentoNaoFaturadoSemProdutosOuQuantidadeEAcimaDoDocumento()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim chave = PedidoFaturado(c, 9102)
            ' A second invoiced order, 9103, referred to later by serie and number.
            PedidoFaturado(c, 9103)
            ' An order not invoiced is no document to return against.
            Dim aberta = PedidoFaturado(c, 9104)
            Consulta("Update PedidoVenda Set ComprovanteStatus=-1 Where ComprovanteChave=@p0", aberta)
            Using f = AbreDevolucao(c)
                Dim g = CType(f.Controls("dgdados"), DataGridView)
                Campo(f, "DocumentoNr", "1") : Campo(f, "DocNFe", "1")
                Campo(f, "DocChave", aberta)
                ' No order is found for that key.
                Assert.Equal("", f.Controls.Find("SeriePedido", True)(0).Text)
                ' By key and, the second, by serie and number: the products of both, summed.
                Assert.Empty(Documento(f, "1", chave))
                ' Before AgrupaProduto, the save is refused.
                Assert.Equal({"Necessário 'Carregar' produto(s)."}, Grava(f))
                ' Document 2 without a key: number 9103.
                Assert.Empty(Documento(f, "2", "", "9103"))
                Assert.Equal(2, CType(f.Controls.Find("fgDocs", True)(0), DataGridView).Rows.Count)
                Chama(f, "AgrupaProduto", f.Controls("cmdAgrupa"))
                ' 4 + 4 = 8 of A and 6 + 6 = 12 of B.
                Assert.Equal(8D, CDec(g("QTPedido", 1).Value))
                Assert.Equal(12D, CDec(g("QTPedido", 2).Value))
                ' Every quantity is still 0.
                Assert.Equal({"Nenhuma Qtde a Devolver"}, Grava(f))
                ' More than the documents hold is refused.
                Celula(f, 2, "Qtde", "13")
                ' 13 is above 12, so it is refused and the cell stays 0.
                Assert.Equal(0D, CDec(g("Qtde", 2).Value))
                ' All of it: 8 x 2,50 + 5% IPI and 12 x 1,20.
                Chama(f, "PopularQtde", f.Controls("popqtde"))
                ' 8 × 2,50 = 20,00, plus 1,00 of IPI, plus 12 × 1,20 = 14,40, gives 35,40.
                Assert.Equal("35,40", f.Controls("VFiscal").Text)
                Assert.Equal({1, 2}, Relatorio(Sub() Mensagens(Sub() Chama(f, "ShowReport", f.Controls("cmdReport")))))
                ' The number is read from the screen; two document references are stored under it.
                Dim nr = CDec(f.Controls("PedidoNr").Text)
                Assert.Equal(2, CInt(Consulta("Select Count(*) From PedidoDocRef Where Serie=1 And PedidoNr=@p0 And MovimentoNr=3", nr)))
            End Using
        End Using
    End Sub

    ''' <summary>An item's Excluir box of a saved markup, clicked (the grid's OnCellContentClick, where the
    ''' click on the box lands) and answered No, stays; with Space (the grid's key handlers), asked when
    ''' the key is released and answered Yes, the item goes and the multiplier is the one of the items left.</summary>
    <Fact>
    Sub MarkupExcluiOItemPeloExcluirComConfirmacao()
        Assert.True(Login("admin", "admin"))
        Dim nome = "MK " & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' Made directly in the tables: items of 10% and 5%, multiplier 1,15.
        Dim nr = CInt(Consulta("Insert Into Markup (Markup, Multiplicador) Values (@p0, 1.15); Select SCOPE_IDENTITY()", nome))
        Consulta("Insert Into MarkupItem (MarkupNr, Item, Descricao, Aliquota) Values (@p0, 1, 'Impostos', 10), (@p0, 2, 'Frete', 5)", nr)
        Try
            Using f As New AGE.Markup
                f.Show(MainWindow())
                ' Loads the markup by its number.
                Assert.True(Digita(f, "MarkupNr", nr.ToString))
                Dim g = CType(f.Controls("dgdados"), DataGridView)
                Assert.Equal("Frete", g("Descricao", 1).FormattedValue)
                ' The button's press makes the box the current cell, its release clicks it.
                g.CurrentCell = g("Exclui", 1)
                Assert.Equal({"Confirma a exclusão do Item?"}, Mensagens(Sub() Chama(g, "OnCellContentClick", New DataGridViewCellEventArgs(g.CurrentCell.ColumnIndex, 1)), DialogResult.No))
                ' No leaves the box unticked and both rows stored.
                Assert.False(CBool(g("Exclui", 1).Value))
                Assert.Equal(2, CInt(Consulta("Select Count(*) From MarkupItem Where MarkupNr=@p0", nr)))
                ' Space ticks it when released: a confirmation shown while it is held gets the release.
                Assert.Empty(Mensagens(Sub() Chama(g, "OnKeyDown", New KeyEventArgs(Keys.Space))))
                Assert.Equal({"Confirma a exclusão do Item?"}, Mensagens(Sub() Chama(g, "OnKeyUp", New KeyEventArgs(Keys.Space)), DialogResult.Yes))
                ' Item 2 is gone; the 10% left gives 1,10.
                Assert.Equal("1 1.1000", Consulta("Select Concat(Count(*), ' ', Max(M.Multiplicador)) From MarkupItem I Inner Join Markup M On M.MarkupNr=I.MarkupNr Where I.MarkupNr=@p0", nr))
            End Using
        Finally
            ' Removed by number from both tables.
            Consulta("Delete From MarkupItem Where MarkupNr=@p0; Delete From Markup Where MarkupNr=@p0", nr)
        End Try
    End Sub

    <Fact>
    Sub DevolucaoTomaQuantidadeDepoisDeUmaRecusadaEFechaComADevolucaoLida()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' Invoiced as number 9105.
            Dim chave = PedidoFaturado(c, 9105)
            Using f = AbreDevolucao(c)
                ' MeGrid.Grid, whose ProcessCmdKey takes the Tab below.
                Dim g = CType(f.Controls("dgdados"), MeGrid.Grid)
                Assert.Empty(Documento(f, "1", chave))
                Chama(f, "AgrupaProduto", f.Controls("cmdAgrupa"))
                ' Typed in the cell and left with Tab (the grid's key): 5 of the 4 the document holds is refused,
                ' and the grid keeps the cursor, so 2 of the other product is taken next.
                Dim digita = Sub(linha As Integer, valor As String)
                                 g.CurrentCell = g("Qtde", linha)
                                 g.BeginEdit(True)
                                 g.EditingControl.Text = valor
                                 ' ProcessCmdKey gets an empty Message and Tab, as from the
                                 ' keyboard.
                                 Chama(g, "ProcessCmdKey", New Message, Keys.Tab)
                             End Sub
                ' The grid is focused, so the check below shows it kept the focus.
                g.Focus()
                digita(1, "5")
                ' 5 is above the document's 4, so it is refused and the cell stays 0.
                Assert.Equal(0D, CDec(g("Qtde", 1).Value))
                Assert.True(g.Focused)
                digita(2, "2")
                ' 2 of the 6 is taken.
                Assert.Equal(2D, CDec(g("Qtde", 2).Value))
                Dim nr = CDec(Grava(f).Single.Split(" "c).Last)
                ' Read back, its X closes it.
                Campo(f, "PedidoNr", nr.ToString)
                ' MeClose disposes the screen after a saved return is loaded.
                Chama(f, "MeClose", f.Controls("MeClose"))
                Assert.True(f.IsDisposed)
            End Using
        End Using
    End Sub

    ''' <summary>The item grid's product look-up (Down in Código): the products the company sells to the
    ''' customer, found by the code typed; the one picked fills the row.</summary>
    <Fact>
    Sub PedidoVendaEscolheProdutoNaPesquisa()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = AbrePedido()
            Cabecalho(f, c, c.ClienteXB)
            ' Stays -1 until the browse is seen.
            Dim g = CType(f.Controls("dgdados"), DataGridView), achados = -1
            g.CurrentCell = g("Codigo", 1)
            g.BeginEdit(False)
            ' A's code, a single match among the company's products.
            g.EditingControl.Text = "A" & c.Tag
            Using t As New Timer With {.Interval = 100}
                AddHandler t.Tick, Sub()
                                       ' Counts the browse rows, then picks row 0 in the first
                                       ' visible column with Escolha.
                                       For Each b In Application.OpenForms.OfType(Of ETL.ETLBrowse).Where(Function(x) x.Visible).ToList()
                                           Dim l = CType(b.Controls("fgBrowse"), DataGridView)
                                           achados = l.Rows.Count
                                           l.CurrentCell = l.Rows(0).Cells(l.Columns.Cast(Of DataGridViewColumn).First(Function(x) x.Visible).Index)
                                           Chama(b, "Escolha")
                                       Next
                                   End Sub
                t.Start()
                ' Down in the code cell opens the product look-up.
                Assert.Empty(Mensagens(Sub() Tecla(g.EditingControl, Keys.Down)))
            End Using
            Assert.Equal(1, achados)
            Assert.Equal(Codigo(c.Produtos(0)), g("Codigo", 1).FormattedValue)
            ' The pick fills the price from company 1: 2,50.
            Assert.Equal(2.5D, CDec(g("PrecoEmb", 1).Value))
        End Using
    End Sub

    ' The management searches' reports, the commission grid's edits and an invoiced order read back.

    <Fact>
    Sub GestaoVendasAbreORelatorioComOsPedidosDaPesquisa()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Using f = AbrePedido()
                ' Two orders of the XA customer.
                PedidoGravado(f, c, c.ClienteXA)
                PedidoGravado(f, c, c.ClienteXA)
            End Using
            Using g = PedidosDoCliente(c.ClienteXA)
                Dim linhas As New List(Of Integer)
                ' Its Relatório button lists the search's report; chosen, the viewer shows the two orders, and again.
                For i = 1 To 2
                    ' Relatorio returns the report's lines. The second run must list the same two
                    ' orders.
                    Assert.Empty(Mensagens(Sub() linhas = Relatorio(Sub() Chama(g.Controls.Find("cmdReport", True)(0), "OnClick", EventArgs.Empty))))
                    Assert.Equal({2}, linhas)
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Sub ApuraComissaoRecalculaAComissaoDaTaxaEDoValorMudadosNaGrade()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim vendedor = CInt(Consulta("Insert Into Colaborador (Colaborador, Pessoa, CNPJCPF, EhEquipe, Vender) Values (@p0, N'Física', '52998224725', 1, 1); Select SCOPE_IDENTITY()", "Vendedor " & c.Tag))
            Dim receber = CInt(Consulta("Select IsNull(Max(ReceberNr), 0) + 1 From Receber"))
            ' The customer's seller, not one typed on the order.
            Consulta("Update Cliente Set VendedorNr=@p0 Where ColaboradorNr=@p1", vendedor, c.ClienteXA)
            Try
                ' Invoiced (10,00 at the product's 5%), in two installments of 5,25 received.
                Dim nr = PedidoGravado(c, c.ClienteXA)
                Consulta("Update PedidoVenda Set ComprovanteStatus=100 Where Serie=1 And PedidoNr=@p0", nr)
                Consulta("Insert Into Receber (ReceberNr, PVendaNr, ColaboradorNr, PedidoSerie, PedidoNr, ComprovanteVL, Cancelado) Values (@p0, 1, @p1, '1', @p2, 10.5, 0)", receber, c.ClienteXA, nr)
                ' Two installments of 5,25, 10,50 in all, received today.
                Consulta("Insert Into RCTitulos (ReceberNr, Parcela, Vencimento, Valor, RecebidoEm, ValorRecebido) Values (@p0, 1, @p1, 5.25, @p1, 5.25), (@p0, 2, @p1, 5.25, @p1, 5.25)", receber, Date.Today)
                Using f = AbreApuracao()
                    Campo(f, "VendedorNr", vendedor.ToString)
                    Assert.Empty(Mensagens(Sub() Chama(f.Controls.Find("cmdApurar", True)(0), "OnClick", EventArgs.Empty)))
                    Dim g = CType(f.Controls.Find("dgDados", True)(0), MeGrid.Grid)
                    ' 5% of 5,25 is 0,2625, shown as 0,26 for each.
                    Assert.Equal({0.26D, 0.26D}, g.Rows.Cast(Of DataGridViewRow).Select(Function(r) CDec(r.Cells("VLComissao").Value)))
                    ' Typed in the cell and left with Tab: 10% of the first gives 0,53; 1,00 of the second is 19,05%.
                    Dim digita = Sub(linha As Integer, coluna As String, valor As String)
                                     g.CurrentCell = g(coluna, linha)
                                     g.BeginEdit(True)
                                     g.EditingControl.Text = valor
                                     Chama(g, "ProcessCmdKey", New Message, Keys.Tab)
                                 End Sub
                    g.Focus()
                    digita(0, "AComissao", "10")
                    digita(1, "VLComissao", "1")
                    Assert.Equal(0.53D, CDec(g("VLComissao", 0).Value))
                    ' 1,00 / 5,25 = 19,047%, shown as 19,05.
                    Assert.Equal(19.05D, CDec(g("AComissao", 1).Value))
                    ' 0,53 + 1,00 = 1,53 in the header total.
                    Assert.Equal(1.53D, CDec(CType(f.Controls.Find("dgHeader", True)(0), DataGridView)("VLComissao", 0).Value))
                End Using
            Finally
                Consulta("Delete From RCTitulos Where ReceberNr=@p0; Delete From Receber Where ReceberNr=@p0", receber)
                Consulta("Update Cliente Set VendedorNr=Null Where ColaboradorNr=@p0; Delete From Colaborador Where ColaboradorNr=@p1", c.ClienteXA, vendedor)
            End Try
        End Using
    End Sub

    <Fact>
    Sub PedidoVendaFaturadoReabreComSituacaoETotais()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' The order number, found by the key PedidoFaturado returns.
            Dim nr = CDec(Consulta("Select PedidoNr From PedidoVenda Where ComprovanteChave=@p0", PedidoFaturado(c, 9133)))
            Using f = AbrePedido()
                Campo(f, "Serie", "1") : Campo(f, "PedidoNr", nr.ToString)
                ' 4 x 2,50 with 5% IPI and 6 x 1,20, as saved; no balance of an invoiced order.
                Assert.Equal("Faturado", f.Controls("DPedidoStatus").Text)
                ' 10,00 + 0,50 + 7,20 = 17,70.
                Assert.Equal("17,70", f.Controls("VFiscal").Text)
                Assert.False(f.Controls("cmdSaldo").Enabled)
                ' Delete on an item keeps it.
                Dim g = CType(f.Controls("dgdados"), MeGrid.Grid)
                g.CurrentCell = g("QtdeEmb", 1)
                Mensagens(Sub() Chama(g, "OnKeyDown", New KeyEventArgs(Keys.Delete)))
                ' Both items are still there.
                Assert.Equal({Codigo(c.Produtos(0)), Codigo(c.Produtos(1))}, {g("Codigo", 1).Value, g("Codigo", 2).Value})
            End Using
        End Using
    End Sub

    ' The balance order and the search's filter on a value with cents.
    <Fact>
    Sub PedidoVendaSaldoGravaEOsDoisPedidosReabremComSuasQuantidades()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario, f = AbrePedido()
            ' Saved on screen with freight, insurance, expenses and down payment left empty.
            Cabecalho(f, c, c.ClienteXA)
            Celula(f, 1, "Codigo", Codigo(c.Produtos(0))) : Celula(f, 1, "QtdeEmb", "10")
            Celula(f, 2, "Codigo", Codigo(c.Produtos(1))) : Celula(f, 2, "QtdeEmb", "6")
            ' Saved with A ×10 and B ×6.
            Dim nr = CDec(Grava(f).Single.Split(" "c).Last)
            ' Its number typed and Tab; Saldo clicked, 4 and 2 of it go to the balance order (F5).
            Dim pedido = f.Controls("PedidoNr")
            ' Typed and left with Tab, so the order loads.
            pedido.Focus() : pedido.Text = nr.ToString
            Mensagens(Sub() Tecla(pedido, Keys.Tab))
            Dim saldo = CType(f.Controls("cmdSaldo"), Galdenix.Button)
            ' ExecuteMetodo runs the Saldo button's handler.
            saldo.Focus() : Chama(saldo, "ExecuteMetodo")
            ' Balance quantities: 4 of A and 2 of B.
            Celula(f, 1, "QtdeEmb", "4") : Celula(f, 2, "QtdeEmb", "2")
            ' The original order is being invoiced (105) at the first F5, so its update is refused; back from the authority, F5 again.
            Dim status = Consulta("Select ComprovanteStatus From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr)
            Consulta("Update PedidoVenda Set ComprovanteStatus=105 Where Serie=1 And PedidoNr=@p0", nr)
            Assert.Equal({"Não foi possível Editar Pedido."}, Mensagens(Sub() Tecla(f.ActiveControl, Keys.F5)))
            Consulta("Update PedidoVenda Set ComprovanteStatus=@p1 Where Serie=1 And PedidoNr=@p0", nr, status)
            ' The balance order takes the original number plus 0,01.
            Assert.Equal({"Pedido Inserido: " & (nr + 0.01D)}, Mensagens(Sub() Tecla(f.ActiveControl, Keys.F5)))
            Dim itens = Function(n As Decimal) Consulta("Select Group_Concat(Concat(Floor(Qtde), '/', Floor(QtdeEmb)) Order By Item Separator ' ') From PedidoVItem Where Serie=1 And PedidoNr=@p0", n)
            ' The original keeps 10 − 4 = 6 and 6 − 2 = 4.
            Assert.Equal("6/6 4/4", itens(nr))
            Assert.Equal("4/4 2/2", itens(nr + 0.01D))
            Campo(f, "PedidoNr", nr.ToString)
            Dim g = CType(f.Controls("dgdados"), DataGridView)
            Assert.Equal({6D, 6D}, {CDec(g("QtdeEmb", 1).Value), CDec(g("Qtde", 1).Value)})
            ' With the last suffix (.99) taken, no further balance: it would take the next order's number.
            Consulta("Update PedidoVenda Set PedidoNr=@p1 Where Serie=1 And PedidoNr=@p0; Update PedidoVItem Set PedidoNr=@p1 Where Serie=1 And PedidoNr=@p0", nr + 0.01D, nr + 0.99D)
            saldo.Focus() : Chama(saldo, "ExecuteMetodo")
            Celula(f, 1, "QtdeEmb", "1")
            Assert.Equal({"Não foi possível Contar Pedido de Saldo."}, Mensagens(Sub() Tecla(f.ActiveControl, Keys.F5)))
            ' No order was made at nr + 1.
            Assert.Equal(0, CInt(Consulta("Select Count(*) From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr + 1)))
        End Using
    End Sub

    <Fact>
    Sub GestaoVendasFiltraPorUmValorComCentavos()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim nr As Decimal
            Using f = AbrePedido()
                nr = PedidoGravado(f, c, c.ClienteXA)
                ' A second order, B ×3 with 3,60 of goods, which the filter must leave out.
                Cabecalho(f, c, c.ClienteXA)
                Celula(f, 1, "Codigo", Codigo(c.Produtos(1))) : Celula(f, 1, "QtdeEmb", "3")
                Grava(f)
            End Using
            Using g = PedidosDoCliente(c.ClienteXA)
                Dim dados = CType(g.Controls.Find("dgDados", True)(0), DataGridView)
                ' 4 x 2,50 of goods: the money cell filters the search by 10,00.
                dados.CurrentCell = dados.Rows.Cast(Of DataGridViewRow).Single(Function(r) CDec(r.Cells("PedidoNr").Value) = nr).Cells("VMercadoria")
                ' Filtrar runs through its ExecuteMetodo.
                Assert.Empty(Mensagens(Sub() Chama(g.Controls.Find("Filtrar", True)(0), "ExecuteMetodo")))
                Assert.EndsWith(" - Mercadoria R$ = 10,00", g.Controls.Find("HGrade", True)(0).Text)
                Assert.Equal({nr}, dados.Rows.Cast(Of DataGridViewRow).Select(Function(r) CDec(r.Cells("PedidoNr").Value)))
            End Using
        End Using
    End Sub
End Class
