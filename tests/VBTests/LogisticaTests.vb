Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' The logistics screens through their own handlers: supply contracts and their delivery plan, the
''' lots of an order, stock reservation, loads (romaneios) with their picking collector, and shipping.
''' </summary>
Public Class LogisticaTests
    ''' <summary>
    ''' Shows the screen owned by the main window and requires that showing it raises no message
    ''' box. A screen may close itself while it loads, so the activation handler is only run when
    ''' the form is still alive. The same form is returned, so a test can wrap the call in Using and
    ''' get the screen disposed at its end.
    ''' </summary>
    Private Function Abre(f As Form) As Form
        Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
        ' The window manager activates a form it shows (its rights are read on activation).
        If Not f.IsDisposed Then Chama(f, "OnActivated", EventArgs.Empty)
        Return f
    End Function

    ''' <summary>
    ''' The result is the prefix followed by the first 8 hex digits of a new GUID in upper case, so
    ''' a two-letter prefix gives a 10-character text. Every register a test creates starts with it,
    ''' which lets the cleanups remove exactly that test's rows with a Like 'prefix%' match and
    ''' keeps runs from meeting each other's codes.
    ''' </summary>
    Private Function Unico(prefixo As String) As String
        Return prefixo & Guid.NewGuid.ToString("N").Substring(0, 8).ToUpper
    End Function

    ''' <summary>Enters a field of an old-style screen (its Enter handler), types text and leaves it (Validating).</summary>
    Private Function Campo(f As Form, nome As String, texto As String) As Boolean
        ' FormControls supplies the same Enter and Validating handlers the old-style screen wires
        ' to its text boxes. The field is looked up among the form's direct controls only, so a
        ' name inside a panel gives Nothing and a NullReferenceException; dictionary-built screens
        ' go through Ctl instead.
        Dim c As New AGE.AGEForms.FormControls
        c.TxtFocus(f.Controls(nome), EventArgs.Empty)
        f.Controls(nome).Text = texto
        Dim e As New CancelEventArgs
        ' Validating may not raise any message box. A refused value shows only through e.Cancel,
        ' so the function returns False, and callers turn that into Assert.True or Assert.False.
        Assert.Empty(Mensagens(Sub() c.TextValidating(f.Controls(nome), e)))
        Return Not e.Cancel
    End Function

    ''' <summary>Types into a grid cell of an old-style screen and presses Enter, as its ProcessCmdKey does.</summary>
    Private Function Celula(f As Form, grade As String, nLinha As Integer, coluna As String, texto As String) As Boolean
        ' The grid is focused and the target cell made current before editing starts;
        ' BeginEdit(True) selects the whole cell text, and the editing control's text is then
        ' replaced outright rather than appended to.
        Dim g As DataGridView = f.Controls(grade)
        g.Focus()
        g.CurrentCell = g.Rows(nLinha).Cells(coluna)
        If Not g.IsCurrentCellInEditMode Then Assert.True(g.BeginEdit(True))
        g.EditingControl.Text = texto
        Dim ok As Boolean
        ' CellTabEnter's result is negated, so Celula returns True when the typed value is
        ' accepted and False when it is refused. Both the repeated product and the plan above the
        ' balance come back False here, and neither may raise a message box.
        Assert.Empty(Mensagens(Sub() ok = Not New AGE.AGEGrid.DGV().CellTabEnter(g.CurrentCell, New KeyEventArgs(Keys.Enter))))
        Return ok
    End Function

    ''' <summary>A product (code, price and weights of company 1); removed by LimpaProdutos.</summary>
    Private Function Produto(codigo As String, preco As Decimal) As Integer
        ' The product row and its identity come from one batch. Net weight 1 and gross weight 1.5
        ' are the same for every product. The company-1 price row stores the cost at half the sale
        ' price, so 4.5 gives a cost of 2.25.
        Dim nr = CInt(Consulta("Insert Into Produto (Codigo, Produto, UReduzida, UNCom, PesoLiquido, PesoBruto) Values (@p0, @p0, 'UN', 'UN', 1, 1.5); Select SCOPE_IDENTITY()", codigo))
        Consulta("Insert Into ProdutoEmpresa (PVendaNr, ProdutoNr, PrecoCusto, PrecoVenda) Values (1, @p0, @p1, @p2)", nr, preco / 2, preco)
        Return nr
    End Function

    ''' <summary>A customer (Colaborador with its Cliente row).</summary>
    Private Function Cliente(nome As String) As Integer
        ' The Colaborador row is inserted first for its identity, and the Cliente row then points
        ' at it. Every customer made here is a 'J' person.
        Dim nr = CInt(Consulta("Insert Into Colaborador (Colaborador, NomeCurto, Pessoa) Values (@p0, @p0, 'J'); Select SCOPE_IDENTITY()", nome))
        Consulta("Insert Into Cliente (ColaboradorNr) Values (@p0)", nr)
        Return nr
    End Function

    Private Sub LimpaCadastros(prefixo As String)
        ' ProdutoEmpresa and Cliente rows are found through their parent rows, so they must be
        ' deleted while Produto and Colaborador still exist. Reversed, the subqueries would find
        ' nothing and leave those rows behind. Uses named with the prefix, such as " Uso" and "
        ' Brinde", go too; stock locations are removed by the callers.
        Consulta("Delete From ProdutoEmpresa Where ProdutoNr In (Select ProdutoNr From Produto Where Codigo Like @p0);
                  Delete From Produto Where Codigo Like @p0;
                  Delete From Cliente Where ColaboradorNr In (Select ColaboradorNr From Colaborador Where Colaborador Like @p0);
                  Delete From Colaborador Where Colaborador Like @p0; Delete From CFOPUso Where Uso Like @p0", prefixo & "%")
    End Sub


    ''' <summary>Runs acao; the dialog of type T it opens (FApoio, the collector) is filled by preenche, and every
    ''' message box is answered Yes. Returns the messages.</summary>
    Private Function ComJanela(Of TJanela As Form)(acao As Action, preenche As Action(Of Form)) As List(Of String)
        ' vistas keeps the text of each message box in the order it appeared. feito makes preenche
        ' run only once, because the dialog stays visible over many ticks.
        Dim vistas As New List(Of String), feito = False
        ' A Windows Forms timer ticks on the UI thread, and it keeps ticking while acao sits in a
        ' modal dialog's message loop. That is how a call that would otherwise block gets its
        ' dialog filled and its boxes answered. Disposing the timer after acao returns stops the
        ' ticks before the next step of the test.
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   ' OpenForms is copied with ToList because answering a box
                                   ' closes it, and that changes the collection while it is being
                                   ' walked.
                                   For Each f In Application.OpenForms.Cast(Of Form).ToList()
                                       If f.GetType.Name = "MessageBoxForm" Then
                                           ' The box text is read by reflection from a private
                                           ' field of the box form. Setting DialogResult on a
                                           ' modal form closes it, so every box is answered Yes,
                                           ' whether it asks for a confirmation or only gives
                                           ' notice.
                                           vistas.Add(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                                           f.DialogResult = DialogResult.Yes
                                       ElseIf TypeOf f Is TJanela AndAlso f.Visible AndAlso Not feito Then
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
        ' BeginInvoke queues the steps on the dialog's message loop, so they run after the current
        ' Tick handler returns and the dialog is fully up. The date is typed as dd/MM/yyyy, the
        ' format the screens parse.
        Return Sub(d) d.BeginInvoke(Sub()
                                        Dim c As New AGE.AGEForms.FormControls
                                        c.TxtFocus(d.Controls(nome), EventArgs.Empty)
                                        d.Controls(nome).Text = dia.ToString("dd/MM/yyyy")
                                        ' The cancel result of Validating is not read here. A
                                        ' refused date only shows through the messages ComJanela
                                        ' collects and through the dialog still being visible
                                        ' afterwards.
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
        ' Each entry is "name:rows", for example "Cabecalho:1", listed in the order of the reports
        ' and of their data sources.
        Dim fontes As New List(Of String)
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   ' Only visible reports are taken, and the list is copied
                                   ' because Close changes OpenForms. The viewer is searched among
                                   ' nested controls; First throws if no control is named Report,
                                   ' and each data source value is cast to a DataTable.
                                   For Each f In Application.OpenForms.OfType(Of AGE.FReport).Where(Function(x) x.Visible).ToList()
                                       For Each ds In CType(f.Controls.Find("Report", True).First, Microsoft.Reporting.WinForms.ReportViewer).LocalReport.DataSources
                                           fontes.Add(ds.Name & ":" & CType(ds.Value, DataTable).Rows.Count)
                                       Next
                                       ' Closing the report ends its modal loop, which lets acao
                                       ' return.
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
        ' The number is 1000 above the highest contract of serie 1, or 1000 when there are none,
        ' because IsNull turns the empty Max into 0.
        Dim nr = Consulta("Select IsNull(Max(ContratoNr),0)+1000 From ContratoVenda Where Serie=1")
        ' The contract is emitted and started today, with TerminoP 60 days ahead;
        ' ContratoReabertoMostraAPrevisaoDeTermino expects that date. Its items are 100 at 10 and
        ' 50 at 4.5, which is 1225 of goods.
        Consulta("Insert Into ContratoVenda (Serie, ContratoNr, PVendaNr, ColaboradorNr, OperacaoNr, UsoNr, Transporte, EmitidoEm, TerminoP, Inicio) Values (1, @p0, 1, @p1, 1, @p2, 9, @p3, @p4, @p3);
                  Insert Into ContratoVItem (Serie, ContratoNr, Item, ProdutoNr, Qtde, PrecoVenda) Values (1, @p0, 1, @p5, 100, 10), (1, @p0, 2, @p6, 50, 4.5)", nr, cliente, uso, Today, Today.AddDays(60), p1, p2)
        Return nr
    End Function

    ''' <summary>A sale order (serie 1) of company 1 for the customer, with items (product, quantity); removed by LimpaPedido.</summary>
    Private Function Pedido(cliente As Integer, ParamArray itens() As Object) As Decimal
        ' Floor keeps the new number whole even when a balance order such as 1234.01 is the
        ' highest: Max(Floor) gives 1234, so the new order is 2234. The result is a Decimal
        ' because order numbers carry decimals.
        Dim nr = CDec(Consulta("Select IsNull(Max(Floor(PedidoNr)),0)+1000 From PedidoVenda Where Serie=1"))
        ' The header always holds goods of 100 and a gross weight of 10, whatever the items are.
        ' The freight tests depend on this: 100 of goods per order and a load weight of 20 for two
        ' orders.
        Consulta("Insert Into PedidoVenda (Serie, PedidoNr, PVendaNr, MovimentoNr, OperacaoNr, ColaboradorNr, EmitidoEm, PrevisaoEntrega, GeraEstoque, VMercadoria, PesoBruto) Values (1, @p0, 1, 1, 1, @p1, @p2, @p2, 1, 100, 10)", nr, cliente, Today)
        ' The items come in pairs of product and quantity. {p1, 10, p2, 5} gives item 1 with 10 of
        ' p1 and item 2 with 5 of p2, numbered by i \ 2 + 1. An odd count throws
        ' IndexOutOfRangeException at itens(i + 1). The price is 1, so each item's goods value
        ' equals its quantity.
        For i = 0 To itens.Length - 1 Step 2
            Consulta("Insert Into PedidoVItem (Serie, PedidoNr, Item, ProdutoNr, Qtde, PrecoVenda, VMercadoria) Values (1, @p0, @p1, @p2, @p3, 1, @p3)", nr, i \ 2 + 1, itens(i), itens(i + 1))
        Next
        Return nr
    End Function

    Private Sub LimpaPedido(nr As Decimal)
        ' Lots and items are deleted before the order header; the balance-order test passes
        ' decimal numbers here as well.
        Consulta("Delete From PedidoLote Where Serie=1 And PedidoNr=@p0; Delete From PedidoVItem Where Serie=1 And PedidoNr=@p0; Delete From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr)
    End Sub

    Private Sub LimpaContrato(nr As Object)
        ' Plan rows and items go before the contract header. Plan rows include those still marked
        ' -1, which have no order yet.
        Consulta("Delete From ContratoVPlan Where Serie=1 And ContratoNr=@p0; Delete From ContratoVItem Where Serie=1 And ContratoNr=@p0; Delete From ContratoVenda Where Serie=1 And ContratoNr=@p0", nr)
    End Sub

    ''' <summary>The contract screen with company, dates, customer, operation and use entered, as a user fills them.</summary>
    Private Function AbreContrato(cliente As Integer, uso As Object) As Form
        ' The company, dates and customer go through Campo, so their lookups and validations run
        ' and must pass. Operation and use are set by typing both the name and the number, with no
        ' validation.
        Dim f = Abre(New AGE.ContratoVenda)
        Assert.True(Campo(f, "PVendaNr", "1"))
        Assert.True(Campo(f, "EmitidoEm", Today.ToString("dd/MM/yyyy")))
        Assert.True(Campo(f, "TerminoP", Today.AddDays(90).ToString("dd/MM/yyyy")))
        Assert.True(Campo(f, "ColaboradorNr", cliente.ToString))
        f.Controls("Operacao").Text = "Venda" : f.Controls("OperacaoNr").Text = "1"
        f.Controls("Uso").Text = "Revenda" : f.Controls("UsoNr").Text = uso.ToString
        Return f
    End Function

    ''' <summary>A control of a screen built from its dictionary (inside its panels).</summary>
    Private Function Ctl(f As Form, nome As String) As Control
        ' The search covers nested controls, because dictionary-built screens keep their fields
        ' inside panels. First throws InvalidOperationException when no control has the name.
        Return f.Controls.Find(nome, True).First()
    End Function

    ''' <summary>Types into a field of a dictionary-built screen and leaves it (OForm's Enter, Validating and Validated).</summary>
    Private Function Digita(f As Form, nome As String, texto As String) As Boolean
        ' Validated is run only when Validating did not cancel, as Windows Forms itself skips
        ' Validated after a cancel. Validating must still raise no message box.
        Dim c = Ctl(f, nome), e As New CancelEventArgs
        OForm.Funcs.TextEnter(c, EventArgs.Empty)
        c.Text = texto
        Assert.Empty(Mensagens(Sub() OForm.Funcs.TextValidating(c, e)))
        If Not e.Cancel Then OForm.Funcs.TextValidated(c, EventArgs.Empty)
        Return Not e.Cancel
    End Function

    ''' <summary>Clicks a button of a dictionary-built screen (its OnClick handler), answering its message boxes; returns them.</summary>
    Private Function Botao(f As Form, nome As String, Optional resposta As DialogResult = DialogResult.OK) As List(Of String)
        ' The default answer is OK. Callers pass Yes for buttons that ask for confirmation, such
        ' as release, reopen and delete.
        Return Mensagens(Sub() Chama(Ctl(f, nome), "ExecuteMetodo"), resposta)
    End Function

    ''' <summary>Two products (codes p A and p B), a use and a stock location of the prefix, and two orders of the use
    ''' for two customers, their items at the location: 10 of the first product and 5 of the second; 4 of the first.</summary>
    Private Function PedidosCarga(p As String) As (P1 As Integer, P2 As Integer, Uso As Object, Local As Object, Pedidos As Decimal())
        ' Product A costs 10 and product B costs 4.5. The use and the location carry the prefix,
        ' so later cleanups find them by name.
        Dim p1 = Produto(p & "A", 10D), p2 = Produto(p & "B", 4.5D)
        Dim uso = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", p & " Uso")
        Dim local = Consulta("Insert Into EstoqueLocal (Local) Values (@p0); Select SCOPE_IDENTITY()", p & " Doca")
        ' The first order has 10 of A and 5 of B, and the second has 4 of A. Together they make 14
        ' of A and 5 of B for a load, and each order has goods of 100 and a weight of 10.
        Dim n1 = Pedido(Cliente(p & " Cliente A"), p1, 10D, p2, 5D)
        Dim n2 = Pedido(Cliente(p & " Cliente B"), p1, 4D)
        ' Both orders get the new use, and all their items get the new location. The use search on
        ' the load screen and the collector's location depend on these values.
        Consulta("Update PedidoVenda Set UsoNr=@p0 Where Serie=1 And PedidoNr In (@p1, @p2);
                  Update PedidoVItem Set LocalNr=@p3 Where Serie=1 And PedidoNr In (@p1, @p2)", uso, n1, n2, local)
        Return (p1, p2, uso, local, {n1, n2})
    End Function

    ''' <summary>A load (serie 1) of the two orders, saved earlier; its number.</summary>
    Private Function CargaGravada(pedidos As Decimal()) As Object
        Dim nr = Consulta("Select IsNull(Max(Romaneio),0)+1000 From Romaneio Where Serie=1")
        ' The load weighs 20 and is not released. Only the first two orders are attached, the
        ' first as stop 1; any further orders in the array stay outside the load.
        Consulta("Insert Into Romaneio (Serie, Romaneio, PVendaNr, PrevisaoEntrega, PesoBruto) Values (1, @p0, 1, @p1, 20);
                  Update PedidoVenda Set SerieRomaneio=1, Romaneio=@p0, RomaneioItem=Case When PedidoNr=@p2 Then 1 Else 2 End Where Serie=1 And PedidoNr In (@p2, @p3)", nr, Today, pedidos(0), pedidos(1))
        Return nr
    End Function

    ''' <summary>Removes the loads of the orders (with their picking), the orders, the location and the products.</summary>
    Private Sub LimpaCarga(p As String, pedidos As Decimal())
        ' The loads are found through the orders' Romaneio column, so these deletes must run
        ' before LimpaPedido. Once the orders are gone, the subqueries match nothing. Only loads
        ' holding one of the first two orders are reached.
        Consulta("Delete From SepCarga Where Serie=1 And Romaneio In (Select Romaneio From PedidoVenda Where Serie=1 And PedidoNr In (@p0, @p1));
                  Delete From Romaneio Where Serie=1 And Romaneio In (Select Romaneio From PedidoVenda Where Serie=1 And PedidoNr In (@p0, @p1))", pedidos(0), pedidos(1))
        ' Every order in the array is removed, including the extra ones that some tests append.
        For Each nr In pedidos : LimpaPedido(nr) : Next
        Consulta("Delete From EstoqueLocal Where Local Like @p0", p & "%")
        LimpaCadastros(p)
    End Sub

    ''' <summary>The products of the load's view: code, quantity and quantity picked.</summary>
    Private Function ProdutosCarga(f As Form) As IEnumerable(Of String)
        ' Each row gives code, quantity and picked quantity as whole numbers. For a fresh load
        ' from PedidosCarga, product A shows 14 with 0 picked.
        Return CType(Ctl(f, "FGProduto"), DataGridView).Rows.Cast(Of DataGridViewRow).Select(Function(r) $"{r.Cells("Codigo").Value}:{CDec(r.Cells("Qtde").Value):0}:{CDec(r.Cells("Contagem").Value):0}").ToList()
    End Function

    ''' <summary>Shows GestaoVendas and searches the orders of the customer in company 1; returns its grid.</summary>
    Private Function PedidosNaGestao(g As Form, cliente As Integer) As DataGridView
        g.Show(MainWindow())
        ' Each field is typed and then activated, so the screen takes the company and the customer
        ' before the search. GetPedidos must raise no message box.
        Ctl(g, "PVendaNr").Text = "1" : OForm.Funcs.VDActiveControl(Ctl(g, "PVendaNr"))
        Ctl(g, "ColaboradorNr").Text = cliente.ToString : OForm.Funcs.VDActiveControl(Ctl(g, "ColaboradorNr"))
        Assert.Empty(Mensagens(Sub() Chama(g, "GetPedidos", Ctl(g, "GetPedidos"))))
        Return Ctl(g, "dgDados")
    End Function

    ''' <summary>Closes the reservation screen left open and removes the order's reservation, the stock of its two
    ''' products, the location, the order and the registers of the prefix.</summary>
    Private Sub LimpaReserva(p As String, nr As Decimal, p1 As Integer, p2 As Integer)
        ' A failing assertion can leave the reservation screen open. Only the first one found is
        ' closed, before its rows are deleted.
        If Application.OpenForms.OfType(Of AGE.ReservaEstoque).Any() Then Application.OpenForms.OfType(Of AGE.ReservaEstoque).First().Close()
        ' The reservation goes first. Stock rows of the two products are removed in every
        ' location, and only then the prefixed location.
        Consulta("Delete From PedidoReserva Where Serie=1 And PedidoNr=@p0; Delete From Estoque Where ProdutoNr In (@p1, @p2); Delete From EstoqueLocal Where Local Like @p3", nr, p1, p2, p & "%")
        LimpaPedido(nr)
        LimpaCadastros(p)
    End Sub

    ''' <summary>Types into a field of a row-dictionary screen (RX): its focus handler, then its Validating one (lookup and callfunction).</summary>
    Private Function CampoRX(f As Form, nome As String, texto As String) As Boolean
        ' The field is found among the form's direct controls. Both handlers are private to the RX
        ' screen and are reached through Chama, and the lookup in ValidControl must raise no
        ' message box.
        Dim c = f.Controls(nome), e As New CancelEventArgs
        Chama(f, "TextFocusGot", c, EventArgs.Empty)
        c.Text = texto
        Assert.Empty(Mensagens(Sub() Chama(f, "ValidControl", c, e)))
        Return Not e.Cancel
    End Function

    <Fact>
    Sub ContratoEscolheAOperacaoComDuploCliqueNaLista()
        Assert.True(Login("admin", "admin"))
        Using f = Abre(New AGE.ContratoVenda)
            ' A click on the operation field opens the fgBrowse list, which is then read for the
            ' row "Venda".
            Chama(f.Controls("Operacao"), "OnClick", EventArgs.Empty)
            Dim lista = CType(f.Controls("fgBrowse"), DataGridView)
            Assert.True(lista.Visible)
            Dim linha = lista.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("Operacao").FormattedValue.ToString = "Venda")
            Dim celula = lista.GetCellDisplayRectangle(lista.Columns("Operacao").Index, linha.Index, False)
            ' The position packs y into the high word and x into the low word, at the center of
            ' the cell. A cell at left 100, top 40, sized 80 by 20 gives y = 40 + 10 = 50 and x =
            ' 100 + 40 = 140, so the value is (50 << 16) Or 140.
            Dim ponto = New IntPtr((celula.Top + celula.Height \ 2) << 16 Or (celula.Left + celula.Width \ 2))
            ' The double click as the window gets it: down, up, double click, up.
            For Each m In {&H201, &H202, &H203, &H202}
                ' The messages are the standard left-button down, up and double-click. wParam is
                ' 1, the left-button flag, for down and double-click, and 0 for up. They go
                ' straight into WndProc, so the grid's own double-click handling runs.
                Chama(lista, "WndProc", Message.Create(lista.Handle, m, New IntPtr(If(m = &H202, 0, 1)), ponto))
            Next
            ' Choosing from the list must fill both the operation name and its number.
            Assert.Equal("Venda", f.Controls("Operacao").Text)
            Assert.Equal("1", f.Controls("OperacaoNr").Text)
        End Using
    End Sub

    <Fact>
    Sub ContratoGravaDoisProdutosIniciaEEncerra()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("CT")
        Dim p1 = Produto(p & "A", 10D), p2 = Produto(p & "B", 4.5D), cl = Cliente(p & " Cliente")
        Dim uso = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", p & " Uso")
        Dim nr As Object = Nothing
        Try
            Using f = AbreContrato(cl, uso)
                ' The products go into grid rows 2 and 3, and each code and quantity must be
                ' accepted.
                Assert.True(Celula(f, "FGrade", 2, "Codigo", p & "A"))
                Assert.True(Celula(f, "FGrade", 2, "Qtde", "100"))
                Assert.True(Celula(f, "FGrade", 3, "Codigo", p & "B"))
                Assert.True(Celula(f, "FGrade", 3, "Qtde", "50"))
                ' UPDateForm saves the contract. The only message must carry the number read back
                ' as the customer's highest contract.
                Dim msgs = Mensagens(Sub() Chama(f, "UPDateForm"))
                nr = Consulta("Select Max(ContratoNr) From ContratoVenda Where ColaboradorNr=@p0", cl)
                Assert.Equal({"Contrato gravado com o Nº.: " & nr.ToString}, msgs)
                ' 100 × 10 + 50 × 4.5 = 1000 + 225 = 1225.
                Assert.Equal(1225D, CDec(Consulta("Select VMercadoria From ContratoVenda Where Serie=1 And ContratoNr=@p0", nr)))
                Assert.Equal(2, CInt(Consulta("Select Count(*) From ContratoVItem Where Serie=1 And ContratoNr=@p0", nr)))
                ' The saved contract, loaded by its number, starts on the day chosen in the dialog.
                Assert.True(Campo(f, "ContratoNr", nr.ToString))
                ' Loading the contract by number refills the grid with B on row 3. The next row is
                ' then free for the repeated-product check.
                Assert.Equal(p & "B", CType(f.Controls("FGrade"), DataGridView).Rows(3).Cells("Codigo").Value)
                ' The same product twice is refused.
                Assert.False(Celula(f, "FGrade", 4, "Codigo", p & "A"))
                ' The report lists the contract and its two products.
                Dim c As New AGE.AGEForms.FormControls
                ' ClickBrowse opens the report choices in fgBrowse, and Enter picks the current
                ' one. ComRelatorio reads the report it opens: one header row and two body rows.
                c.ClickBrowse(f.Controls("cmdReport"), EventArgs.Empty)
                Assert.Equal({"Cabecalho:1", "Corpo:2"}, ComRelatorio(Sub() c.DGVNavKeyDown(f.Controls("fgBrowse"), New KeyEventArgs(Keys.Enter))))
                Assert.True(f.Controls("cmdIniciar").Enabled)
                ' The start asks for confirmation and then reports success, with the Iniciar date
                ' set to today.
                Assert.Equal({"Confirma o Inicio do Contrato?", "Contrato iniciado!"}, ComJanela(Of AGE.FApoio)(Sub() Clica(f, "cmdIniciar"), DataApoio("Iniciar", Today)))
                Assert.Equal(Today, CDate(Consulta("Select Inicio From ContratoVenda Where Serie=1 And ContratoNr=@p0", nr)))
                ' Loaded again (F3 clears the screen), a close before the start is refused; on the start day it
                ' closes the contract.
                Chama(f, "CancelInput")
                Assert.True(Campo(f, "ContratoNr", nr.ToString))
                Assert.True(f.Controls("cmdEncerrar").Enabled)
                ' A close date one day before the start is refused with this message alone. The
                ' check below shows that Termino stays Null.
                Assert.Equal({"Encerramento deve ser maior igual Inicio."}, ComJanela(Of AGE.FApoio)(Sub() Clica(f, "cmdEncerrar"), DataApoio("Encerrar", Today.AddDays(-1))))
                Assert.True(IsDBNull(Consulta("Select Termino From ContratoVenda Where Serie=1 And ContratoNr=@p0", nr)))
                Assert.Equal({"Confirma o Encerramento do Contrato?", "Encerramento gravado."}, ComJanela(Of AGE.FApoio)(Sub() Clica(f, "cmdEncerrar"), DataApoio("Encerrar", Today)))
                Assert.Equal(Today, CDate(Consulta("Select Termino From ContratoVenda Where Serie=1 And ContratoNr=@p0", nr)))
            End Using
        Finally
            ' nr stays Nothing when the save never happened, and then only the registers are
            ' removed.
            If nr IsNot Nothing Then LimpaContrato(nr)
            LimpaCadastros(p)
        End Try
    End Sub

    <Fact>
    Sub ContratoF5EF3NaGradeDepoisDoEscGravamELimpam()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("CT")
        Produto(p & "A", 10D) : Produto(p & "B", 4.5D)
        Dim cl = Cliente(p & " Cliente")
        Dim uso = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", p & " Uso")
        Dim nr As Object = Nothing
        Try
            ' F3 runs first: it clears the screen without saving and raises no message. F5 saves,
            ' reports the number, and also clears the screen, so ColaboradorNr is empty after
            ' either key.
            For Each k In {Keys.F3, Keys.F5}
                Using f = AbreContrato(cl, uso)
                    Dim g As DataGridView = f.Controls("FGrade")
                    Assert.True(Celula(f, "FGrade", 2, "Codigo", p & "A")) : Assert.True(Celula(f, "FGrade", 2, "Qtde", "100"))
                    Assert.True(Celula(f, "FGrade", 3, "Codigo", p & "B")) : Assert.True(Celula(f, "FGrade", 3, "Qtde", "50"))
                    ' A code begun on the next row is dropped with Esc.
                    g.CurrentCell = g("Codigo", 4)
                    If Not g.IsCurrentCellInEditMode Then g.BeginEdit(True)
                    g.EditingControl.Focus() : g.EditingControl.Text = p
                    Tecla(g.EditingControl, Keys.Escape)
                    ' The function key goes to whatever holds focus after Escape, as it would for
                    ' a user.
                    Dim foco = Focado(f)
                    Assert.NotNull(foco)
                    Dim msgs = Mensagens(Sub() Tecla(foco, k))
                    Assert.Equal("", f.Controls("ColaboradorNr").Text)
                    If k = Keys.F5 Then
                        nr = Consulta("Select Max(ContratoNr) From ContratoVenda Where ColaboradorNr=@p0", cl)
                        Assert.Equal({"Contrato gravado com o Nº.: " & nr.ToString}, msgs)
                    Else
                        Assert.Empty(msgs)
                    End If
                End Using
            Next
            ' Exactly one contract proves that the F3 pass saved nothing. 1225 proves that the row
            ' dropped with Escape added nothing to the goods.
            Assert.Equal(1, CInt(Consulta("Select Count(*) From ContratoVenda Where ColaboradorNr=@p0", cl)))
            Assert.Equal(1225D, CDec(Consulta("Select VMercadoria From ContratoVenda Where Serie=1 And ContratoNr=@p0", nr)))
        Finally
            If nr IsNot Nothing Then LimpaContrato(nr)
            LimpaCadastros(p)
        End Try
    End Sub

    <Fact>
    Sub ContratoEscNaListaDoCodigoVoltaACelula()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("CT")
        Produto(p & "A", 10D)
        Dim cl = Cliente(p & " Cliente")
        Dim uso = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", p & " Uso")
        Try
            Using f = AbreContrato(cl, uso)
                Dim g As DataGridView = f.Controls("FGrade"), lista As DataGridView = f.Controls("fgBrowse")
                ' The screen has its binding context before the list is filled, as under the program's start.
                Assert.NotNull(f.BindingContext)
                Assert.True(Celula(f, "FGrade", 2, "Codigo", p & "A"))
                g.CurrentCell = g("Codigo", 2)
                If Not g.IsCurrentCellInEditMode Then g.BeginEdit(True)
                g.EditingControl.Focus()
                ' F10 opens the products' list under the cell; Esc closes it and the cell is edited again.
                Tecla(g.EditingControl, Keys.F10)
                Assert.True(lista.Visible)
                Tecla(lista, Keys.Escape)
                ' The value already entered survives the list opening and closing, and focus
                ' returns to the editing control with the same text.
                Assert.Equal(p & "A", g("Codigo", 2).FormattedValue)
                Assert.Same(g.EditingControl, Focado(f))
                Assert.Equal(p & "A", g.EditingControl.Text)
            End Using
        Finally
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
        ' The plan grid names its day columns yyyyMMdd, so these texts select tomorrow's and the
        ' next day's columns.
        Dim d1 = Today.AddDays(1).ToString("yyyyMMdd"), d2 = Today.AddDays(2).ToString("yyyyMMdd")
        Try
            Using f = Abre(New AGE.PlanEntrega)
                Assert.True(Campo(f, "ContratoNr", nr.ToString))
                Dim g As DataGridView = f.Controls("FGrade")
                ' There is one row per contract product, the first product on row 0. The customer
                ' name comes from the contract.
                Assert.Equal(2, g.Rows.Count)
                Assert.Equal(p & " Cliente", f.Controls("Colaborador").Text)
                ' 30 of the first product tomorrow and 20 of the second the day after.
                Assert.True(Celula(f, "FGrade", 0, d1, "30"))
                Assert.True(Celula(f, "FGrade", 1, d2, "20"))
                ' The balance is 100 contracted minus 30 planned, which is 70.
                Assert.Equal(70D, CDec(g.Rows(0).Cells("Saldo").Value))
                ' PedidoNr -1 marks a plan row that has no order yet, as
                ' PlanoDeEntregaCriaOPedidoDoDia also expects.
                Assert.Equal(30D, CDec(Consulta("Select Qtde From ContratoVPlan Where Serie=1 And ContratoNr=@p0 And ProdutoNr=@p1 And PedidoNr=-1", nr, p1)))
                ' More than the balance is refused; a cleared day deletes its plan.
                Assert.False(Celula(f, "FGrade", 0, d2, "80"))
                ' Clearing the only planned day of the second product deletes its plan row, so the
                ' count below is 0.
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
    Sub PlanoDeEntregaCriaOPedidoDoDia()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("PP")
        Dim p1 = Produto(p & "A", 10D), p2 = Produto(p & "B", 4.5D)
        ' What the order's save reads: the company's and the customer's addresses (state XA), the operation's
        ' events, CFOP and ICMS of the use, the payment form and plan the contract carries.
        Dim mun = Consulta("Insert Into Municipio (Pais, UF, Municipio) Values (N'Brasil', 'XA', @p0); Select SCOPE_IDENTITY()", p)
        Dim ender = Consulta("Insert Into Endereco (CEP, Endereco, MunicipioNr) Values (1000000, @p0, @p1); Select SCOPE_IDENTITY()", p, mun)
        ' The company's address code is kept so the Finally block can put it back after PVenda 1
        ' is pointed at this test's address.
        Dim codLog = Consulta("Select CodLogc From PVenda Where PVendaNr=1")
        Dim cl = CInt(Consulta("Insert Into Colaborador (Colaborador, NomeCurto, Pessoa, CNPJCPF, CodLogc, ContribuinteICMS, CRTNr) Values (@p0, @p0, N'Jurídica', '11444777000161', @p1, 1, 3); Select SCOPE_IDENTITY()", p & " Cliente", ender))
        Consulta("Insert Into Cliente (ColaboradorNr) Values (@p0)", cl)
        Dim uso = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", p & " Uso")
        Dim forma = Consulta("Insert Into FormaPagto (FormaPagto) Values (@p0); Select SCOPE_IDENTITY()", p)
        Consulta("Update PVenda Set CodLogc=@p0, CRTRNr=3 Where PVendaNr=1;
                  Insert Into OperacaoEvento (PVendaNr, MovimentoNr, OperacaoNr, UsoNr, GeraFinanceiro) Values (1, 1, 1, @p1, 1);
                  Insert Into CFOP (MovimentoNr, CRTRNr, CRTANr, OperacaoNr, UsoNr, DestinoNr, FabricadoPor, Grupo, Codigo, DTICMS, DTIPI, DTPIS, DTCOFINS) Values (1, -1, -1, 1, @p1, 1, -1, 5, '102', 1, 1, 1, 1);
                  Insert Into ICMSUF (UFR, UFA, AICMSC, AICMSN) Values ('XA', 'XA', 18, 18)", ender, uso)
        ' plano is True only when plan '30' did not exist yet, so the cleanup deletes the plan
        ' only if this test added it.
        Dim plano = Consulta("Select Count(*) From PlanoPagto Where Plano='30'") = 0
        If plano Then Consulta("Insert Into PlanoPagto (Plano, Descricao) Values ('30', N'30 dias')")
        Dim nr = ContratoIniciado(cl, uso, p1, p2)
        ' The contract carries the payment plan and form that the generated order needs when it is
        ' saved.
        Consulta("Update ContratoVenda Set Plano='30', FormaPagtoNr=@p1 Where Serie=1 And ContratoNr=@p0", nr, forma)
        Dim d1 = Today.AddDays(1).ToString("yyyyMMdd"), d2 = Today.AddDays(2).ToString("yyyyMMdd")
        Dim pedido As Object = Nothing
        Try
            Using f = Abre(New AGE.PlanEntrega)
                Assert.True(Campo(f, "ContratoNr", nr.ToString))
                ' Two deliveries: 30 and 20 of the products tomorrow, 10 of the first the day after.
                Assert.True(Celula(f, "FGrade", 0, d1, "30"))
                Assert.True(Celula(f, "FGrade", 1, d1, "20"))
                Assert.True(Celula(f, "FGrade", 0, d2, "10"))
                ' The order of tomorrow's delivery, from its column.
                Dim g As DataGridView = f.Controls("FGrade")
                ' The current cell picks the day: the order is built from tomorrow's column only.
                g.CurrentCell = g(d1, 0)
                Dim msgs = Mensagens(Sub() Chama(f, "cmdCriarPedido_Click", f.Controls("cmdCriarPedido"), EventArgs.Empty))
                ' The generated order number is read from tomorrow's plan row, which the creation
                ' links to the order.
                pedido = Consulta("Select Max(PedidoNr) From ContratoVPlan Where Serie=1 And ContratoNr=@p0 And Dia=@p1", nr, Today.AddDays(1))
                ' The message shows serie 1 and the order number with no decimals.
                Assert.Equal({$"Pedido gerado com o nº 1-{CDec(pedido):0}"}, msgs)
                ' Tomorrow's order holds 30 of the first product and 20 of the second, in item
                ' order, which gives "30:20".
                Assert.Equal("30:20", Consulta("Select Group_Concat(Floor(Qtde) Order By Item Separator ':') From PedidoVItem Where Serie=1 And PedidoNr=@p0", pedido))
                Assert.Equal(Today.AddDays(1), CDate(Consulta("Select PrevisaoEntrega From PedidoVenda Where Serie=1 And PedidoNr=@p0", pedido)))
                ' The next day's plan is not touched by the creation and stays without an order.
                Assert.Equal(-1D, CDec(Consulta("Select PedidoNr From ContratoVPlan Where Serie=1 And ContratoNr=@p0 And Dia=@p1", nr, Today.AddDays(2))))
            End Using
        Finally
            ' Any PedidoVenda screen left open is closed before its rows are deleted.
            For Each frm In Application.OpenForms.OfType(Of AGE.PedidoVenda).ToList() : frm.Close() : Next
            ' pedido stays Nothing when the creation failed early, and it is DBNull when no plan
            ' row got an order.
            If pedido IsNot Nothing AndAlso Not IsDBNull(pedido) Then LimpaPedido(pedido)
            LimpaContrato(nr)
            Consulta("Update PVenda Set CodLogc=@p0 Where PVendaNr=1; Delete From CFOP Where UsoNr=@p1; Delete From OperacaoEvento Where UsoNr=@p1; Delete From ICMSUF Where UFR='XA';
                      Delete From FormaPagto Where FormaPagtoNr=@p2; Delete From Endereco Where CodLog=@p3; Delete From Municipio Where MunicipioNr=@p4", codLog, uso, forma, ender, mun)
            If plano Then Consulta("Delete From PlanoPagto Where Plano='30'")
            LimpaCadastros(p)
        End Try
    End Sub
    <Fact>
    Sub PedidoLotesIncluiRecusaExcessoEExclui()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("LT")
        Dim p1 = Produto(p & "A", 10D), p2 = Produto(p & "B", 4.5D), cl = Cliente(p & " Cliente")
        ' The item quantities are 100 of A and 40 of B.
        Dim nr = Pedido(cl, p1, 100D, p2, 40D)
        Try
            Using f = Abre(New AGE.PVLote)
                ' The screen starts on serie 1.
                Assert.Equal("1", f.Controls("Serie").Text)
                Assert.True(Campo(f, "PedidoNr", nr.ToString))
                Dim itens As DataGridView = f.Controls("fgItens"), lotes As DataGridView = f.Controls("FGrade")
                Assert.Equal(2, itens.Rows.Count)
                ' 60 of the first item from lot A, 40 from lot B.
                itens.CurrentCell = itens.Rows(0).Cells("Codigo")
                ' Each pair is a lot suffix and a quantity, inserted one after the other.
                For Each l In {({"A", "60"}), ({"B", "40"})}
                    f.Controls("nLote").Text = p & l(0) : f.Controls("Qtde").Text = l(1)
                    Assert.Empty(Mensagens(Sub() Chama(f, "cmdIns_Click", f.Controls("cmdIns"), EventArgs.Empty)))
                Next
                ' 60 + 40 = 100, exactly the item's quantity.
                Assert.Equal(100D, CDec(Consulta("Select Sum(Qtde) From PedidoLote Where Serie=1 And PedidoNr=@p0 And Item=1", nr)))
                Assert.Equal(p & "B", lotes.Rows(1).Cells("nLote").Value)
                ' One more unit would pass the item's quantity.
                f.Controls("nLote").Text = p & "C" : f.Controls("Qtde").Text = "1"
                ' 100 + 1 exceeds the item's 100, so the insert is refused and only the message
                ' appears.
                Assert.Equal({"Somatória de Lotes > Qtde do Item."}, Mensagens(Sub() Chama(f, "cmdIns_Click", f.Controls("cmdIns"), EventArgs.Empty)))
                ' Lot A deleted from the grid (Delete key, confirmed).
                lotes.CurrentCell = lotes.Rows(0).Cells("nLote")
                ' The Delete key asks for confirmation, and Yes removes lot A from the database.
                Assert.Equal({"Confirma exclusão do Lote?"}, Mensagens(Sub() Chama(f, "FGrade_KeyDown", lotes, New KeyEventArgs(Keys.Delete)), DialogResult.Yes))
                ' Only lot B is left for the order.
                Assert.Equal(p & "B", Consulta("Select nLote From PedidoLote Where Serie=1 And PedidoNr=@p0", nr))
            End Using
        Finally
            LimpaPedido(nr)
            LimpaCadastros(p)
        End Try
    End Sub
    <Fact>
    Sub RomaneioMontaDoisPedidosReordenaEFecha()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("RM")
        Dim carga = PedidosCarga(p), pv = carga.Pedidos
        Try
            Using f = Abre(New AGE.Romaneios)
                ' The load serie starts at 1 on this screen.
                Assert.Equal("1", Ctl(f, "RomaneioSerie").Text)
                Assert.True(Digita(f, "PVendaNr", "1"))
                ' The orders to ship of the company, of the use ticked.
                Dim usos As CheckedListBox = Ctl(f, "Uso")
                ' The list shows UsoNr as three digits, so use 7 is matched as "007". First throws
                ' if the test's use is not listed.
                usos.SetItemChecked(Enumerable.Range(0, usos.Items.Count).First(Function(i) CStr(CType(usos.Items(i), DataRowView)("UsoNr")) = CInt(carga.Uso).ToString("000")), True)
                Assert.Empty(Botao(f, "cmdPesquisar"))
                Dim g As DataGridView = Ctl(f, "FGrade")
                ' The search lists the two orders in number order.
                Assert.Equal({pv(0), pv(1)}, g.Rows.Cast(Of DataGridViewRow).Select(Function(r) CDec(r.Cells("PedidoNr").Value)))
                ' The first order is delivered after the second.
                g.CurrentCell = g.Rows(0).Cells("PedidoNr")
                ' cmdDesce moves the current order one stop down, so the second order becomes stop
                ' 1.
                Assert.Empty(Botao(f, "cmdDesce"))
                Assert.Equal(pv(1), CDec(g.Rows(0).Cells("PedidoNr").Value))
                ' The delivery date and the load's freight rate are required.
                Assert.Equal({"Necessário informar."}, Botao(f, "FecharCarga"))
                Assert.True(Digita(f, "Previsao", Today.ToString("dd/MM/yyyy")))
                Assert.Equal({"Necessário informar."}, Botao(f, "FecharCarga"))
                ' 2% of the goods (100 each order) shared by the orders.
                Assert.True(Digita(f, "aFreteR", "2"))
                ' 2% of 100 + 100 in goods gives 4,00.
                Assert.Equal("4,00", Ctl(f, "FreteCustoR").Text)
                Dim msgs = Botao(f, "FecharCarga")
                ' The new load number is read through the order, because closing the load links
                ' each order to it.
                Dim nr = Consulta("Select Romaneio From PedidoVenda Where Serie=1 And PedidoNr=@p0", pv(0))
                Assert.Equal({$"Gravado com a Série 1 e Número {nr}"}, msgs)
                Assert.Equal(nr.ToString, Ctl(f, "Romaneio").Text)
                ' Dots are turned into commas so the decimals compare the same however the
                ' database formats them. The weight is 10 + 10 from the two orders.
                Assert.Equal("20,0000:2,0000:4,00", Consulta("Select Concat(PesoBruto, ':', aFrete, ':', FreteCusto) From Romaneio Where Serie=1 And Romaneio=@p0", nr).ToString.Replace(".", ","))
                ' The orders' freight adds up to the load's 4.
                Assert.Equal(4D, CDec(Consulta("Select Sum(FreteCusto) From PedidoVenda Where Serie=1 And Romaneio=@p0", nr)))
                ' The order of stops set on the screen is saved: the second order is stop 1 and
                ' the first is stop 2.
                Assert.Equal(2, CInt(Consulta("Select RomaneioItem From PedidoVenda Where Serie=1 And PedidoNr=@p0", pv(0))))
                Assert.Equal(1, CInt(Consulta("Select RomaneioItem From PedidoVenda Where Serie=1 And PedidoNr=@p0 And Romaneio=@p1", pv(1), nr)))
                ' Its products at the location: 14 of the first, 5 of the second, none picked yet.
                Assert.Empty(Botao(f, "cmdProdutos"))
                ' 10 + 4 = 14 of A and 5 of B at the location, none picked.
                Assert.Equal({p & "A:14:0", p & "B:5:0"}, ProdutosCarga(f))
            End Using
        Finally
            LimpaCarga(p, pv)
        End Try
    End Sub
    <Fact>
    Sub RomaneioSeparaNoColetorLiberaEReabre()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("RC")
        Dim pv = PedidosCarga(p).Pedidos
        ' A load of the two orders, saved earlier.
        Dim nr = CargaGravada(pv)
        Try
            Using f = Abre(New AGE.Romaneios)
                Assert.True(Digita(f, "Romaneio", nr.ToString))
                Assert.Equal(2, CType(Ctl(f, "FGrade"), DataGridView).Rows.Count)
                ' Not picked yet: the release is refused.
                Assert.Equal({$"Necessário realizar separação de carga.{vbCr}{vbCr}Existe(m) 2 produto(s) onde a separação é diferente do planejado para embarque."}, Botao(f, "LiberaCarga"))
                Assert.Equal(0, CInt(Consulta("Select Liberado From Romaneio Where Serie=1 And Romaneio=@p0", nr)))
                ' The collector opens at the orders' location: the first product is counted in two scans, the second
                ' in one; an unknown code is not counted.
                Dim lidos As New List(Of String)
                ' SeparaCarga opens the collector modally. The filling runs through BeginInvoke,
                ' after the tick that found the collector.
                Dim msgs = ComJanela(Of AGE.RomaneioColetor)(Sub() Chama(Ctl(f, "SeparaCarga"), "ExecuteMetodo"),
                    Sub(d) d.BeginInvoke(Sub()
                                             lidos.Add(Ctl(d, "Local").Text)
                                             ' Each scan is code;lot;quantity with an empty lot. A
                                             ' is read as 10 + 4 = 14, the code X is unknown, and
                                             ' B is read as 5.
                                             For Each leitura In {p & "A;;10", p & "A;;4", p & "X;;1", p & "B;;5"}
                                                 Ctl(d, "Codigo").Text = leitura
                                                 OForm.Funcs.TextValidating(Ctl(d, "Codigo"), New CancelEventArgs)
                                             Next
                                             ' The collector's item counter and grid rows are
                                             ' recorded before MeClose. Closing it lets the modal
                                             ' call return.
                                             lidos.Add(Ctl(d, "ItemContagem").Text)
                                             lidos.Add(CType(Ctl(d, "dgdados"), DataGridView).Rows.Count.ToString)
                                             Chama(d, "MeClose", Ctl(d, "MeClose"))
                                         End Sub))
                Assert.Empty(msgs)
                Assert.Equal({p & " Doca", "4", "3"}, lidos)
                ' Three rows are saved, one per accepted scan, with 4 as the highest item number.
                Assert.Equal("3:4", Consulta("Select Concat(Count(*), ':', Max(Item)) From SepCarga Where Serie=1 And Romaneio=@p0", nr))
                ' Picked equals planned for both products, which is what the release needs.
                Assert.Equal({p & "A:14:14", p & "B:5:5"}, ProdutosCarga(f))
                ' Picked as planned: released, then reopened.
                Assert.Equal({$"Confirma liberação do Romaneio?{vbCr}{vbCr}Após liberação nenhuma edição poderá ser feita no Romaneio e Pedidos."}, Botao(f, "LiberaCarga", DialogResult.Yes))
                Assert.Equal(1, CInt(Consulta("Select Liberado From Romaneio Where Serie=1 And Romaneio=@p0", nr)))
                Assert.False(Ctl(f, "LiberaCarga").Enabled)
                ' Reopening also asks for confirmation and sets the flag back to 0.
                Assert.Equal({"Confirma reabertura do Romaneio?"}, Botao(f, "ReabreCarga", DialogResult.Yes))
                Assert.Equal(0, CInt(Consulta("Select Liberado From Romaneio Where Serie=1 And Romaneio=@p0", nr)))
            End Using
        Finally
            LimpaCarga(p, pv)
        End Try
    End Sub
    <Fact>
    Sub ColetorSeparaLeiturasComLote()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("RL")
        Dim pv = PedidosCarga(p).Pedidos
        Dim nr = CargaGravada(pv)
        Try
            Using f = Abre(New AGE.Romaneios)
                Assert.True(Digita(f, "Romaneio", nr.ToString))
                ' The first product scanned with its lot alone (code;lot) and its quantity typed after;
                ' the second with its lot and quantity (code;lot;qty).
                Dim lidos As New List(Of String)
                Dim msgs = ComJanela(Of AGE.RomaneioColetor)(Sub() Chama(Ctl(f, "SeparaCarga"), "ExecuteMetodo"),
                    Sub(d) d.BeginInvoke(Sub()
                                             Try
                                                 ' A scan of code;lot with no quantity saves nothing
                                                 ' yet, so the grid still shows 0 rows.
                                                 Ctl(d, "Codigo").Text = p & "A;" & p & "1"
                                                 OForm.Funcs.TextValidating(Ctl(d, "Codigo"), New CancelEventArgs)
                                                 lidos.Add(CType(Ctl(d, "dgdados"), DataGridView).Rows.Count.ToString)
                                                 ' A scan that waits for its quantity keeps the product found.
                                                 If Ctl(d, "ProdutoNr").Text <> "" Then
                                                     Ctl(d, "Qtde").Text = "14"
                                                     OForm.Funcs.TextValidating(Ctl(d, "Qtde"), New CancelEventArgs)
                                                 End If
                                                 ' The second product comes complete with code, lot
                                                 ' and quantity, which saves it straight away: 2
                                                 ' rows.
                                                 Ctl(d, "Codigo").Text = p & "B;" & p & "2;5"
                                                 OForm.Funcs.TextValidating(Ctl(d, "Codigo"), New CancelEventArgs)
                                                 lidos.Add(CType(Ctl(d, "dgdados"), DataGridView).Rows.Count.ToString)
                                             Catch ex As Exception
                                                 lidos.Add(ex.InnerException?.Message & ex.Message)
                                             Finally
                                                 ' The collector is closed even after a failure;
                                                 ' otherwise the modal SeparaCarga call, and with it
                                                 ' ComJanela, would never return.
                                                 Chama(d, "MeClose", Ctl(d, "MeClose"))
                                             End Try
                                         End Sub))
                Assert.Empty(msgs)
                Assert.Equal({"0", "2"}, lidos)
                ' Each lot keeps its quantity, in item order: 14 on lot 1 and 5 on lot 2.
                Assert.Equal($"{p}1:14|{p}2:5", Consulta("Select Group_Concat(Concat(nLote, ':', Floor(Qtde)) Order By Item Separator '|') From SepCarga Where Serie=1 And Romaneio=@p0", nr))
            End Using
        Finally
            LimpaCarga(p, pv)
        End Try
    End Sub
    <Fact>
    Sub RomaneioExportaAVisaoPeloBotaoExcel()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("RX")
        Dim pv = PedidosCarga(p).Pedidos
        Dim nr = CargaGravada(pv)
        Try
            Using f = Abre(New AGE.Romaneios)
                Assert.True(Digita(f, "Romaneio", nr.ToString))
                ' What lies under the middle of the Excel button is the button; its click writes the sheet of the
                ' orders' view, then of the products' view.
                Dim excel = Ctl(f, "cmdExcel")
                ' Hit-testing the button's center proves that no other control covers it.
                Assert.Same(excel, excel.Parent.GetChildAtPoint(New Drawing.Point(excel.Left + excel.Width \ 2, excel.Top + excel.Height \ 2)))
                ' Two sheets are expected: one from the orders' view and one after cmdProdutos
                ' switches to the products' view.
                Assert.Equal(2, Planilhas(Sub()
                                              Assert.Empty(Botao(f, "cmdExcel"))
                                              Assert.Empty(Botao(f, "cmdProdutos"))
                                              Assert.Empty(Botao(f, "cmdExcel"))
                                          End Sub).Count)
            End Using
        Finally
            LimpaCarga(p, pv)
        End Try
    End Sub
    <Fact>
    Sub EmbarqueDeRomaneioRecusaSemSaldoEBaixaOEstoque()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("EB")
        Dim carga = PedidosCarga(p), pv = carga.Pedidos, p1 = carga.P1, p2 = carga.P2, local = carga.Local
        ' The two orders invoiced, in a released load; 20 of the first product in stock at the location, 3 of the second.
        Dim nr = Consulta("Select IsNull(Max(Romaneio),0)+1000 From Romaneio Where Serie=1")
        ' The load is released, and both orders are invoiced: status 100, their whole number as
        ' document number, dated today. Stock with no lot holds 20 of A and 3 of B at the
        ' location.
        Consulta("Insert Into Romaneio (Serie, Romaneio, PVendaNr, PrevisaoEntrega, PesoBruto, Liberado) Values (1, @p0, 1, @p1, 20, 1);
                  Update PedidoVenda Set SerieRomaneio=1, Romaneio=@p0, RomaneioItem=Case When PedidoNr=@p2 Then 1 Else 2 End, ComprovanteStatus=100, ComprovanteNr=Floor(PedidoNr), ComprovanteDT=@p1 Where Serie=1 And PedidoNr In (@p2, @p3);
                  Insert Into Estoque (PVendaNr, Ano, ProdutoNr, LocalNr, nLote, EstoqueFisico, PrecoCusto) Values (1, 0, @p4, @p6, '', 20, 5), (1, 0, @p5, @p6, '', 3, 2)", nr, Today, pv(0), pv(1), p1, p2, local)
        Try
            Using f = Abre(New AGE.Embarque)
                ' The button-area handlers are called with Nothing as their event arguments.
                Dim embarcar = Sub() Chama(f, "cmdEmbarcar_ClickButtonArea", f.Controls("cmdEmbarcar"), Nothing)
                Dim validar = Sub() Chama(f, "cmdEstoque_ClickButtonArea", f.Controls("cmdEstoque"), Nothing)
                Assert.True(CampoRX(f, "PVendaNr", "1"))
                ' An order added after the stock check needs the stock checked again.
                For Each n In pv
                    Assert.True(CampoRX(f, "Serie", "1"))
                    Assert.True(CampoRX(f, "PedidoNr", n.ToString))
                    If n = pv(0) Then Assert.Empty(Mensagens(validar))
                Next
                f.Controls("DTEmbarque").Text = Today.ToString("dd/MM/yyyy")
                Assert.Equal({"Necessário validar estoque."}, Mensagens(embarcar))
                ' CancelInput clears the screen, which is then loaded through the load's serie and
                ' number instead.
                Chama(f, "CancelInput")
                Assert.True(CampoRX(f, "SerieRomaneio", "1"))
                Assert.True(CampoRX(f, "Romaneio", nr.ToString))
                Dim g As DataGridView = f.Controls("FGrade")
                Assert.Equal({pv(0), pv(1)}, g.Rows.Cast(Of DataGridViewRow).Select(Function(r) CDec(r.Cells("PedidoNr").Value)))
                ' The lots button opens PVLote on the order chosen, with its items.
                g.CurrentCell = g.Rows(1).Cells.Cast(Of DataGridViewCell).First(Function(c) c.Visible)
                Assert.Empty(Mensagens(Sub() Chama(f, "cmdLote_ClickButtonArea", f.Controls("cmdLote"), Nothing)))
                Dim lotes = Application.OpenForms.OfType(Of AGE.PVLote).Single()
                Assert.Equal(pv(1), CDec(lotes.Controls("PedidoNr").Text))
                ' The second order has one item, 4 of A.
                Assert.Equal(1, CType(lotes.Controls("fgItens"), DataGridView).Rows.Count)
                lotes.Close()
                ' Shipping needs the stock checked first.
                Assert.Equal({"Necessário validar estoque."}, Mensagens(embarcar))
                Assert.Empty(Mensagens(validar))
                Dim itens As DataGridView = f.Controls("GRItens")
                Dim linhas = Function() itens.Rows.Cast(Of DataGridViewRow).Select(Function(r) $"{r.Cells("Codigo").Value}:{CDec(r.Cells("Qtde").Value):0}:{CDec(r.Cells("Saldo").Value):0}").ToList()
                ' The balance is stock minus quantity: 20 − 14 = 6 for A and 3 − 5 = −2 for B.
                Assert.Equal({p & "A:14:6", p & "B:5:-2"}, linhas())
                ' Two short of the second product: refused, nothing moved.
                f.Controls("DTEmbarque").Text = Today.ToString("dd/MM/yyyy")
                ' The shortfall of B refuses the whole shipping, and B's stock stays at 3.
                Assert.Equal({"Um ou mais produtos não têm saldo suficiente em estoque para ser embarcado!"}, Mensagens(embarcar))
                Assert.Equal(3D, CDec(Consulta("Select EstoqueFisico From Estoque Where ProdutoNr=@p0", p2)))
                ' With the stock made up, checked again and shipped.
                Consulta("Update Estoque Set EstoqueFisico=5 Where ProdutoNr=@p0", p2)
                Assert.Empty(Mensagens(validar))
                Assert.Equal({p & "A:14:6", p & "B:5:0"}, linhas())
                Assert.Empty(Mensagens(embarcar))
                ' The shipped orders leave the grid.
                Assert.Equal(0, g.Rows.Count)
                Dim oc = Consulta("Select OcorrenciaNr From MVEstoqueItem Where ProdutoNr=@p0", p1)
                ' One movement of operation 7 takes out −14 of A and −5 of B.
                Assert.Equal("7:-14:-5", Consulta("Select Concat(MV.OperacaoNr, ':', Floor((Select Sum(Qtde) From MVEstoqueItem Where OcorrenciaNr=@p0 And ProdutoNr=@p1)), ':', Floor((Select Sum(Qtde) From MVEstoqueItem Where OcorrenciaNr=@p0 And ProdutoNr=@p2))) From MVEstoque MV Where MV.OcorrenciaNr=@p0", oc, p1, p2))
                ' The stock left is 20 − 14 = 6 of A and 5 − 5 = 0 of B.
                Assert.Equal(6D, CDec(Consulta("Select EstoqueFisico From Estoque Where ProdutoNr=@p0", p1)))
                Assert.Equal(0D, CDec(Consulta("Select EstoqueFisico From Estoque Where ProdutoNr=@p0", p2)))
                ' Both orders get today's shipping date and an OEmbarque value, and the load gets
                ' the same date.
                Assert.Equal(2, CInt(Consulta("Select Count(*) From PedidoVenda Where Serie=1 And PedidoNr In (@p0, @p1) And DTEmbarque=@p2 And OEmbarque Is Not Null", pv(0), pv(1), Today)))
                Assert.Equal(Today, CDate(Consulta("Select DTEmbarque From Romaneio Where Serie=1 And Romaneio=@p0", nr)))
            End Using
        Finally
            ' Movement headers are found through their items, so they are deleted before the
            ' items.
            Consulta("Delete From MVEstoque Where OcorrenciaNr In (Select OcorrenciaNr From MVEstoqueItem Where ProdutoNr In (@p0, @p1));
                      Delete From MVEstoqueItem Where ProdutoNr In (@p0, @p1); Delete From Estoque Where ProdutoNr In (@p0, @p1)", p1, p2)
            LimpaCarga(p, pv)
        End Try
    End Sub
    <Fact>
    Sub ReservaDeLotesRecusaFaltaGravaERemove()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("RS")
        Dim p1 = Produto(p & "A", 10D), p2 = Produto(p & "B", 4.5D), cl = Cliente(p & " Cliente")
        Dim local = Consulta("Insert Into EstoqueLocal (Local) Values (@p0); Select SCOPE_IDENTITY()", p & " Doca")
        Dim nr = Pedido(cl, p1, 10D, p2, 5D)
        ' Lots in stock at the items' location: 6 of lot 1 (the earliest expiry) and 10 of lot 2 of the first
        ' product, 3 of lot 3 of the second.
        Consulta("Update PedidoVItem Set LocalNr=@p0 Where Serie=1 And PedidoNr=@p1;
                  Insert Into Estoque (PVendaNr, Ano, ProdutoNr, LocalNr, nLote, EstoqueFisico, PrecoCusto, dVal) Values
                  (1, 0, @p2, @p0, @p4, 6, 5, @p6), (1, 0, @p2, @p0, @p5, 10, 5, @p7), (1, 0, @p3, @p0, @p8, 3, 2, @p7)",
                 local, nr, p1, p2, p & "1", p & "2", Today.AddDays(30), Today.AddDays(60), p & "3")
        Try
            Using g As New AGE.GestaoVendas
                Dim dados = PedidosNaGestao(g, cl)
                Assert.Equal(nr, CDec(dados.Rows(0).Cells("PedidoNr").Value))
                ' The reservation acts on the selected order row.
                dados.Rows(0).Selected = True
                Assert.True(Ctl(g, "cmdReserva").Visible)
                Dim reserva = Function() Application.OpenForms.OfType(Of AGE.ReservaEstoque).FirstOrDefault()
                ' Each lot row reads as "item:lot:reserved", with the item shown to two decimals.
                Dim lotes = Function() CType(Ctl(reserva(), "dgItemLotes"), DataGridView).Rows.Cast(Of DataGridViewRow).Select(Function(r) $"{CDec(r.Cells("Item").Value):0.00}:{r.Cells("nLote").Value}:{CDec(r.Cells("Reserva").Value):0}").ToList()
                ' The lots are taken by expiry: 6 of lot 1 and 4 of lot 2; the second product is 2 short, so the
                ' reservation is refused.
                Assert.Empty(Mensagens(Sub() Chama(g, "ReservaPedido", Ctl(g, "cmdReserva"))))
                ' A's 10 are taken from the lot that expires first (30 days): 6, then 4 from the
                ' 60-day lot. B wants 5 but lot 3 holds 3.
                Assert.Equal({$"1,01:{p}1:6", $"1,02:{p}2:4", $"2,01:{p}3:3"}, lotes())
                ' Saving with a shortfall is refused, and no reservation row is written.
                Assert.Equal({"Reserva Insuficiente"}, Mensagens(Sub() Chama(reserva(), "UPDateForm", True)))
                Assert.Equal(0, CInt(Consulta("Select Count(*) From PedidoReserva Where Serie=1 And PedidoNr=@p0", nr)))
                ' The screen is closed so that the next ReservaPedido opens a fresh one.
                Chama(reserva(), "MeClose", Ctl(reserva(), "MeClose"))
                ' With 5 of lot 3 the order is reserved: its lots, the stock held and the order marked.
                Consulta("Update Estoque Set EstoqueFisico=5 Where ProdutoNr=@p0", p2)
                Assert.Empty(Mensagens(Sub() Chama(g, "ReservaPedido", Ctl(g, "cmdReserva"))))
                Assert.Empty(Mensagens(Sub() Chama(reserva(), "UPDateForm", True)))
                ' A successful save closes the reservation screen.
                Assert.Null(reserva())
                ' The reserved quantities per lot are 6, 4 and 5.
                Assert.Equal("6:4:5", Consulta("Select Concat(Sum(Case When nLote=@p1 Then Floor(Qtde) End), ':', Sum(Case When nLote=@p2 Then Floor(Qtde) End), ':', Sum(Case When nLote=@p3 Then Floor(Qtde) End)) From PedidoReserva Where Serie=1 And PedidoNr=@p0", nr, p & "1", p & "2", p & "3"))
                ' Each reserved lot is also written as one of the order's lots: 3 rows.
                Assert.Equal(3, CInt(Consulta("Select Count(*) From PedidoLote Where Serie=1 And PedidoNr=@p0", nr)))
                ' 10 of A + 5 of B = 15 held in stock.
                Assert.Equal(15D, CDec(Consulta("Select Sum(EstoqueReservado) From Estoque Where ProdutoNr In (@p0, @p1)", p1, p2)))
                Assert.Equal(1, CInt(Consulta("Select Reservado From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr)))
                ' Opened again, the reservation is shown and removed.
                Assert.Empty(Mensagens(Sub() Chama(g, "ReservaPedido", Ctl(g, "cmdReserva"))))
                Assert.Equal({$"1,01:{p}1:6", $"1,02:{p}2:4", $"2,01:{p}3:5"}, lotes())
                ' Removal asks for confirmation. Yes deletes the rows, releases the stock and
                ' clears the order's flag.
                Assert.Equal({"Confirma a remoção da Reserva?"}, Mensagens(Sub() Chama(reserva(), "DeleteForm"), DialogResult.Yes))
                Assert.Equal(0, CInt(Consulta("Select Count(*) From PedidoReserva Where Serie=1 And PedidoNr=@p0", nr)))
                Assert.Equal(0D, CDec(Consulta("Select Sum(EstoqueReservado) From Estoque Where ProdutoNr In (@p0, @p1)", p1, p2)))
                Assert.Equal(0, CInt(Consulta("Select Reservado From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr)))
            End Using
        Finally
            LimpaReserva(p, nr, p1, p2)
        End Try
    End Sub
    <Fact>
    Sub ReservaSemLoteGravaERemovePeloExcluir()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("RN")
        Dim p1 = Produto(p & "A", 10D), p2 = Produto(p & "B", 4.5D), cl = Cliente(p & " Cliente")
        Dim local = Consulta("Insert Into EstoqueLocal (Local) Values (@p0); Select SCOPE_IDENTITY()", p & " Doca")
        Dim nr = Pedido(cl, p1, 10D, p2, 5D)
        ' Stock without lot at the items' location: 12 of the first product, 5 of the second.
        Consulta("Update PedidoVItem Set LocalNr=@p0 Where Serie=1 And PedidoNr=@p1;
                  Insert Into Estoque (PVendaNr, Ano, ProdutoNr, LocalNr, nLote, EstoqueFisico, PrecoCusto) Values (1, 0, @p2, @p0, '', 12, 5), (1, 0, @p3, @p0, '', 5, 2)",
                 local, nr, p1, p2)
        Try
            Using g As New AGE.GestaoVendas
                Dim dados = PedidosNaGestao(g, cl)
                dados.Rows(0).Selected = True
                Dim reserva = Function() Application.OpenForms.OfType(Of AGE.ReservaEstoque).FirstOrDefault()
                ' The screen's buttons are the toolbar's, as its caption says.
                Dim botao = Function(nome As String) Mensagens(Sub()
                                                                   Chama(reserva(), "OnActivated", EventArgs.Empty)
                                                                   Chama(Ctl(MainWindow(), nome), "ExecuteMetodo")
                                                               End Sub, DialogResult.Yes)
                Assert.Empty(Mensagens(Sub() Chama(g, "ReservaPedido", Ctl(g, "cmdReserva"))))
                Assert.Equal(" Reserva de Estoque    (Gravar grava a reserva, Excluir remove a reserva gravada)", Ctl(reserva(), "Caption").Text)
                ' The toolbar's Inclui saves the reservation, which closes the screen.
                Assert.Empty(botao("Inclui"))
                Assert.Null(reserva())
                ' 10 + 5 = 15 held, and no order lots are written when the stock has no lot.
                Assert.Equal(15D, CDec(Consulta("Select Sum(EstoqueReservado) From Estoque Where ProdutoNr In (@p0, @p1)", p1, p2)))
                Assert.Equal(0, CInt(Consulta("Select Count(*) From PedidoLote Where Serie=1 And PedidoNr=@p0", nr)))
                ' Opened again, the reservation is removed; while the second product's stock shows nothing held, the
                ' removal is refused with its message.
                Assert.Empty(Mensagens(Sub() Chama(g, "ReservaPedido", Ctl(g, "cmdReserva"))))
                ' With B showing nothing held, the removal fails after confirmation, and the next
                ' step checks for its message.
                Consulta("Update Estoque Set EstoqueReservado=0 Where ProdutoNr=@p0", p2)
                Assert.Equal({"Confirma a remoção da Reserva?", "Não foi possível atualizar Estoque"}, botao("Exclui"))
                ' B's held 5 is put back, so the second removal succeeds.
                Consulta("Update Estoque Set EstoqueReservado=5 Where ProdutoNr=@p0", p2)
                Assert.Equal({"Confirma a remoção da Reserva?"}, botao("Exclui"))
                Assert.Null(reserva())
                Assert.Equal(0, CInt(Consulta("Select Count(*) From PedidoReserva Where Serie=1 And PedidoNr=@p0", nr)))
                Assert.Equal(0D, CDec(Consulta("Select Sum(EstoqueReservado) From Estoque Where ProdutoNr In (@p0, @p1)", p1, p2)))
                Assert.Equal(0, CInt(Consulta("Select Reservado From PedidoVenda Where Serie=1 And PedidoNr=@p0", nr)))
            End Using
        Finally
            LimpaReserva(p, nr, p1, p2)
        End Try
    End Sub

    ' Contract reopened, load's orders, shipping's stock movement.
    <Fact>
    Sub ContratoReabertoMostraAPrevisaoDeTermino()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("CP")
        ' Use 1 is passed directly, so no use needs to be created or removed.
        Dim nr = ContratoIniciado(Cliente(p & " Cliente"), 1, Produto(p & "A", 10D), Produto(p & "B", 4.5D))
        Try
            Using f = Abre(New AGE.ContratoVenda)
                ' The number typed and Tab, as the user opens it: the emission date loaded on the way is no new one.
                Dim contrato = f.Controls("ContratoNr")
                contrato.Focus()
                contrato.Text = nr.ToString
                Assert.Empty(Mensagens(Sub() Tecla(contrato, Keys.Tab)))
                ' TerminoP shows the date stored by ContratoIniciado, 60 days ahead.
                Assert.Equal(Today.AddDays(60).ToString("dd/MM/yyyy"), f.Controls("TerminoP").Text)
            End Using
        Finally
            LimpaContrato(nr)
            LimpaCadastros(p)
        End Try
    End Sub

    <Fact>
    Sub RomaneioAbreOPedidoNoDuploCliqueEIncluiOPedidoNoFimDaCarga()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("RD")
        Dim carga = PedidosCarga(p)
        ' A third order of the use; the use's sale events and the items' prices, which Pedido de Venda reads.
        Dim pv = carga.Pedidos.Append(Pedido(Cliente(p & " Cliente C"), carga.P1, 2D)).ToArray
        ' The third order gets the load's use. The three orders' items get the price fields the
        ' order screen reads, and the use gets an operation event, which the Finally block
        ' removes.
        Consulta("Update PedidoVenda Set UsoNr=@p0 Where Serie=1 And PedidoNr=@p1;
                  Update PedidoVItem Set PrecoVendido=PrecoVenda, ADesconto=0, ADescontoNC=0, EmbFator=1, QtdeEmb=Qtde, vfFrete=0, vfSeguro=0, vfAcrescimos=0 Where Serie=1 And PedidoNr In (@p1, @p2, @p3);
                  Insert Into OperacaoEvento (PVendaNr, MovimentoNr, OperacaoNr, UsoNr) Values (1, 1, 1, @p0)", carga.Uso, pv(2), pv(0), pv(1))
        Try
            ' nr is declared outside the first Using so the second screen can load the same load.
            Dim nr As Object
            Using f = Abre(New AGE.Romaneios)
                Assert.True(Digita(f, "PVendaNr", "1"))
                Dim usos As CheckedListBox = Ctl(f, "Uso")
                usos.SetItemChecked(Enumerable.Range(0, usos.Items.Count).First(Function(i) CStr(CType(usos.Items(i), DataRowView)("UsoNr")) = CInt(carga.Uso).ToString("000")), True)
                Assert.Empty(Botao(f, "cmdPesquisar"))
                ' The first order of the search, double clicked, opens in Pedido de Venda.
                Dim g As MeGrid.Grid = Ctl(f, "FGrade")
                g.CurrentCell = g.Rows(0).Cells("PedidoNr")
                ' The double click is raised on the first row's current cell.
                Assert.Empty(Mensagens(Sub() Chama(g, "OnCellDoubleClick", New DataGridViewCellEventArgs(g.CurrentCell.ColumnIndex, 0))))
                ' Exactly one order screen must open, showing the first order.
                Dim pedido = Application.OpenForms.OfType(Of AGE.PedidoVenda).Single()
                Assert.Equal(pv(0), CDec(pedido.Controls("PedidoNr").Text))
                pedido.Close()
                ' Left out of the load (Delete), the load closed with the other two.
                g.CurrentCell = g.Rows(0).Cells("PedidoNr")
                ' Delete with Yes removes the first order from the load on the screen.
                Assert.Equal({"Confirma remoção do Pedido?"}, Mensagens(Sub() Tecla(g, Keys.Delete), DialogResult.Yes))
                Assert.True(Digita(f, "Previsao", Today.ToString("dd/MM/yyyy")))
                Assert.True(Digita(f, "aFreteR", "2"))
                ' Closing keeps the second and third orders; its messages are not checked here.
                Botao(f, "FecharCarga")
                ' The load number is read through the second order, which stayed on the load.
                nr = Consulta("Select Romaneio From PedidoVenda Where Serie=1 And PedidoNr=@p0", pv(1))
            End Using
            ' Reopened, the first order included is the load's third stop.
            Using f = Abre(New AGE.Romaneios)
                Assert.True(Digita(f, "Romaneio", nr.ToString))
                Assert.Equal({"Pedido inserido com sucesso."}, NaEdicao("dkConfirma", "PedidoNr", pv(0).ToString, Sub() Chama(Ctl(f, "PedidoAvulso"), "ExecuteMetodo")))
            End Using
            ' Ordered by stop, then number: the second, the third, and the first order added at
            ' the end.
            Assert.Equal($"{pv(1)} {pv(2)} {pv(0)}", Consulta("Select Group_Concat(PedidoNr + 0 Order By RomaneioItem, PedidoNr Separator ' ') From PedidoVenda Where Serie=1 And Romaneio=@p0", nr))
        Finally
            Consulta("Delete From OperacaoEvento Where UsoNr=@p0", carga.Uso)
            LimpaCarga(p, pv)
        End Try
    End Sub

    ''' <summary>Incluir pedido of the load: the number typed into the dialog's field and left, then its Incluir; the messages.</summary>
    Private Function IncluiPedido(f As Form, numero As String) As List(Of String)
        ' passo counts only the ticks that found the dialog visible.
        Dim passo = 0
        Using t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   Dim d = Application.OpenForms.OfType(Of AGE.EditControl).FirstOrDefault(Function(x) x.Visible)
                                   If d Is Nothing Then Return
                                   passo += 1
                                   ' Tick 1 types the number, tick 2 confirms, and any later tick
                                   ' closes the dialog, so the modal call returns.
                                   If passo = 1 Then
                                       Digita(d, "PedidoNr", numero)
                                   ElseIf passo = 2 Then
                                       Chama(d, "ExecuteCall", Ctl(d, "dkConfirma"))
                                   Else
                                       d.Close()
                                   End If
                               End Sub
            t.Start()
            ' Returning inside Using disposes the timer once Mensagens has returned.
            Return Mensagens(Sub() Chama(Ctl(f, "PedidoAvulso"), "ExecuteMetodo"), DialogResult.Yes)
        End Using
    End Function

    <Fact>
    Sub RomaneioIncluiPedidoDeSaldoEPedidoInteiroPeloNumero()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("RS")
        Dim carga = PedidosCarga(p)
        ' An order outside the load and its balance order (the number's .01).
        Dim inteiro = Pedido(Cliente(p & " Cliente C"), carga.P1, 2D), saldo = inteiro + 0.01D
        ' A fresh order for customer D is renumbered to the balance number in both the header and
        ' the items. The Pedido call runs as an argument, before the update.
        Consulta("Update PedidoVenda Set PedidoNr=@p1 Where Serie=1 And PedidoNr=@p0; Update PedidoVItem Set PedidoNr=@p1 Where Serie=1 And PedidoNr=@p0", Pedido(Cliente(p & " Cliente D"), carga.P1, 1D), saldo)
        ' The two outside orders are in pv only for cleanup; CargaGravada attaches only the first
        ' two.
        Dim pv = carga.Pedidos.Concat({inteiro, saldo}).ToArray, nr = CargaGravada(pv)
        Try
            Using f = Abre(New AGE.Romaneios)
                Assert.True(Digita(f, "Romaneio", nr.ToString))
                ' The balance order typed with its decimals (4,01), then the whole one.
                For Each n In {saldo, inteiro}
                    ' pt-BR with "0.##" turns 3000.01 into "3000,01" and 3000 into "3000". The
                    ' balance order is added first.
                    Assert.Equal({"Pedido inserido com sucesso."}, IncluiPedido(f, n.ToString("0.##", New Globalization.CultureInfo("pt-BR"))))
                Next
            End Using
            ' The balance order gets the earlier stop, then the whole order.
            Assert.Equal("saldo inteiro", Consulta("Select Group_Concat(Case When PedidoNr=@p1 Then 'inteiro' Else 'saldo' End Order By RomaneioItem Separator ' ') From PedidoVenda Where Serie=1 And Romaneio=@p0 And PedidoNr In (@p1, @p2)", nr, inteiro, saldo))
        Finally
            LimpaCarga(p, pv)
        End Try
    End Sub

    <Fact>
    Sub RomaneioRemoveOPrimeiroPedidoDaCargaGravadaEFecha()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("RR")
        Dim pv = PedidosCarga(p).Pedidos
        ' The second order has 40 of goods and a freight of 2; the first has a freight of 3.
        Consulta("Update PedidoVenda Set VMercadoria=40, FreteCusto=2 Where Serie=1 And PedidoNr=@p0; Update PedidoVenda Set FreteCusto=3 Where Serie=1 And PedidoNr=@p1", pv(1), pv(0))
        Dim nr = CargaGravada(pv)
        Try
            Using f = Abre(New AGE.Romaneios)
                Assert.True(Digita(f, "Romaneio", nr.ToString))
                Dim g As MeGrid.Grid = Ctl(f, "FGrade")
                ' Row 0 holds the first order, the one removed.
                g.CurrentCell = g.Rows(0).Cells("PedidoNr")
                Assert.Equal({"Confirma remoção do Pedido?"}, Mensagens(Sub() Tecla(g, Keys.Delete), DialogResult.Yes))
                ' The second order is left and shown, the totals are its own and the removal is kept.
                Assert.Equal({pv(1)}, g.Rows.Cast(Of DataGridViewRow).Select(Function(r) CDec(r.Cells("PedidoNr").Value)))
                ' The goods total is now the second order's 40 alone.
                Assert.Equal("40,00", Ctl(f, "xMercadoria").Text)
                Assert.Equal(40D, CDec(CType(Ctl(f, "dgHeader"), DataGridView).Rows(0).Cells("VMercadoria").Value))
                ' The removal is saved right away: the first order no longer has a load.
                Assert.Equal(DBNull.Value, Consulta("Select Romaneio From PedidoVenda Where Serie=1 And PedidoNr=@p0", pv(0)))
                ' The footer's freight is the second order's cost alone.
                Assert.Equal({"2,00", "2,00"}, {Ctl(f, "FreteCustoR").Text, Ctl(f, "FreteTotal").Text})
                ' The load's rate applies to what is left; the screen closes.
                Assert.True(Digita(f, "aFreteR", "2"))
                ' 2% of 40 gives 0,80.
                Assert.Equal("0,80", Ctl(f, "FreteCustoR").Text)
                f.Close()
            End Using
        Finally
            LimpaCarga(p, pv)
        End Try
    End Sub

    <Fact>
    Sub RomaneioPesquisaSoOsPedidosDoUsoMarcadoNaLista()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("RU")
        Dim carga = PedidosCarga(p)
        ' A third order, of another use.
        Dim pv = carga.Pedidos.Append(Pedido(Cliente(p & " Cliente C"), carga.P1, 2D)).ToArray
        ' The third order's use is created inline, so it is named with the prefix and cleaned up
        ' with it.
        Consulta("Update PedidoVenda Set UsoNr=@p0 Where Serie=1 And PedidoNr=@p1", Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", p & " Brinde"), pv(2))
        ' The first order has no delivery forecast.
        Consulta("Update PedidoVenda Set PrevisaoEntrega=Null Where Serie=1 And PedidoNr=@p0", pv(0))
        Try
            Using f = Abre(New AGE.Romaneios)
                Assert.True(Digita(f, "PVendaNr", "1"))
                Dim usos As CheckedListBox = Ctl(f, "Uso"), g As DataGridView = Ctl(f, "FGrade")
                ' The user clicks the use in the list, which ticks or unticks it, then searches.
                Dim achados = Function(nomes As String())
                                  For Each nome In nomes
                                      ' The click lands 5 pixels inside the item's rectangle, and
                                      ' each click toggles the item's tick.
                                      Dim r = usos.GetItemRectangle(usos.FindStringExact(nome)), e As New MouseEventArgs(MouseButtons.Left, 1, r.X + 5, r.Y + 5, 0)
                                      Chama(usos, "OnMouseDown", e) : Chama(usos, "OnMouseUp", e)
                                  Next
                                  Assert.Empty(Botao(f, "cmdPesquisar"))
                                  Return g.Rows.Cast(Of DataGridViewRow).Select(Function(x) CDec(x.Cells("PedidoNr").Value)).ToArray
                              End Function
                ' Ticking Uso finds both of its orders, including the first one with no forecast.
                Assert.Equal({pv(0), pv(1)}, achados({p & " Uso"}))
                ' Clicking Uso again unticks it and Brinde is ticked, so only the third order is
                ' found.
                Assert.Equal({pv(2)}, achados({p & " Uso", p & " Brinde"}))
            End Using
        Finally
            LimpaCarga(p, pv)
        End Try
    End Sub

    <Fact>
    Sub EmbarqueMovimentaOEstoqueQueFaltaAoEmbarque()
        Assert.True(Login("admin", "admin"))
        Dim p = Unico("EM")
        Dim carga = PedidosCarga(p), pv = carga.Pedidos, p1 = carga.P1, p2 = carga.P2, local = carga.Local
        ' A released load of the two orders, invoiced; 20 of the first product in stock, 3 of the second (5 sold).
        Dim nr = Consulta("Select IsNull(Max(Romaneio),0)+1000 From Romaneio Where Serie=1")
        ' The load is released and invoiced. The stock holds 20 of A and 3 of B, and the load
        ' needs 14 of A and 5 of B.
        Consulta("Insert Into Romaneio (Serie, Romaneio, PVendaNr, PrevisaoEntrega, PesoBruto, Liberado) Values (1, @p0, 1, @p1, 20, 1);
                  Update PedidoVenda Set SerieRomaneio=1, Romaneio=@p0, RomaneioItem=Case When PedidoNr=@p2 Then 1 Else 2 End, ComprovanteStatus=100, ComprovanteNr=Floor(PedidoNr), ComprovanteDT=@p1 Where Serie=1 And PedidoNr In (@p2, @p3);
                  Insert Into Estoque (PVendaNr, Ano, ProdutoNr, LocalNr, nLote, EstoqueFisico, PrecoCusto) Values (1, 0, @p4, @p6, '', 20, 5), (1, 0, @p5, @p6, '', 3, 2)", nr, Today, pv(0), pv(1), p1, p2, local)
        Try
            Using f = Abre(New AGE.Embarque), mv As New AGE.MVEstoque
                Assert.True(CampoRX(f, "PVendaNr", "1"))
                Assert.True(CampoRX(f, "SerieRomaneio", "1"))
                Assert.True(CampoRX(f, "Romaneio", nr.ToString))
                ' The stock check comes first, so the missing quantity of B is known before the
                ' entry.
                Assert.Empty(Mensagens(Sub() Chama(f, "cmdEstoque_ClickButtonArea", f.Controls("cmdEstoque"), Nothing)))
                ' A stock entry at the location, its items opened, takes the two missing.
                mv.Show(MainWindow())
                ' The entry's company, 'Entrada Manual' operation, location and day are typed and
                ' activated one after the other; their messages are ignored.
                For Each c In {("PVendaNr", "1"), ("OperacaoNr", Consulta("Select OperacaoNr From OperacaoCVP Where MovimentoNr=-1 And Operacao='Entrada Manual'").ToString), ("LocalNr", local.ToString), ("Dia", Today.ToString("dd/MM/yyyy"))}
                    mv.Controls(c.Item1).Text = c.Item2
                    Mensagens(Sub() OForm.Funcs.VDActiveControl(mv.Controls(c.Item1)))
                Next
                ' ShowItens must report success, so the entry's items are open before shipping
                ' uses them.
                Assert.True(Chama(mv, "ShowItens", mv.Controls("cmdItens")))
                ' cmdEstoqueMV brings the 2 missing units of B in through the entry: stock goes
                ' from 3 to 5.
                Assert.Empty(Mensagens(Sub() Chama(f, "cmdEstoqueMV_ClickButtonArea", f.Controls("cmdEstoqueMV"), Nothing)))
                Assert.Equal(5D, CDec(Consulta("Select EstoqueFisico From Estoque Where ProdutoNr=@p0", p2)))
                Dim itens As DataGridView = f.Controls("GRItens")
                ' B's balance becomes 5 − 5 = 0.
                Assert.Equal(0D, CDec(itens.Rows.Cast(Of DataGridViewRow).Single(Function(r) CInt(r.Cells("ProdutoNr").Value) = p2).Cells("Saldo").Value))
            End Using
        Finally
            ' Movement headers are found through their items, so they are deleted before the
            ' items, then the stock rows.
            Consulta("Delete From MVEstoque Where OcorrenciaNr In (Select OcorrenciaNr From MVEstoqueItem Where ProdutoNr In (@p0, @p1));
                      Delete From MVEstoqueItem Where ProdutoNr In (@p0, @p1); Delete From Estoque Where ProdutoNr In (@p0, @p1)", p1, p2)
            LimpaCarga(p, pv)
        End Try
    End Sub
End Class
