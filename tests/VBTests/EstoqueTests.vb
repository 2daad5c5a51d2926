''' <summary>
''' The stock screens through their own handlers: locations, label types, movements, transfers,
''' counts, requisitions, assembly and disassembly, the stock management search and label printing,
''' and the balance and cost rules they rest on.
''' </summary>
Public Class EstoqueTests
    ''' <summary>
    ''' Builds a name unique to the run: the prefix, a space, then the first 8 hex digits of a new
    ''' GUID in "N" form, which has no hyphens. An example is "Local 1a2b3c4d". Rows the tests
    ''' insert therefore do not clash with existing rows or with those of another run.
    ''' </summary>
    Private Shared Function Unico(prefixo As String) As String
        Return prefixo & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Opens a screen of type T, owned by the main window, and returns it without waiting for it to
    ''' close. Callers wrap it in Using so the form is disposed at the end of each test.
    ''' </summary>
    Private Shared Function Abre(Of T As {Form, New})() As T
        Dim f As New T
        f.Show(MainWindow())
        Return f
    End Function

    ''' <summary>
    ''' Returns the first row of the screen's "dgdados" grid whose cell in the given column equals
    ''' the value, both compared as text. It returns Nothing when no row matches, which tests use to
    ''' check whether a row is present.
    ''' </summary>
    Private Shared Function LinhaGrade(f As Form, coluna As String, valor As Object) As DataGridViewRow
        Return CType(f.Controls("dgdados"), DataGridView).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells(coluna).Value.ToString = valor.ToString)
    End Function


    ''' <summary>Two products of the test (codes unique to it), as the product screen leaves them.</summary>
    Private Shared Function Produtos() As (Codigo As String, Nr As Integer)()
        ' Each pass inserts a product with a unique code, unit 'UN' and gross weight 0.5. It reads
        ' the new ProdutoNr back through SCOPE_IDENTITY in the same batch. The space is stripped
        ' so the code is one word, e.g. "P1a2b3c4d". Two products come back, in insertion order.
        Dim r As New List(Of (String, Integer))
        For i = 1 To 2
            Dim codigo = Unico("P").Replace(" ", "")
            r.Add((codigo, CInt(Consulta("Insert Into Produto (Codigo, Produto, UReduzida, PesoBruto) Values (@p0, @p1, 'UN', 0.5); Select SCOPE_IDENTITY()", codigo, "Produto " & codigo))))
        Next
        Return r.ToArray
    End Function

    Private Shared Function Locais() As Integer()
        ' Inserts two active stock locations (Suspenso 0) with unique names and returns their
        ' numbers. The {1, 2} array only sets how many are made.
        Return {1, 2}.Select(Function(i) CInt(Consulta("Insert Into EstoqueLocal (Local, Suspenso) Values (@p0, 0); Select SCOPE_IDENTITY()", Unico("Local")))).ToArray
    End Function

    Private Shared Sub Limpa(produtos As (Codigo As String, Nr As Integer)(), locais As Integer())
        For Each p In produtos
            ' Movement headers are found through their items, so they are deleted before the
            ' items. Otherwise the subquery would find nothing to match. Balances and then the
            ' product follow.
            Consulta("Delete From MVEstoque Where OcorrenciaNr In (Select OcorrenciaNr From MVEstoqueItem Where ProdutoNr=@p0); Delete From MVEstoqueItem Where ProdutoNr=@p0; Delete From Estoque Where ProdutoNr=@p0; Delete From Produto Where ProdutoNr=@p0", p.Nr)
        Next
        ' Locations are deleted last, after the balances that used them have gone.
        For Each l In locais
            Consulta("Delete From EstoqueLocal Where LocalNr=@p0", l)
        Next
    End Sub

    ''' <summary>Types a header field and leaves it, as its validation runs then.</summary>
    Private Shared Function Campo(f As Control, nome As String, texto As String) As List(Of String)
        ' The text is set directly, then the form's active-control validation runs on that
        ' control. Campo returns the messages it raised, an empty list meaning the value was
        ' accepted.
        Dim c = f.Controls(nome)
        c.Text = texto
        Return Mensagens(Sub() OForm.Funcs.VDActiveControl(c))
    End Function

    ''' <summary>Types into a grid cell and presses Tab, through the grid's own validation.</summary>
    Private Shared Function Celula(f As Form, linha As Integer, coluna As String, texto As String) As List(Of String)
        ' Find searches nested containers too, so the grid is found even inside a panel.
        Dim g As MeGrid.Grid = f.Controls.Find("dgDados", True).First
        g.Focus()
        ' Making the cell current and then calling BeginEdit(True) selects all of its text, so the
        ' typed text replaces the cell's content whole.
        g.CurrentCell = g(coluna, linha)
        If Not g.IsCurrentCellInEditMode Then g.BeginEdit(True)
        ' The column name is the assertion's message, so a failure shows which cell could not be
        ' edited.
        Assert.True(g.EditingControl IsNot Nothing, coluna)
        g.EditingControl.Text = texto
        ' Validation runs as if Tab had been pressed in the cell's editor, so the grid's own
        ' checks run as they do in use.
        Return Mensagens(Sub() OGrid.Funcs.ExecValidating(CType(g.EditingControl, DataGridViewTextBoxEditingControl), Keys.Tab))
    End Function

    Private Shared Sub Estoca(produto As Integer, local As Integer, qtde As Decimal, Optional lote As String = "", Optional custo As Decimal = 2)
        ' Writes a balance row directly for company 1 and Ano 0, the same keys Saldo reads. A row
        ' without a lot has an empty nLote and a null dVal. A row with a lot gets a validity date
        ' one year ahead. Cost defaults to 2 per unit, so Estoca(p, l, 10) stores 10 units at 2.
        Consulta("Insert Into Estoque (PVendaNr, Ano, ProdutoNr, LocalNr, nLote, EstoqueFisico, PrecoCusto, dVal) Values (1, 0, @p0, @p1, @p2, @p3, @p4, @p5)", produto, local, lote, qtde, custo, If(lote = "", CObj(DBNull.Value), Now.Date.AddYears(1)))
    End Sub

    ''' <summary>Number of the stock operation (OperacaoCVP, MovimentoNr -1) of that name.</summary>
    Private Shared Function Operacao(nome As String) As String
        ' The number is returned as text because callers type it into the OperacaoNr field.
        Return Consulta("Select OperacaoNr From OperacaoCVP Where MovimentoNr=-1 And Operacao=@p0", nome).ToString
    End Function

    ''' <summary>A movement's header (company 1, the stock operation of that name, the location and the day), then its items.</summary>
    Private Shared Sub Movimento(f As Form, nome As String, local As Integer, dia As Date)
        ' The fields are typed in the screen's order, each validated as it is left, so each field
        ' sees the ones before it.
        Campo(f, "PVendaNr", "1") : Campo(f, "OperacaoNr", Operacao(nome)) : Campo(f, "LocalNr", local.ToString)
        Campo(f, "Dia", dia.ToString("dd/MM/yyyy"))
        ' ShowItens is called as the cmdItens button would call it, opening the item grid for the
        ' header just filled.
        Chama(f, "ShowItens", f.Controls("cmdItens"))
    End Sub

    Private Shared Function Saldo(produto As Integer, local As Integer, Optional lote As String = "") As Decimal
        ' Reads the balance for company 1, Ano 0 and the given lot. An empty lot means stock held
        ' without a lot, matching what Estoca writes.
        Return Consulta("Select EstoqueFisico From Estoque Where Ano=0 And PVendaNr=1 And ProdutoNr=@p0 And LocalNr=@p1 And nLote=@p2", produto, local, lote)
    End Function

    <Fact>
    Sub LocalIncluiRecusaVazioEDuplicadoENaoExcluiComSaldo()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("Local")
        Using f = Abre(Of AGE.EstoqueLocal)()
            ' Each call types a name and runs InsertGrid as the GradeIns control would. It is one
            ' attempt to add a location and returns the messages shown.
            Dim grava = Function(texto As String)
                            f.Controls("Local").Text = texto
                            Return Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns")))
                        End Function
            ' An empty name is refused with the required-field message.
            Assert.Equal({"Necessário informar."}, grava(""))
            Assert.Empty(grava(nome))
            Dim nr = Consulta("Select LocalNr From EstoqueLocal Where Local=@p0", nome)
            Assert.NotNull(LinhaGrade(f, "Local", nome))
            ' Inserting the same name a second time is refused, and the message carries the number
            ' the first insert received.
            Assert.Equal({"Local de Estoque já cadastrado com o nº " & nr}, grava(nome))
            ' A balance row with ProdutoNr -1 at the new location is enough to count the location
            ' as used; no real product is needed.
            Consulta("Insert Into Estoque (PVendaNr, Ano, ProdutoNr, LocalNr, nLote, EstoqueFisico) Values (1, 0, -1, @p0, '', 0)", nr)
            ' RemoveRow runs with the grid active, as when the user deletes a row in it.
            f.ActiveControl = f.Controls("dgdados")
            ' Mensagens answers the confirmation with Yes. The second message is the refusal,
            ' because the location holds stock.
            Assert.Equal({"Confirma exclusão do local de estoque?", "Existe movimentação de estoque nesse Local"},
                         Mensagens(Sub() Chama(f, "RemoveRow", LinhaGrade(f, "Local", nome)), DialogResult.Yes))
            Consulta("Delete From Estoque Where LocalNr=@p0", nr)
            ' Once the balance row is gone, the same deletion shows only the confirmation, and the
            ' location is removed from the table.
            Assert.Equal({"Confirma exclusão do local de estoque?"}, Mensagens(Sub() Chama(f, "RemoveRow", LinhaGrade(f, "Local", nome)), DialogResult.Yes))
            Assert.Null(Consulta("Select LocalNr From EstoqueLocal Where LocalNr=@p0", nr))
        End Using
    End Sub

    <Fact>
    Sub MovimentoEntraDoisProdutosComLoteERecusaSaidaAcimaDoSaldo()
        Assert.True(Login("admin", "admin"))
        Dim p = Produtos(), l = Locais()
        Try
            Using f = Abre(Of AGE.MVEstoque)()
                ' The header is typed here rather than through Movimento, so the operation's name
                ' lookup can be checked before the items open.
                Campo(f, "PVendaNr", "1") : Campo(f, "OperacaoNr", Operacao("Entrada Manual")) : Campo(f, "LocalNr", l(0).ToString)
                Campo(f, "Dia", Now.ToString("dd/MM/yyyy"))
                Assert.Equal("Entrada Manual", f.Controls("Operacao").Text)
                Assert.True(Chama(f, "ShowItens", f.Controls("cmdItens")))
                Assert.Empty(Celula(f, 0, "Codigo", p(0).Codigo))
                ' The screens use a comma as decimal separator, so "2,5" is 2.5. The first product
                ' has no lot.
                Celula(f, 0, "PrecoCusto", "2,5") : Celula(f, 0, "Qtde", "10")
                Assert.Empty(Celula(f, 1, "Codigo", p(1).Codigo))
                ' The second product goes into lot L1 at cost 4.
                Celula(f, 1, "nLote", "L1") : Celula(f, 1, "PrecoCusto", "4") : Celula(f, 1, "Qtde", "3")
                ' Manufacture and validity dates are typed as digits only, without separators.
                Celula(f, 1, "dFab", Now.AddDays(-1).ToString("ddMMyyyy")) : Celula(f, 1, "dVal", Now.AddYears(1).ToString("ddMMyyyy"))
                ' The save passes only if it shows no message at all.
                Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm", True))))
            End Using
            Assert.Equal(10D, Saldo(p(0).Nr, l(0)))
            Assert.Equal(3D, Saldo(p(1).Nr, l(0), "L1"))
            ' An item's value is quantity times cost: 3 × 4 = 12.
            Assert.Equal(12D, CDec(Consulta("Select Valor From MVEstoqueItem Where ProdutoNr=@p0", p(1).Nr)))
            Using f = Abre(Of AGE.MVEstoque)()
                Movimento(f, "Saída Manual", l(0), Now)
                Celula(f, 0, "Codigo", p(0).Codigo)
                ' Only 10 units came in, so 11 is refused at the cell and 4 is then accepted.
                Assert.Equal({"Quantidade acima do estoque"}, Celula(f, 0, "Qtde", "11"))
                Assert.Empty(Celula(f, 0, "Qtde", "4"))
                Assert.True(Chama(f, "UPDateForm", True))
            End Using
            ' The balance is 10 − 4 = 6. The exit item is stored with a negative quantity, −4,
            ' under the Saída Manual operation.
            Assert.Equal(6D, Saldo(p(0).Nr, l(0)))
            Assert.Equal(-4D, CDec(Consulta("Select Qtde From MVEstoqueItem MI Inner Join MVEstoque MV On MV.OcorrenciaNr=MI.OcorrenciaNr Where MI.ProdutoNr=@p0 And MV.OperacaoNr=@p1", p(0).Nr, Operacao("Saída Manual"))))
        Finally
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub MovimentoTabDepoisDaQuantidadeRecusadaSegueNaGrade()
        Assert.True(Login("admin", "admin"))
        Dim p = Produtos(), l = Locais()
        Try
            ' Stores 5 units of each product at the first location, so exits of up to 5 pass.
            Estoca(p(0).Nr, l(0), 5) : Estoca(p(1).Nr, l(0), 5)
            Using f = Abre(Of AGE.MVEstoque)()
                Movimento(f, "Saída Manual", l(0), Now)
                Celula(f, 0, "Codigo", p(0).Codigo) : Celula(f, 1, "Codigo", p(1).Codigo) : Celula(f, 1, "Qtde", "2")
                Dim g As MeGrid.Grid = f.Controls.Find("dgDados", True).First
                ' The quantity is typed into the editor and left with a real Tab key rather than
                ' through Celula, so the refusal happens on the key path.
                g.CurrentCell = g("Qtde", 0) : g.BeginEdit(True)
                g.EditingControl.Text = "11"
                ' 11 against a balance of 5 is refused.
                Assert.Equal({"Quantidade acima do estoque"}, Mensagens(Sub() Tecla(g.EditingControl, Keys.Tab)))
                ' Tab on from the refused cell: past the row's last cell Mono leaves no current row.
                For i = 1 To 20
                    If g.CurrentCell Is Nothing Then Exit For
                    ' The 20 passes only bound the loop in case the grid never drops its current
                    ' cell.
                    Tecla(g, Keys.Tab)
                Next
                Assert.Null(g.CurrentRow)
                ' From there, Tab and Return are pressed before the row is corrected. The save
                ' then leaves 5 − 4 = 1 and 5 − 2 = 3.
                Tecla(g, Keys.Tab)
                Tecla(g, Keys.Return)
                Assert.Empty(Celula(f, 0, "Qtde", "4"))
                Assert.True(Chama(f, "UPDateForm", True))
            End Using
            Assert.Equal(1D, Saldo(p(0).Nr, l(0)))
            Assert.Equal(3D, Saldo(p(1).Nr, l(0)))
        Finally
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub MovimentoF5EF3NaGradeDepoisDaQuantidadeGravamELimpam()
        Assert.True(Login("admin", "admin"))
        Dim p = Produtos(), l = Locais()
        Try
            Using f = Abre(Of AGE.MVEstoque)()
                Dim g As MeGrid.Grid = f.Controls.Find("dgDados", True).First
                ' The same header and items are entered twice: once ending with F3, once with F5.
                ' Each key is pressed on whatever control holds the focus after the Tab.
                For Each k In {Keys.F3, Keys.F5}
                    Movimento(f, "Entrada Manual", l(0), Now)
                    Celula(f, 0, "Codigo", p(0).Codigo) : Celula(f, 0, "Qtde", "2") : Celula(f, 1, "Codigo", p(1).Codigo)
                    ' Qtde typed and left with Tab: the cursor goes on to Referência, scrolled into view.
                    g.CurrentCell = g("Qtde", 1) : g.BeginEdit(True)
                    g.EditingControl.Text = "3"
                    Tecla(g.EditingControl, Keys.Tab)
                    Dim foco = Focado(f)
                    Assert.NotNull(foco)
                    Assert.Empty(Mensagens(Sub() Tecla(foco, k)))
                    ' After either key, the header and the grid are empty again.
                    Assert.Equal("", f.Controls("PVendaNr").Text)
                    Assert.Equal("", g("Codigo", 0).FormattedValue)
                Next
            End Using
            ' Across both passes, the first product ends at 2 with a single movement occurrence
            ' and the second at 3. Only one pass left a recorded movement.
            Assert.Equal(2D, Saldo(p(0).Nr, l(0)))
            Assert.Equal(3D, Saldo(p(1).Nr, l(0)))
            Assert.Equal(1, CInt(Consulta("Select Count(Distinct OcorrenciaNr) From MVEstoqueItem Where ProdutoNr=@p0", p(0).Nr)))
        Finally
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub MovimentoF5EF3DepoisDoEscNaCelulaGravamELimpam()
        Assert.True(Login("admin", "admin"))
        Dim p = Produtos(), l = Locais()
        Try
            Using f = Abre(Of AGE.MVEstoque)()
                Dim g As MeGrid.Grid = f.Controls.Find("dgDados", True).First
                For Each k In {Keys.F3, Keys.F5}
                    Movimento(f, "Entrada Manual", l(0), Now)
                    Celula(f, 0, "Codigo", p(0).Codigo) : Celula(f, 0, "Qtde", "2")
                    ' A code begun on the next row is dropped with Esc.
                    g.CurrentCell = g("Codigo", 1)
                    If Not g.IsCurrentCellInEditMode Then g.BeginEdit(True)
                    g.EditingControl.Focus() : g.EditingControl.Text = p(1).Codigo
                    Tecla(g.EditingControl, Keys.Escape)
                    Dim foco = Focado(f)
                    Assert.NotNull(foco)
                    Assert.Empty(Mensagens(Sub() Tecla(foco, k)))
                    Assert.Equal("", f.Controls("PVendaNr").Text)
                Next
            End Using
            ' The second product has no movement item, so the cancelled row was not saved, while
            ' the first product's 2 units were.
            Assert.Equal(2D, Saldo(p(0).Nr, l(0)))
            Assert.Null(Consulta("Select ProdutoNr From MVEstoqueItem Where ProdutoNr=@p0", p(1).Nr))
        Finally
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub MovimentoEscolheOsProdutosPelaLupaDaCelula()
        Assert.True(Login("admin", "admin"))
        Dim p = Produtos(), l = Locais()
        Try
            Using f = Abre(Of AGE.MVEstoque)()
                Movimento(f, "Entrada Manual", l(0), Now)
                ' "Browse" is the search button shown beside the code cell while that cell is
                ' being edited.
                Dim g As MeGrid.Grid = f.Controls.Find("dgDados", True).First, lupa = f.Controls("Browse")
                For i = 0 To 1
                    g.CurrentCell = g("Codigo", i)
                    If Not g.IsCurrentCellInEditMode Then g.BeginEdit(True)
                    Assert.True(lupa.Visible)
                    ' The icon on the cell clicked (its caption), the product picked in its list.
                    Assert.Empty(NaLista(p(i).Codigo, Sub() Chama(lupa.Controls("BoxLabel"), "OnClick", EventArgs.Empty)))
                    ' Picking a product fills in its name, "Produto " plus the code Produtos
                    ' inserted.
                    Assert.Equal("Produto " & p(i).Codigo, g("Produto", i).FormattedValue)
                    ' Rows 0 and 1 get quantities 2 and 3, checked as balances after the save.
                    Celula(f, i, "Qtde", (i + 2).ToString)
                Next
                Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm", True))))
            End Using
            Assert.Equal(2D, Saldo(p(0).Nr, l(0)))
            Assert.Equal(3D, Saldo(p(1).Nr, l(0)))
        Finally
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub MovimentoEscNaListaDeProdutosNadaDizEF5Grava()
        Assert.True(Login("admin", "admin"))
        Dim p = Produtos(), l = Locais()
        Try
            Using f = Abre(Of AGE.MVEstoque)()
                Movimento(f, "Entrada Manual", l(0), Now)
                Celula(f, 0, "Codigo", p(0).Codigo) : Celula(f, 0, "Qtde", "2")
                Dim g As MeGrid.Grid = f.Controls.Find("dgDados", True).First
                g.CurrentCell = g("Codigo", 1)
                If Not g.IsCurrentCellInEditMode Then g.BeginEdit(True)
                g.EditingControl.Focus()
                ' Down opens the products' list on the empty cell; Esc closes it.
                Assert.Empty(NaLista(Nothing, Sub() Tecla(g.EditingControl, Keys.Down)))
                Assert.Equal("", g("Codigo", 1).FormattedValue)
                ' The list closed, the window manager gives the screen back its focus: its active control.
                f.ActiveControl.Focus()
                Dim foco = Focado(f)
                Assert.NotNull(foco)
                ' F5, with the second row empty, saves only the first row's 2 units and clears the
                ' header.
                Assert.Empty(Mensagens(Sub() Tecla(foco, Keys.F5)))
                Assert.Equal("", f.Controls("PVendaNr").Text)
            End Using
            Assert.Equal(2D, Saldo(p(0).Nr, l(0)))
        Finally
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub TransferenciaMovePartesComLoteERecusaDestinoIgualEExcesso()
        Assert.True(Login("admin", "admin"))
        Dim p = Produtos(), l = Locais()
        Try
            ' Stores 10 units of the first product without a lot, and 5 of the second in lot L7 at
            ' cost 3.
            Estoca(p(0).Nr, l(0), 10) : Estoca(p(1).Nr, l(0), 5, "L7", 3)
            Using f = Abre(Of AGE.TransfEstoque)()
                Campo(f, "PVendaNr", "1") : Campo(f, "LocalNr", l(0).ToString)
                ' The destination is set to the origin and validated directly. Validation returns
                ' False, refusing the same location.
                f.Controls("LocalNrD").Text = l(0).ToString
                Assert.False(OForm.Funcs.VDActiveControl(f.Controls("LocalNrD")))
                Campo(f, "LocalNrD", l(1).ToString) : Campo(f, "Dia", Now.ToString("dd/MM/yyyy"))
                ' A valid destination fills in its name in LocalD.
                Assert.NotEqual("", f.Controls("LocalD").Text)
                Assert.True(Chama(f, "ShowItens", f.Controls("cmdItens")))
                Assert.Empty(Celula(f, 0, "Codigo", p(0).Codigo))
                ' 12 exceeds the 10 units at the origin.
                Assert.Equal({"Quantidade acima do estoque de origem"}, Celula(f, 0, "Qtde", "12"))
                Celula(f, 0, "Qtde", "4")
                Celula(f, 1, "Codigo", p(1).Codigo)
                ' Lot L7 exists at the origin for this product, so it is accepted.
                Assert.Empty(Celula(f, 1, "nLote", "L7"))
                Celula(f, 1, "Qtde", "2")
                Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm", True))))
            End Using
            ' The origin goes 10 − 4 = 6 and the destination gets 4. In lot L7, the origin goes 5
            ' − 2 = 3 and the destination gets 2 at the lot's cost of 3.
            Assert.Equal(6D, Saldo(p(0).Nr, l(0)))
            Assert.Equal(4D, Saldo(p(0).Nr, l(1)))
            Assert.Equal(3D, Saldo(p(1).Nr, l(0), "L7"))
            Assert.Equal(2D, Saldo(p(1).Nr, l(1), "L7"))
            Assert.Equal(3D, CDec(Consulta("Select PrecoCusto From Estoque Where ProdutoNr=@p0 And LocalNr=@p1", p(1).Nr, l(1))))
            ' The transfer writes an out item and an in item for the same product, so their
            ' quantities sum to zero.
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
                ' LocalNr is enabled once the company has been given.
                Assert.True(f.Controls("LocalNr").Enabled)
                Campo(f, "LocalNr", l(0).ToString) : Campo(f, "Dia", Now.ToString("dd/MM/yyyy"))
                Assert.True(Chama(f, "ShowItens", f.Controls("cmdItens")))
                Assert.Empty(Celula(f, 0, "Codigo", p(0).Codigo))
                ' A count of zero is refused; counts must be above zero.
                Assert.Equal({"Contagem deve ser maior que zero"}, Celula(f, 0, "Contagem", "0"))
                Celula(f, 0, "Contagem", "7")
                Celula(f, 1, "Codigo", p(1).Codigo)
                Celula(f, 1, "nLote", "L9") : Celula(f, 1, "Contagem", "8")
                Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm", True))))
            End Using
            ' The count replaces the balance: 10 becomes 7, and lot L9 goes from 5 to 8.
            Assert.Equal(7D, Saldo(p(0).Nr, l(0)))
            Assert.Equal(8D, Saldo(p(1).Nr, l(0), "L9"))
            ' The adjustments are −3 and +3, ordered by product number. The first product has the
            ' lower number because it was inserted first. Values are parsed with the invariant
            ' culture because the database prints a dot.
            Assert.Equal({-3D, 3D}, Consulta("Select Group_Concat(Qtde Order By ProdutoNr) From MVEstoqueItem Where ProdutoNr In (@p0, @p1)", p(0).Nr, p(1).Nr).ToString.Split(","c).Select(Function(x) Decimal.Parse(x, Globalization.CultureInfo.InvariantCulture)).ToArray)
            ' The count date is stored as the balance's last inventory date.
            Assert.Equal(Now.Date, CDate(Consulta("Select UInventario From Estoque Where ProdutoNr=@p0", p(0).Nr)))
            Using f = Abre(Of AGE.MVEstoque)()
                ' A manual entry dated the day before that inventory is refused at save. The lot
                ' is blank in the message because the product has none, and the balance stays 7.
                Movimento(f, "Entrada Manual", l(0), Now.AddDays(-1))
                Celula(f, 0, "Codigo", p(0).Codigo) : Celula(f, 0, "Qtde", "1")
                Assert.Equal({$"Produto {p(0).Codigo} Lote , Lançamento deve ser maior que data de último Inventário({Now:dd/MM/yyyy})"},
                             Mensagens(Sub() Assert.False(Chama(f, "UPDateForm", True))))
            End Using
            Assert.Equal(7D, Saldo(p(0).Nr, l(0)))
        Finally
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub InventarioEmpresaETabLevaAoLocal()
        Assert.True(Login("admin", "admin"))
        Dim l = Locais()
        Try
            Using f = Abre(Of AGE.Inventario)()
                ' The company typed and left with Tab (the form's dialog key), then the location.
                f.ActiveControl = f.Controls("PVendaNr")
                f.ActiveControl.Text = "1"
                Assert.Empty(Mensagens(Sub() Chama(f, "ProcessDialogKey", Keys.Tab)))
                Assert.Same(f.Controls("LocalNr"), f.ActiveControl)
                f.ActiveControl.Text = l(0).ToString
                Assert.Empty(Mensagens(Sub() Chama(f, "ProcessDialogKey", Keys.Tab)))
                ' After the location, focus moves to Dia, and the location's name is filled in
                ' from EstoqueLocal.
                Assert.Same(f.Controls("Dia"), f.ActiveControl)
                Assert.Equal(CStr(Consulta("Select Local From EstoqueLocal Where LocalNr=@p0", l(0))), f.Controls("Local").Text)
            End Using
        Finally
            ' Only locations were made here, so the product list is empty.
            Limpa({}, l)
        End Try
    End Sub

    ''' <summary>A product made of 2 of the first component and 1 of the second; its number first.</summary>
    Private Shared Function Estrutura() As (Codigo As String, Nr As Integer)()
        ' Builds four products. p(0) is the assembled one, and p(1) and p(2) are its components,
        ' needing 2 and 1 per unit under version 0. p(3) has no structure.
        Dim p = Produtos().Concat(Produtos()).ToArray
        Consulta("Insert Into ProdutoEstru (ProdutoNr, VersaoNr, Item, ProdutoNre, Qtde) Values (@p0, 0, 1, @p1, 2), (@p0, 0, 2, @p2, 1)", p(0).Nr, p(1).Nr, p(2).Nr)
        Return p
    End Function

    Private Shared Sub Cabecalho(f As Form, local As Integer, codigo As String, lote As String, qtde As String)
        Campo(f, "PVendaNr", "1") : Campo(f, "LocalNr", local.ToString) : Campo(f, "Dia", Now.ToString("dd/MM/yyyy"))
        Campo(f, "Codigo", codigo) : Campo(f, "nLote", lote)
        ' Manufacture and validity are typed only when a lot is given and the screen holds them as
        ' text boxes.
        If lote <> "" AndAlso TypeOf f.Controls("dFab") Is TextBox Then
            Campo(f, "dFab", Now.AddDays(-1).ToString("ddMMyyyy")) : Campo(f, "dVal", Now.AddYears(1).ToString("ddMMyyyy"))
        End If
        ' The quantity is typed last, after product and lot.
        Campo(f, "Qtde", qtde)
    End Sub

    <Fact>
    Sub MontagemConsomeComponentesCriaLoteERecusaSemSaldoOuEstrutura()
        Assert.True(Login("admin", "admin"))
        Dim p = Estrutura(), l = Locais()
        Try
            ' The components are 10 of p(1) at cost 2 and 3 of p(2) at cost 5, both without a lot.
            Estoca(p(1).Nr, l(0), 10, "", 2) : Estoca(p(2).Nr, l(0), 3, "", 5)
            Using f = Abre(Of AGE.Montagem)()
                ' p(3) has no structure, so its items do not open.
                Cabecalho(f, l(0), p(3).Codigo, "", "1")
                Assert.Equal({"Produto sem Estrutura."}, Mensagens(Sub() Assert.False(Chama(f, "ShowItens", f.Controls("cmdItens")))))
            End Using
            Using f = Abre(Of AGE.Montagem)()
                ' 4 units would need 8 of p(1), with 10 in stock, and 4 of p(2), with only 3, so
                ' the save reports insufficient balance.
                Cabecalho(f, l(0), p(0).Codigo, "LA", "4")
                Assert.True(Chama(f, "ShowItens", f.Controls("cmdItens")))
                Assert.Equal({"Saldo Insuficiente"}, Mensagens(Sub() Assert.False(Chama(f, "UPDateForm", True))))
            End Using
            Using f = Abre(Of AGE.Montagem)()
                ' 2 units need 4 of p(1) and 2 of p(2), leaving 10 − 4 = 6 and 3 − 2 = 1. The
                ' assembled product enters lot LA with 2.
                Cabecalho(f, l(0), p(0).Codigo, "LA", "2")
                Assert.True(Chama(f, "ShowItens", f.Controls("cmdItens")))
                Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm", True))))
            End Using
            Assert.Equal(6D, Saldo(p(1).Nr, l(0)))
            Assert.Equal(1D, Saldo(p(2).Nr, l(0)))
            Assert.Equal(2D, Saldo(p(0).Nr, l(0), "LA"))
            Assert.Equal(-4D, CDec(Consulta("Select Qtde From MVEstoqueItem Where ProdutoNr=@p0", p(1).Nr)))
            ' The component value is 4 × 2 + 2 × 5 = 18. It is summed over items with Item above
            ' zero, in the occurrence that holds the assembled product.
            Assert.Equal(18D, CDec(Consulta("Select Sum(MI.Valor) From MVEstoqueItem MI Inner Join MVEstoqueItem MP On MP.OcorrenciaNr=MI.OcorrenciaNr And MP.ProdutoNr=@p0 Where MI.Item>0", p(0).Nr)))
        Finally
            ' The structure rows are removed before Limpa deletes the products they name.
            Consulta("Delete From ProdutoEstru Where ProdutoNr=@p0", p(0).Nr)
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub MontagemConsomeComponentesDosLotesEscolhidos()
        Assert.True(Login("admin", "admin"))
        Dim p = Estrutura(), l = Locais()
        Try
            ' The components now exist only in lots L1 and L2, so each row needs its lot picked.
            Estoca(p(1).Nr, l(0), 10, "L1", 2) : Estoca(p(2).Nr, l(0), 3, "L2", 5)
            Using f = Abre(Of AGE.Montagem)()
                Cabecalho(f, l(0), p(0).Codigo, "", "2")
                Assert.True(Chama(f, "ShowItens", f.Controls("cmdItens")))
                ' Each component's lot chosen in the Lote list of its row (Return on the list).
                Dim g As DataGridView = f.Controls.Find("dgDados", True).First
                For i = 0 To 1
                    g.Focus()
                    g.CurrentCell = g.Rows(i).Cells("nLote")
                    g.BeginEdit(True)
                    ' The timer ticks on the UI thread while ShowCellBrowse is running. Each tick
                    ' sends Enter to every visible list, choosing its current entry.
                    Using t As New Timer With {.Interval = 100}
                        AddHandler t.Tick, Sub()
                                               For Each b In Application.OpenForms.OfType(Of ETL.ETLBrowse).Where(Function(x) x.Visible).ToList()
                                                   Chama(b, "ProcessCmdKey", New Message, Keys.Enter)
                                               Next
                                           End Sub
                        t.Start()
                        Assert.Empty(Mensagens(Sub() Chama(f, "ShowCellBrowse", g.EditingControl)))
                    End Using
                Next
                ' Each row shows the chosen lot with its balance, 10 and 3. The values are sorted,
                ' so row order does not matter.
                Assert.Equal({"L1:10", "L2:3"}, g.Rows.Cast(Of DataGridViewRow).Take(2).Select(Function(r) $"{r.Cells("nLote").Value}:{CDec(r.Cells("EstoqueFisico").Value):0}").OrderBy(Function(x) x))
                Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm", True))))
            End Using
            ' 2 units consume 4 from L1 and 2 from L2. The assembled product gets no lot.
            Assert.Equal(6D, Saldo(p(1).Nr, l(0), "L1"))
            Assert.Equal(1D, Saldo(p(2).Nr, l(0), "L2"))
            Assert.Equal(2D, Saldo(p(0).Nr, l(0)))
        Finally
            Consulta("Delete From ProdutoEstru Where ProdutoNr=@p0", p(0).Nr)
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub DesmontagemDevolveComponentesDoLoteERecusaAcimaDoEstoque()
        Assert.True(Login("admin", "admin"))
        Dim p = Estrutura(), l = Locais()
        Try
            ' Stores 3 units of the assembled product in lot LA, at cost 20.
            Estoca(p(0).Nr, l(0), 3, "LA", 20)
            Using f = Abre(Of AGE.Desmontagem)()
                Cabecalho(f, l(0), p(0).Codigo, "LA", "4")
                ' Typing the lot shows that lot's balance, with four decimals and a comma.
                Assert.Equal("3,0000", f.Controls("EstoqueL").Text)
                ' 4 exceeds the 3 in stock and is refused when the items open.
                Assert.Equal({"Quantidade a ser desmontada não por ser superior ao estoque atual!"}, Mensagens(Sub() Assert.False(Chama(f, "ShowItens", f.Controls("cmdItens")))))
            End Using
            Using f = Abre(Of AGE.Desmontagem)()
                Cabecalho(f, l(0), p(0).Codigo, "LA", "2")
                Assert.True(Chama(f, "ShowItens", f.Controls("cmdItens")))
                Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm", True))))
            End Using
            ' Disassembling 2 leaves 1 in LA. It returns 2 × 2 = 4 of p(1) and 2 × 1 = 2 of p(2).
            Assert.Equal(1D, Saldo(p(0).Nr, l(0), "LA"))
            Assert.Equal(4D, Saldo(p(1).Nr, l(0)))
            Assert.Equal(2D, Saldo(p(2).Nr, l(0)))
        Finally
            Consulta("Delete From ProdutoEstru Where ProdutoNr=@p0", p(0).Nr)
            Limpa(p, l)
        End Try
    End Sub

    ''' <summary>A production order (series T) of p(0) at the location, started yesterday, whose materials are
    ''' p(1) (6) and p(2) (3); the order screen is production's, so the test writes it.</summary>
    Private Shared Function Ordem(p As (Codigo As String, Nr As Integer)(), local As Integer) As String
        ' A random six-digit number becomes the order's number under series T.
        Dim nr = CStr(New Random().Next(100000, 999999))
        ' The order is for 1 of p(0), starting yesterday. Order and materials share the same
        ' series and number.
        Consulta("Insert Into OrdemProducao (OPSerie, OPNr, ProdutoNr, PVendaNr, LocalNr, dtInicio, Qtde) Values ('T', @p0, @p1, 1, @p2, @p3, 1);
                  Insert Into OPInsumo (OPSerie, OPNr, Item, ProdutoNr, Qtde) Values ('T', @p0, 1, @p4, 6), ('T', @p0, 2, @p5, 3)",
                 nr, p(0).Nr, local, Now.Date.AddDays(-1), p(1).Nr, p(2).Nr)
        Return nr
    End Function

    ''' <summary>Types an old-style field and validates it with the handler the screen attached.</summary>
    Private Shared Function Valida(f As Form, campo As String, valor As String) As List(Of String)
        Dim ctrl = f.Controls(campo)
        ctrl.Text = valor
        ' The screen's private clsCtrls field is read by reflection. Its TextValidating is then
        ' called late-bound, the handler the screen attached to its fields.
        Dim cls = f.GetType().GetField("clsCtrls", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
        Return Mensagens(Sub() cls.TextValidating(ctrl, New ComponentModel.CancelEventArgs))
    End Function

    ''' <summary>Types into an old-style grid cell and presses Enter (the grid's validation and callfunction).</summary>
    Private Shared Function Digita(f As Form, linha As Integer, coluna As String, texto As String) As Boolean
        Dim g = CType(f.Controls("FGrade"), DataGridView)
        g.Focus()
        g.CurrentCell = g(coluna, linha)
        ' A read-only cell fails here, naming its column.
        Assert.False(g.CurrentCell.ReadOnly, coluna)
        g.BeginEdit(True)
        g.EditingControl.Text = texto
        Dim dgv = f.GetType().GetField("clsDGV", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
        ' CellTabEnter's result is inverted, so True means the value was accepted and False that
        ' it was refused.
        Return Not dgv.CellTabEnter(g.CurrentCell, New KeyEventArgs(Keys.Enter))
    End Function

    <Fact>
    Sub RequisicaoRetiraMateriaisDaOrdemPorLoteEDevolucaoRetorna()
        Assert.True(Login("admin", "admin"))
        Dim p = Estrutura(), l = Locais(), op = ""
        Try
            ' p(1) sits in lots LA (10) and LB (4), and p(2) holds 5 without a lot. p(1) costs 2
            ' and p(2) costs 3.
            Estoca(p(1).Nr, l(0), 10, "LA", 2) : Estoca(p(1).Nr, l(0), 4, "LB", 2) : Estoca(p(2).Nr, l(0), 5, "", 3)
            op = Ordem(p, l(0))
            Using f = Abre(Of AGE.ReqMaterial)()
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                Assert.Equal("Requisição de Material", f.Controls("lbOperacao").Text)
                Valida(f, "PVendaNr", "1") : Valida(f, "LocalNr", l(0).ToString) : Valida(f, "OPSerie", "T")
                ' A valid order fills the grid with its materials. The first row is p(1), lot LA,
                ' with 10 in stock.
                Assert.Empty(Valida(f, "OPNr", op))
                Assert.Equal({p(1).Codigo, "LA", "10,000"}, {g(0, 0).FormattedValue, g("nLote", 0).FormattedValue, g("EstoqueFisico", 0).FormattedValue})
                ' 12 is refused and 6 accepted for lot LA.
                Assert.False(Digita(f, 0, "QtdeMov", "12"))
                Assert.True(Digita(f, 0, "QtdeMov", "6"))
                g.EndEdit() : g.CurrentCell = g("Codigo", 0)
                Assert.Equal(p(1).Codigo, g("Codigo", 0).FormattedValue)
                ' FDupRow reads the new row's lot and quantity from text boxes named nLote and
                ' QtdeMov on FApoio. They are added here and the form disposed afterwards.
                Dim apoio = AGE.My.MyProject.Forms.FApoio
                apoio.Controls.Add(New TextBox With {.Name = "nLote", .Text = "LB"})
                apoio.Controls.Add(New TextBox With {.Name = "QtdeMov", .Text = "2"})
                Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "FDupRow"))))
                apoio.Dispose()
                ' The duplicated row, index 1, carries LB and RowDup 1, so p(2) moves to row 2.
                Assert.Equal({"LB", "1"}, {g("nLote", 1).FormattedValue, g("RowDup", 1).FormattedValue})
                Assert.True(Digita(f, 2, "QtdeMov", "3"))
                ' The save shows exactly one message.
                Assert.Single(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm"))))
            End Using
            ' LA goes 10 − 6 = 4, LB goes 4 − 2 = 2, and p(2) goes 5 − 3 = 2.
            Assert.Equal({4D, 2D, 2D}, {Saldo(p(1).Nr, l(0), "LA"), Saldo(p(1).Nr, l(0), "LB"), Saldo(p(2).Nr, l(0))})
            ' The requisition's value is negative, quantity times cost: −(6 × 2 + 2 × 2 + 3 × 3) =
            ' −25.
            Assert.Equal(-25D, CDec(Consulta("Select Sum(MI.Qtde*MI.PrecoCusto) From MVEstoque MV Inner Join MVEstoqueItem MI On MI.OcorrenciaNr=MV.OcorrenciaNr Where MV.OPSerie='T' And MV.OPNr=@p0 And MV.ComprovanteTP=95", op)))
            Using f = Abre(Of AGE.ReqMaterial)()
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                ' Switches the screen to returns: label, Mov and operation are set, then
                ' EscOperacao runs with the label's XML Tag, as when the operation is picked.
                f.Controls("lbOperacao").Text = "Devolução de Material" : f.Controls("Mov").Text = "1"
                f.Controls("OperacaoNr").Text = Operacao("Devolução de Material")
                Chama(f, "EscOperacao", f.Controls("lbOperacao"), XElement.Parse(f.Controls("lbOperacao").Tag))
                Valida(f, "PVendaNr", "1") : Valida(f, "LocalNr", l(0).ToString) : Valida(f, "OPSerie", "T")
                Assert.Empty(Valida(f, "OPNr", op))
                Dim la = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("nLote").FormattedValue = "LA").Index
                ' The returnable quantities shown are those requisitioned per lot: 6, 2 and 3.
                ' Rows without ProdutoNr are skipped.
                Assert.Equal({"6,000", "2,000", "3,000"}, {"LA", "LB", ""}.Select(Function(lote) g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("nLote").FormattedValue = lote And r.Cells("ProdutoNr").FormattedValue <> "").Cells("QtdeReq").FormattedValue))
                ' 7 exceeds the 6 taken from LA. Returning 1 brings LA from 4 to 5.
                Assert.False(Digita(f, la, "QtdeMov", "7"))
                Assert.True(Digita(f, la, "QtdeMov", "1"))
                Assert.Single(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm"))))
            End Using
            Assert.Equal(5D, Saldo(p(1).Nr, l(0), "LA"))
        Finally
            ' When Ordem never ran, op is empty and "0" is used, so the order deletes match
            ' nothing.
            Consulta("Delete From OPInsumo Where OPSerie='T' And OPNr=@p0; Delete From OrdemProducao Where OPSerie='T' And OPNr=@p0; Delete From ProdutoEstru Where ProdutoNr=@p1", If(op = "", "0", op), p(0).Nr)
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub RequisicaoRecusaLoteRepetidoDataAntesDaOrdemRequisitanteExigidoELocalVazio()
        Assert.True(Login("admin", "admin"))
        Dim p = Estrutura(), l = Locais(), op = ""
        Try
            Estoca(p(1).Nr, l(0), 10, "LA", 2) : Estoca(p(2).Nr, l(0), 5, "", 3)
            op = Ordem(p, l(0))
            Using f = Abre(Of AGE.ReqMaterial)()
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                f.Controls("tQuery").Text = "10"
                Valida(f, "PVendaNr", "1") : Valida(f, "LocalNr", l(0).ToString) : Valida(f, "OPSerie", "T")
                Assert.Empty(Valida(f, "OPNr", op))
                ' This order requires a requisitioner, as ExRequisitante being checked shows.
                Assert.True(CType(f.Controls("ExRequisitante"), CheckBox).Checked)
                Dim inicio = Now.Date.AddDays(-1).ToString("dd/MM/yyyy")
                ' The order started yesterday, so a date two days back is refused, with the start
                ' date in the message.
                Assert.Equal({"Data Requisição não pode ser menor que " & inicio & ", data de início da Ordem de Produção!"},
                             Valida(f, "Dia", Now.Date.AddDays(-2).ToString("dd/MM/yyyy")))
                Assert.True(Digita(f, 0, "QtdeMov", "1"))
                g.EndEdit() : g.CurrentCell = g("Codigo", 0)
                Dim apoio = AGE.My.MyProject.Forms.FApoio
                apoio.Controls.Add(New TextBox With {.Name = "nLote", .Text = "LA"})
                apoio.Controls.Add(New TextBox With {.Name = "QtdeMov", .Text = "1"})
                ' LA is already on row 0, so duplicating with LA again is refused.
                Assert.Equal({"Lote já lançado na grade."}, Mensagens(Sub() Assert.False(Chama(f, "FDupRow"))))
                apoio.Dispose()
                ' Saving without a responsible person is refused. Once one is given, clearing the
                ' location gives the required-field message naming Local.
                Assert.Equal({"Ordem de produção exige apontamento do requisitante."}, Mensagens(Sub() Assert.False(Chama(f, "UPDateForm"))))
                Valida(f, "ResponsavelNr", "1")
                f.Controls("LocalNr").Text = ""
                Assert.Equal({"Necessário informar.: Local"}, Mensagens(Sub() Assert.False(Chama(f, "UPDateForm"))))
            End Using
            ' Nothing was saved, so LA still holds 10.
            Assert.Equal(10D, Saldo(p(1).Nr, l(0), "LA"))
        Finally
            Consulta("Delete From OPInsumo Where OPSerie='T' And OPNr=@p0; Delete From OrdemProducao Where OPSerie='T' And OPNr=@p0; Delete From ProdutoEstru Where ProdutoNr=@p1", If(op = "", "0", op), p(0).Nr)
            Limpa(p, l)
        End Try
    End Sub

    <Fact>
    Sub EtiquetaIncluiRecusaDuplicadaENaoExcluiLigadaAProduto()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("ETQ"), p = Produtos()
        Using f = Abre(Of AGE.Etiquetas)()
            Dim grava = Function(texto As String)
                            f.Controls("Etiqueta").Text = texto
                            Return Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns")))
                        End Function
            ' A new label type is accepted, and the same name again is refused.
            Assert.Empty(grava(nome))
            Dim nr = Consulta("Select EtiquetaNr From Etiqueta Where Etiqueta=@p0", nome)
            Assert.Equal({"Etiqueta já cadastrada."}, grava(nome))
            ' Linking the label to a product blocks its deletion, and the message names the
            ' product's code.
            Consulta("Insert Into ProdutoETQ (ProdutoNr, EtiquetaNr) Values (@p0, @p1)", p(0).Nr, nr)
            f.ActiveControl = f.Controls("dgdados")
            Assert.Equal({"Confirma exclusão da Etiqueta?", $"Codigo {p(0).Codigo}, contém esta Linha"},
                         Mensagens(Sub() Chama(f, "RemoveRow", LinhaGrade(f, "Etiqueta", nome)), DialogResult.Yes))
            Consulta("Delete From ProdutoETQ Where EtiquetaNr=@p0", nr)
            ' Once the link is removed, the deletion goes through.
            Mensagens(Sub() Chama(f, "RemoveRow", LinhaGrade(f, "Etiqueta", nome)), DialogResult.Yes)
            Assert.Null(Consulta("Select EtiquetaNr From Etiqueta Where EtiquetaNr=@p0", nr))
        End Using
        Limpa(p, {})
    End Sub

    <Fact>
    Sub GestaoMostraSaldosEMovimentosERecalculaOSaldoPelosMovimentos()
        Assert.True(Login("admin", "admin"))
        Dim p = Produtos(), l = Locais()
        Try
            Using f = Abre(Of AGE.MVEstoque)()
                Movimento(f, "Entrada Manual", l(0), Now)
                Celula(f, 0, "Codigo", p(0).Codigo) : Celula(f, 0, "PrecoCusto", "3") : Celula(f, 0, "Qtde", "10")
                ' An entry of 10 units at cost 3, which gives the 30 checked below.
                Assert.True(Chama(f, "UPDateForm", True))
            End Using
            ' The balance is forced to 99 so that the recalculation from movements shows.
            Consulta("Update Estoque Set EstoqueFisico=99 Where ProdutoNr=@p0", p(0).Nr)
            Using f = Abre(Of AGE.GestaoEstoque)()
                Dim g As DataGridView = f.Controls.Find("dgDados", True).First
                Campo(f.Controls("Header"), "PVendaNr", "1") : Campo(f.Controls("Header"), "LocalNr", l(0).ToString)
                Campo(f.Controls("Dialog").Controls("Produtos"), "Codigo", p(0).Codigo)
                ' Runs ShowEstoque for the named Dialog button and returns its messages.
                Dim visao = Function(nome As String) Mensagens(Sub() Assert.True(Chama(f, "ShowEstoque", f.Controls("Dialog").Controls(nome))))
                Assert.Empty(visao("cmdSaldo"))
                Assert.Equal(1, g.Rows.Count)
                Assert.Equal(99D, CDec(g.Rows(0).Cells("EstoqueFisico").Value))
                ' Recalculation rebuilds the balance from the movements, reporting one item. The
                ' balance goes back to 10 and the cost to 10 × 3 = 30.
                Assert.Equal({"1 item(ns) recalculado(s) no estoque."}, Mensagens(Sub() Assert.True(Chama(f, "RecalculaEstoque", f.Controls.Find("cmdRecalcEstoque", True).First))))
                Assert.Equal(10D, CDec(g.Rows(0).Cells("EstoqueFisico").Value))
                Assert.Equal(30D, CDec(g.Rows(0).Cells("CustoEstoque").Value))
                ' CancelInput clears the search, so header and product are typed again before the
                ' movement view.
                Chama(f, "CancelInput")
                Campo(f.Controls("Header"), "PVendaNr", "1") : Campo(f.Controls("Header"), "LocalNr", l(0).ToString)
                Campo(f.Controls("Dialog").Controls("Produtos"), "Codigo", p(0).Codigo)
                Assert.Empty(visao("cmdMovimento"))
                ' The movement view lists the entry, valued 10 × 3 = 30.
                Assert.Equal("Entrada Manual", g.Rows(0).Cells("Operacao").Value)
                Assert.Equal(30D, CDec(g.Rows(0).Cells("Valor").Value))
            End Using
            Assert.Equal(10D, Saldo(p(0).Nr, l(0)))
        Finally
            Limpa(p, l)
        End Try
    End Sub

    ''' <summary>A screen that opens the label printing as the sales and purchase screens do: CargaETQ hands over the label type and the query of the labels.</summary>
    Private Class Chamador
        Inherits Form
        ''' <summary>
        ''' The label type's number and the SQL that PrintETQ reads the labels from.
        ''' </summary>
        Public Etiqueta, Query As String
        ''' <summary>
        ''' Fills PrintETQ's EtiquetaNr and Query fields and returns True, meaning data was handed
        ''' over.
        ''' </summary>
        Private Function CargaETQ(F As Form) As Boolean
            F.Controls("EtiquetaNr").Text = Etiqueta
            F.Controls("Query").Text = Query
            Return True
        End Function
    End Class

    <Fact>
    Sub EtiquetasImprimemTextosEBarrasDosProdutosNoModeloEscolhido()
        Assert.True(Login("admin", "admin"))
        ' A label type named 'Produto' whose counter starts at 40.
        Dim p = Produtos(), nr = Consulta("Insert Into Etiqueta (Etiqueta, Contador) Values ('Produto', 40); Select SCOPE_IDENTITY()")
        ' A unique file name for the print output.
        Dim arquivo = Unico("ETQ").Replace(" ", "") & ".prn"
        Try
            ' From the menu nothing hands a label over: the screen says so and closes.
            Using f As New AGE.PrintETQ
                ' Opened with no caller to hand data over, PrintETQ reports missing data and ends
                ' closed or hidden.
                Assert.Equal({"Não foi possivel obter dados da Etiqueta "}, Mensagens(Sub() f.Show(MainWindow())))
                Assert.True(f.IsDisposed OrElse Not f.Visible)
            End Using
            ' Each barcode is '789' plus the product number left-padded with zeros to 10 digits.
            ' This matches ToString("0000000000") below when the number fits in 10 digits.
            Consulta("Update Produto Set CodigoBarra=Concat('789', Right(Concat('0000000000', ProdutoNr), 10)) Where ProdutoNr In (@p0, @p1)", p(0).Nr, p(1).Nr)
            ' The query numbers the labels from the counter in code order, 40 + 1 and 40 + 2.
            Using c As New Chamador With {.Etiqueta = nr.ToString, .Query = $"Select PD.Codigo, PD.Produto, PD.CodigoBarra, ET.Contador + Row_Number() Over (Order By PD.Codigo) Contador From Produto PD Cross Join Etiqueta ET Where ET.EtiquetaNr={nr} And PD.ProdutoNr In ({p(0).Nr}, {p(1).Nr})"}
                c.Show(MainWindow())
                Using f As New AGE.PrintETQ
                    f.Show(c)
                    ' Two rows come back, so Ate is 2, and opening moves the counter to 40 + 2 =
                    ' 42.
                    Assert.Equal("2", f.Controls("Ate").Text)
                    Assert.Equal(42D, CDec(Consulta("Select Contador From Etiqueta Where EtiquetaNr=@p0", nr)))
                    ' The printer is given as "RAW:" plus the file name, and the output is read
                    ' below from that name in the application folder.
                    f.Controls("Impressora").Text = "RAW:" & arquivo
                    ' Without a model, printing is refused.
                    Assert.Equal({"Necessário informa comunicação."}, Mensagens(Sub() Assert.False(Chama(f, "Print", f.Controls("cmdPrint")))))
                    f.Controls("Modelo").Text = "ZPLII" : f.Controls("ModeloNr").Text = "3"
                    ' With model ZPLII, number 3, printing succeeds.
                    Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "Print", f.Controls("cmdPrint")))))
                End Using
            End Using
            Dim saida = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, arquivo))
            ' Each ZPL label starts with ^XA, so splitting on it gives one part more than there
            ' are labels: 2 labels.
            Assert.Equal(2, saida.Split({"^XA"}, StringSplitOptions.None).Length - 1)
            For Each x In p
                Assert.Contains($"^FD{x.Codigo}^FS", saida)
                Assert.Contains($"^FDProduto {x.Codigo}^FS", saida)
                ' The barcode field holds the same 13-digit value that was written to CodigoBarra.
                Assert.Contains($"^BEN,80,Y,N^FD789{x.Nr.ToString("0000000000")}^FS", saida)
            Next
        Finally
            ' The file, the label type and the products are removed even when an assertion fails.
            File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, arquivo))
            Consulta("Delete From Etiqueta Where EtiquetaNr=@p0", nr)
            Limpa(p, {})
        End Try
    End Sub

    ' The report of the stock management's balance search.

    <Fact>
    Sub GestaoEstoqueAbreORelatorioComOsSaldosDaPesquisa()
        Assert.True(Login("admin", "admin"))
        Dim p = Produtos(), l = Locais()
        Try
            Estoca(p(0).Nr, l(0), 10) : Estoca(p(1).Nr, l(0), 5)
            Using f = Abre(Of AGE.GestaoEstoque)()
                Campo(f.Controls("Header"), "PVendaNr", "1") : Campo(f.Controls("Header"), "LocalNr", l(0).ToString)
                ' Clicking cmdSaldo through OnClick lists both balances at the location.
                Assert.Empty(Mensagens(Sub() Chama(f.Controls("Dialog").Controls("cmdSaldo"), "OnClick", EventArgs.Empty)))
                Assert.Equal(2, CType(f.Controls.Find("dgDados", True).First, DataGridView).Rows.Count)
                ' Its Relatório button lists the search's report; chosen, the viewer shows the two balances.
                Dim linhas As New List(Of Integer)
                ' Relatorio runs the click and returns the row counts of the reports shown; here
                ' there is one report with 2 rows.
                Assert.Empty(Mensagens(Sub() linhas = Relatorio(Sub() Chama(f.Controls.Find("cmdReport", True).First, "OnClick", EventArgs.Empty))))
                Assert.Equal({2}, linhas)
            End Using
        Finally
            Limpa(p, l)
        End Try
    End Sub
End Class
