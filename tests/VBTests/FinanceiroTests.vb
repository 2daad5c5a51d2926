Imports System.ComponentModel

''' <summary>
''' The finance screens through their own handlers: receivables (Receber) and their settlement
''' (CRBaixa), payables (Pagar, CPBaixa), manual bank movements (BancoLanc), their reconciliation
''' (Conciliacao) and closed bank periods (FechBancario), each test with registers of its own,
''' removed at its end.
''' </summary>
Public Class FinanceiroTests
    Private Class Cadastro
        Public Conta, Colaborador, CDC, Forma As Integer
        Public Plano, Marca As String
    End Class

    ''' <summary>A bank account of company 1 (its receiving account), a customer, a 30/60 plan, a cost centre and a payment method.</summary>
    Private Function NovoCadastro() As Cadastro
        Dim c As New Cadastro With {.Marca = Guid.NewGuid.ToString("N").Substring(0, 8)}
        c.Plano = "P" & c.Marca
        Consulta("If Not Exists(Select 1 From Banco Where BancoNr=341) Insert Into Banco (BancoNr, Banco) Values (341, 'Banco Itaú')")
        c.Conta = CInt(Consulta("Insert Into BancoConta (BancoNr, PVendaNr, AgenciaNr, ContaBancaria, ContaDV, Cedente, CNPJCedente, Carteira, NossoNumA, Saldo, Vinculado, Emitidos, Credito, PrazoJurosMulta, JuroDia, Multa, Descontopg, DiasLimite, OperacaoTR)
            Values (341, 1, '1234', @p0, '0', 'Empresa Modelo Ltda', '12345678000195', '109', 1, 0, 0, 0, 0, 1, 0.0333, 2, 0, 0, 3); Select SCOPE_IDENTITY()", c.Marca.Substring(0, 6)))
        Consulta("Update PVenda Set BancoContaNr=@p0 Where PVendaNr=1", c.Conta)
        c.Colaborador = CInt(Consulta("Insert Into Colaborador (Colaborador, Pessoa, CNPJCPF, EMailC) Values (@p0, 'Jurídica', '11222333000181', 'cliente@example.com'); Select SCOPE_IDENTITY()", "Cliente " & c.Marca))
        Consulta("Insert Into PlanoPagto (Plano, Descricao, Ocorrencias, Qtde, Unidade, ParcelaP, UnidadePP, Juros, Skip, FDS) Values (@p0, '30 e 60 dias', 2, 30, 'D', 30, 'D', 0, 0, 0)", c.Plano)
        c.CDC = CInt(Consulta("Insert Into CDC (CDC, DSCDC) Values (@p0, 'Comercial'); Select SCOPE_IDENTITY()", c.Marca))
        c.Forma = CInt(Consulta("Insert Into FormaPagto (FormaPagto, ExigeDoc) Values (@p0, 0); Select SCOPE_IDENTITY()", "Boleto " & c.Marca))
        Return c
    End Function

    Private Sub Remove(c As Cadastro)
        Consulta("Delete From BancoMV Where BancoContaNr=@p0; Delete From BancoConciliacao Where BancoContaNr=@p0", c.Conta)
        Consulta("Delete From RCTitulos Where ReceberNr In (Select ReceberNr From Receber Where ColaboradorNr=@p0); Delete From Receber Where ColaboradorNr=@p0", c.Colaborador)
        Consulta("Delete From BancoConta Where BancoContaNr=@p0; Delete From Colaborador Where ColaboradorNr=@p1; Delete From PlanoPagto Where Plano=@p2", c.Conta, c.Colaborador, c.Plano)
        Consulta("Delete From PGTitulos Where PagarNr In (Select PagarNr From Pagar Where ColaboradorNr=@p0); Delete From Pagar Where ColaboradorNr=@p0", c.Colaborador)
        Consulta("Delete From CDC Where CDCNr=@p0; Delete From FormaPagto Where FormaPagtoNr=@p1", c.CDC, c.Forma)
        Consulta("Delete From FeriadoItem Where CalendarioNr In (Select CalendarioNr From Feriado Where Calendario=@p0); Delete From Feriado Where Calendario=@p0", c.Marca)
        Consulta("Update PVenda Set CalendarioNr=Null Where PVendaNr=1")
    End Sub

    ''' <summary>Types a value into a field and leaves it, as the user does (the field's lookup runs).</summary>
    Private Function Digita(f As Form, campo As String, valor As String) As List(Of String)
        Dim c = f.Controls.Find(campo, True)(0)
        Return Mensagens(Sub()
                             c.Focus()
                             c.Text = valor
                             c.Parent.SelectNextControl(c, True, True, False, True)
                         End Sub)
    End Function

    ''' <summary>Runs acao while a timer presses the dialog's button (its handler metodo), then
    ''' closes the dialog (handler fecha, on its control) when the button left it open.</summary>
    Private Function NoDialogo(nome As String, botao As String, metodo As String, fecha As String, acao As Action) As List(Of String)
        Dim feito As Boolean = False
        Using t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   Dim d = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = nome AndAlso x.Visible)
                                   If d Is Nothing Then Return
                                   Dim aperta = Sub(m As String, c As String) If m.EndsWith("_Click") Then Chama(d, m, d.Controls(c), EventArgs.Empty) Else Chama(d, m, d.Controls(c))
                                   If feito Then aperta(fecha.Split(":"c)(0), fecha.Split(":"c)(1)) Else feito = True : aperta(metodo, botao)
                               End Sub
            t.Start()
            Return Mensagens(acao, DialogResult.Yes)
        End Using
    End Function

    ''' <summary>Runs acao while a timer, in the EditControl dialog it opens, fills a field, leaves it
    ''' for the button (as a click does) and presses the button (ExecuteCall).</summary>
    Private Function NaEdicao(botao As String, campo As String, valor As String, acao As Action) As List(Of String)
        Dim passo = 0
        Using t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   Dim d = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = "EditControl" AndAlso x.Visible)
                                   If d Is Nothing Then Return
                                   passo += 1
                                   If passo = 1 Then
                                       If campo <> "" Then d.Controls(campo).Text = valor
                                       d.Controls(botao).Focus()
                                   ElseIf passo = 2 Then
                                       Chama(d, "ExecuteCall", d.Controls(botao))
                                   Else
                                       d.Close()
                                   End If
                               End Sub
            t.Start()
            Return Mensagens(acao, DialogResult.Yes)
        End Using
    End Function

    Private Function NaBaixaCR(f As Form) As List(Of String)
        Return NoDialogo("CRBaixa", "cmdBaixar", "cmdBaixar_Click", "lbClose_Click:lbClose", Sub() Chama(f, "cmdBaixarS_Click", f.Controls("cmdBaixarS"), EventArgs.Empty))
    End Function

    ''' <summary>Enters a receivable of 1000 in two installments, the first due dtPrimeira; returns its number.</summary>
    Private Function NovoReceber(f As Form, c As Cadastro, documento As String, emissao As Date, dtPrimeira As Date) As Integer
        Digita(f, "PVendaNr", "1")
        Digita(f, "ColaboradorNr", c.Colaborador)
        Digita(f, "ComprovanteTP", "2")
        Digita(f, "ComprovanteSerie", "T")
        Digita(f, "ComprovanteNr", documento)
        Digita(f, "ComprovanteDT", emissao.ToString("dd/MM/yyyy"))
        Digita(f, "ComprovanteVl", "1000,00")
        Digita(f, "Referencia", "Venda " & documento)
        Digita(f, "Plano", c.Plano)
        Digita(f, "DTPrimeira", dtPrimeira.ToString("dd/MM/yyyy"))
        Digita(f, "CDCNr", c.CDC)
        Digita(f, "FormaPagtoNr", c.Forma)
        Chama(f, "cmdGerar_Click", f.Controls("cmdGerar"), EventArgs.Empty)
        Dim msgs = Mensagens(Sub() Chama(f, "UPDateForm"))
        Dim nr = CInt(Consulta("Select ReceberNr From Receber Where ComprovanteNr=@p0", documento))
        Assert.Equal({"Conta a Receber Nº.: " & nr}, msgs)
        Return nr
    End Function

    Private Function Titulo(nr As Integer, parcela As Integer, coluna As String) As Object
        Return Consulta($"Select {coluna} From RCTitulos Where ReceberNr=@p0 And Parcela=@p1", nr, parcela)
    End Function

    ''' <summary>Loads a receivable by its number and makes installment parcela the current row.</summary>
    Private Sub Seleciona(f As Form, nr As Integer, parcela As Integer)
        Assert.Empty(Digita(f, "ReceberNr", nr))
        Dim g = CType(f.Controls("FGrade"), DataGridView)
        g.CurrentCell = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Index > 0 AndAlso Val(r.Cells("Parcela").FormattedValue) = parcela).Cells("Parcela")
    End Sub

    <Fact>
    Sub ReceberLancaParcelasEBaixaUmaNoBanco()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Using f As New AGE.Receber
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Dim nr = NovoReceber(f, c, c.Marca, Today.AddDays(-10), Today)
                Assert.Equal(2, CInt(Consulta("Select Count(*) From RCTitulos Where ReceberNr=@p0", nr)))
                Assert.Equal(500D, CDec(Titulo(nr, 1, "Valor")))
                Assert.Equal(Today, CDate(Titulo(nr, 1, "Vencimento")))
                Assert.Equal(Today.AddDays(30), CDate(Titulo(nr, 2, "Vencimento")))
                Assert.Equal(c.Conta, CInt(Titulo(nr, 2, "BancoContaNr")))
                Assert.Equal(2D, CDec(Titulo(nr, 2, "Multa")))

                Seleciona(f, nr, 1)
                Assert.True(f.Controls("cmdBaixarS").Enabled)
                Assert.Equal({"Confirma a baixa?"}, NaBaixaCR(f))
                Assert.Equal(Today, CDate(Titulo(nr, 1, "RecebidoEm")))
                Assert.Equal(500D, CDec(Titulo(nr, 1, "ValorRecebido")))
                Dim op = Titulo(nr, 1, "OPBancariaNr")
                Assert.Equal(500D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=@p0 And BancoContaNr=@p1", op, c.Conta)))
                Assert.Equal(500D, CDec(Consulta("Select Vinculado From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.True(IsDBNull(Titulo(nr, 2, "RecebidoEm")))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    <Fact>
    Sub ReceberRecusaBaixaEmPeriodoFechado()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Using f As New AGE.Receber
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Dim nr = NovoReceber(f, c, c.Marca, Today.AddDays(-40), Today.AddDays(-30))
                Consulta("Insert Into BancoConciliacao (BancoContaNr, Dia, Saldo) Values (@p0, @p1, 0)", c.Conta, Today.AddDays(-1))
                Seleciona(f, nr, 1)
                Assert.Equal({"Confirma a baixa?", "Período fechado! Não são permitidos novos lançamentos com data inferior ou igual a " & Today.AddDays(-1).ToString("dd/MM/yyyy")},
                             NaBaixaCR(f))
                Assert.True(IsDBNull(Titulo(nr, 1, "RecebidoEm")))
                Assert.Equal(0, CInt(Consulta("Select Count(*) From BancoMV Where BancoContaNr=@p0", c.Conta)))
                Seleciona(f, nr, 2)
                Assert.Equal({"Confirma a baixa?"}, NaBaixaCR(f))
                Assert.Equal(Today, CDate(Titulo(nr, 2, "RecebidoEm")))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    Private Function Parcela(nr As Integer, p As Integer, coluna As String) As Object
        Return Consulta($"Select {coluna} From PGTitulos Where PagarNr=@p0 And Parcela=@p1", nr, p)
    End Function

    <Fact>
    Sub PagarLancaParcelasForaDoFeriadoEPagaUma()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Dim cal = CInt(Consulta("Insert Into Feriado (Calendario) Values (@p0); Select SCOPE_IDENTITY()", c.Marca))
            Consulta("Insert Into FeriadoItem (CalendarioNr, Dia, Feriado) Values (@p0, @p1, 'Feriado')", cal, Today.AddDays(-1))
            Consulta("Update PVenda Set CalendarioNr=@p0 Where PVendaNr=1", cal)
            Using f As New AGE.Pagar
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Digita(f, "PVendaNr", "1")
                Digita(f, "ColaboradorNr", c.Colaborador)
                Digita(f, "ComprovanteTP", "2")
                Digita(f, "ComprovanteSerie", "T")
                Digita(f, "ComprovanteNr", c.Marca)
                Digita(f, "ComprovanteDT", Today.AddDays(-31).ToString("dd/MM/yyyy"))
                Digita(f, "ComprovanteVl", "1000,00")
                Digita(f, "Referencia", "Compra " & c.Marca)
                Digita(f, "Plano", c.Plano)
                ' The plan puts the first due date 30 days after the issue, on yesterday's holiday: it moves to today.
                Assert.Equal(Today.ToString("ddMMyyyy"), f.Controls("DTPrimeira").Text.Replace("/", ""))
                Digita(f, "CDCNr", c.CDC)
                Digita(f, "FormaPagtoNr", c.Forma)
                Chama(f, "cmdGerar_Click", f.Controls("cmdGerar"), EventArgs.Empty)
                Dim msgs = Mensagens(Sub() Chama(f, "UPDateForm"))
                Dim nr = CInt(Consulta("Select PagarNr From Pagar Where ComprovanteNr=@p0", c.Marca))
                Assert.Equal({"Conta a Pagar Nº.: " & nr}, msgs)
                Assert.Equal(500D, CDec(Parcela(nr, 2, "Valor")))
                Assert.Equal(Today.AddDays(30), CDate(Parcela(nr, 2, "Vencimento")))

                Digita(f, "PagarNr", nr)
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                g.CurrentCell = g.Rows(1).Cells("Parcela")
                Assert.True(f.Controls("cmdBaixarS").Enabled)
                Assert.Equal({"Confirma a baixa?"}, NoDialogo("CPBaixa", "Baixar", "BaixarLancamento", "MeClose:MeClose", Sub() Chama(f, "cmdBaixarS_Click", f.Controls("cmdBaixarS"), EventArgs.Empty)))
                Assert.Equal(Today, CDate(Parcela(nr, 1, "RecebidoEm")))
                Assert.Equal(500D, CDec(Parcela(nr, 1, "ValorRecebido")))
                Assert.Equal(-500D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=@p0", Parcela(nr, 1, "OPBancariaNr"))))
                Assert.Equal(500D, CDec(Consulta("Select Emitidos From BancoConta Where BancoContaNr=@p0", c.Conta)))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>Fills BancoLanc up to the operation: account 341/conta of company 1, cost centre, operation.</summary>
    Private Sub Operacao(f As Form, c As Cadastro, conta As String, operacaoTP As Integer)
        Digita(f, "BancoNr", "341")
        Digita(f, "ContaBancaria", conta)
        Digita(f, "PVendaNr", "1")
        Digita(f, "CDCNr", c.CDC)
        Digita(f, "OperacaoTP", operacaoTP)
    End Sub

    <Fact>
    Sub BancoLancTransfereEntreContasComTarifa()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim destino = CInt(Consulta("Insert Into BancoConta (BancoNr, PVendaNr, ContaBancaria, Saldo, Vinculado, Emitidos, OperacaoTR) Values (341, 1, @p0, 0, 0, 0, 3); Select SCOPE_IDENTITY()", "D" & c.Marca.Substring(0, 6)))
        Try
            Using f As New AGE.BancoLanc
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Operacao(f, c, c.Marca.Substring(0, 6), 6)
                Assert.Equal("Transferência", f.Controls("Operacao").Text)
                Assert.False(f.Controls("BancoNr").Enabled)
                Assert.True(f.Controls("BancoNrcp").Enabled)
                Assert.False(f.Controls("FormaPagtoNr").Enabled)
                Digita(f, "Lancamento", Today.ToString("dd/MM/yyyy"))
                Digita(f, "Valor", "300,00")
                CType(f.Controls("Compensada"), CheckBox).Checked = True
                Digita(f, "BancoNrcp", "341")
                Digita(f, "ContaBancariacp", "D" & c.Marca.Substring(0, 6))
                Digita(f, "Tarifa", "4,50")
                Digita(f, "Historico", "Transferência " & c.Marca)
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal("", f.Controls("BancoNr").Text)

                Dim saida = Consulta("Select OPBancariaNr From BancoMV Where BancoContaNr=@p0 And OperacaoTP=6", c.Conta)
                Assert.Equal(-300D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=@p0", saida)))
                Assert.Equal(300D, CDec(Consulta("Select Valor From BancoMV Where BancoContaNr=@p0 And OPOrigem=@p1 And BancoContaNrcp=@p2", destino, saida, c.Conta)))
                Assert.Equal(-4.5D, CDec(Consulta("Select Valor From BancoMV Where BancoContaNr=@p0 And OperacaoTP=3", c.Conta)))
                Assert.Equal(-304.5D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(300D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", destino)))
            End Using
        Finally
            Consulta("Delete From BancoMV Where BancoContaNr=@p0; Delete From BancoConta Where BancoContaNr=@p0", destino)
            Remove(c)
        End Try
    End Sub

    <Fact>
    Sub BancoLancRecusaDataFuturaEPeriodoFechado()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Using f As New AGE.BancoLanc
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Operacao(f, c, c.Marca.Substring(0, 6), 1)
                Assert.False(f.Controls("BancoNrcp").Enabled)
                Assert.Equal({"Data de Lançamento não deve ser maior do que Hoje."}, Digita(f, "Lancamento", Today.AddDays(1).ToString("dd/MM/yyyy")))
                Consulta("Insert Into BancoConciliacao (BancoContaNr, Dia, Saldo) Values (@p0, @p1, 0)", c.Conta, Today.AddDays(-1))
                Digita(f, "Lancamento", Today.AddDays(-2).ToString("dd/MM/yyyy"))
                Digita(f, "Valor", "100,00")
                CType(f.Controls("Compensada"), CheckBox).Checked = True
                Digita(f, "FormaPagtoNr", c.Forma)
                Assert.Equal({"Período fechado! Não são permitidos novos lançamentos com data inferior ou igual a " & Today.AddDays(-1).ToString("dd/MM/yyyy"), "Não foi possível gravar Lançamento."},
                             Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal(0, CInt(Consulta("Select Count(*) From BancoMV Where BancoContaNr=@p0", c.Conta)))

                Digita(f, "Lancamento", Today.ToString("dd/MM/yyyy"))
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal(100D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(c.Forma, CInt(Consulta("Select FormaPagtoNr From BancoMV Where BancoContaNr=@p0 And OperacaoTP=1", c.Conta)))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    <Fact>
    Sub FechBancarioListaEReabrePeriodo()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Using f As New AGE.FechBancario
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Digita(f, "BancoNr", "341")
                Assert.Equal({"Nenhum período fechado para este Banco/Conta."}, Digita(f, "ContaBancaria", c.Marca.Substring(0, 6)))
                Consulta("Insert Into BancoConciliacao (BancoContaNr, Dia, Saldo, UserCad) Values (@p0, @p1, 10, 1), (@p0, @p2, 20, 1)", c.Conta, Today.AddDays(-20), Today.AddDays(-10))
                Digita(f, "ContaBancaria", "")
                Assert.Empty(Digita(f, "ContaBancaria", c.Marca.Substring(0, 6)))
                Dim g = CType(f.Controls("dgdados"), DataGridView)
                Assert.Equal(2, g.Rows.Count)
                Assert.Equal(Today.AddDays(-10), CDate(g.Rows(1).Cells("Dia").Value))
                Assert.Equal({"Confirma a a liberação do Perído?"}, Mensagens(Sub() Chama(f, "RemoveRow", g.Rows(1)), DialogResult.Yes))
                Assert.Equal(1, g.Rows.Count)
                Assert.Equal(Today.AddDays(-20), CDate(Consulta("Select Max(Dia) From BancoConciliacao Where BancoContaNr=@p0", c.Conta)))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    <Fact>
    Sub ConciliacaoCompensaLancamentoEFechaPeriodo()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim conta = c.Marca.Substring(0, 6)
        Try
            Using f As New AGE.BancoLanc
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Operacao(f, c, conta, 1)
                Digita(f, "Lancamento", Today.AddDays(-1).ToString("dd/MM/yyyy"))
                Digita(f, "Valor", "100,00")
                Digita(f, "FormaPagtoNr", c.Forma)
                Assert.Equal({"Confirma lançamento não compensado?"}, Mensagens(Sub() Chama(f, "UPDateForm"), DialogResult.Yes))
            End Using
            Assert.Equal(100D, CDec(Consulta("Select Vinculado From BancoConta Where BancoContaNr=@p0", c.Conta)))

            Using f As New AGE.Conciliacao
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Dim d = f.Controls("Dialog")
                Digita(f, "BancoNr", "341")
                Digita(f, "ContaBancaria", conta)
                Assert.Equal("100,00", d.Controls("Vinculado").Text)
                Digita(f, "Ate", Today.ToString("dd/MM/yyyy"))
                Dim pesquisa = Sub() Chama(f, "GetPesquisa", d.Controls("cmdPesquisar"))
                Assert.Empty(Mensagens(pesquisa))
                Dim g = CType(f.Controls.Find("FGrade", True)(0), DataGridView)
                Assert.Equal(1, g.Rows.Count)
                Assert.Equal(100D, CDec(g.Rows(0).Cells("SaldoVinc").Value))

                g.Rows(0).Selected = True
                Dim b = f.Controls("Result").Controls("Botoeira")
                Assert.Empty(NaEdicao("cmdCompensar", "", "", Sub() Chama(f, "ShowCompensar", b.Controls("Compensar"))))
                Assert.Equal(100D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(0D, CDec(Consulta("Select Vinculado From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(2, g.Rows.Count)
                Assert.Equal(100D, CDec(g.Rows(1).Cells("SaldoDia").Value))
                Assert.Equal(0D, CDec(g.Rows(1).Cells("SaldoVinc").Value))

                Dim fecha = Function() Mensagens(Sub() Chama(f, "ClosePeriod", b.Controls("Fechar")), DialogResult.Yes)
                Dim msgs = fecha()
                Assert.Equal(2, msgs.Count)
                Assert.Equal("Período fechado com sucesso.", msgs(1))
                Assert.Equal(100D, CDec(Consulta("Select Saldo From BancoConciliacao Where BancoContaNr=@p0 And Dia=@p1", c.Conta, Today)))
                Assert.Equal("Já existe um fechamento com data igual ou inferior a data de fechamento informada.", fecha()(1))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    <Fact>
    Sub ConciliacaoEstornaCompensacaoERecalculaSaldo()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim conta = c.Marca.Substring(0, 6)
        Try
            Using f As New AGE.BancoLanc
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Operacao(f, c, conta, 2)
                Digita(f, "Lancamento", Today.AddDays(-2).ToString("dd/MM/yyyy"))
                Digita(f, "Valor", "40,00")
                Digita(f, "FormaPagtoNr", c.Forma)
                Assert.Equal({"Confirma lançamento não compensado?"}, Mensagens(Sub() Chama(f, "UPDateForm"), DialogResult.Yes))
            End Using
            Assert.Equal(40D, CDec(Consulta("Select Emitidos From BancoConta Where BancoContaNr=@p0", c.Conta)))

            Using f As New AGE.Conciliacao
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Dim d = f.Controls("Dialog")
                Dim b = f.Controls("Result").Controls("Botoeira")
                Digita(f, "BancoNr", "341")
                Digita(f, "ContaBancaria", conta)
                Digita(f, "Ate", Today.ToString("dd/MM/yyyy"))
                Assert.Empty(Mensagens(Sub() Chama(f, "GetPesquisa", d.Controls("cmdPesquisar"))))
                Dim g = CType(f.Controls.Find("FGrade", True)(0), DataGridView)
                g.Rows(0).Selected = True
                Assert.Empty(NaEdicao("cmdCompensar", "DiaCorrente", Today.AddDays(-1).ToString("dd/MM/yyyy"), Sub() Chama(f, "ShowCompensar", b.Controls("Compensar"))))
                Assert.Equal(-40D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(0D, CDec(Consulta("Select Emitidos From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(2, g.Rows.Count)

                ' The original points to its clearing entry, which is the one to reverse.
                g.ClearSelection()
                g.Rows(0).Selected = True
                Dim clearing = g.Rows(1).Cells("OPBancariaNr").Value
                Assert.Equal({$"Necessário estornar operação de Compensação ({clearing})."}, Mensagens(Sub() Chama(f, "ShowEstornar", b.Controls("Estornar"))))
                g.ClearSelection()
                g.Rows(1).Selected = True
                Assert.Equal({$"Data de estorno maior do que data de compensação.{vbCr}{vbCr}Confirma o Estorno da Operação Bancária?"},
                             NaEdicao("cmdEstornar", "Motivo", "Cheque devolvido", Sub() Chama(f, "ShowEstornar", b.Controls("Estornar"))))
                Assert.Equal(0D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(3, g.Rows.Count)
                Assert.Equal(40D, CDec(g.Rows(2).Cells("Valor").Value))

                ' The balance recalculated from the movements is the one the operations kept.
                Consulta("Update BancoConta Set Saldo=999, Emitidos=999, Vinculado=999 Where BancoContaNr=@p0", c.Conta)
                Assert.Equal({"Confirma recálculo do Saldo?"}, Mensagens(Sub() Chama(f, "ShowSaldo", b.Controls("Saldo")), DialogResult.Yes))
                Assert.Equal(0D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(0D, CDec(Consulta("Select Emitidos From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(0D, CDec(Consulta("Select Vinculado From BancoConta Where BancoContaNr=@p0", c.Conta)))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub
End Class
