Imports System.ComponentModel

''' <summary>
''' The finance screens through their own handlers: receivables (Receber) and their settlement
''' (CRBaixa), payables (Pagar, CPBaixa) and their desk (Pagadoria), manual bank movements (BancoLanc), their reconciliation
''' (Conciliacao) and closed bank periods (FechBancario), each test with registers of its own,
''' removed at its end.
''' </summary>
Public Class FinanceiroTests
    ''' <summary>
    ''' Holds the ids of the registers NovoCadastro creates, so Remove can delete them. Marca is
    ''' eight hex characters of a new Guid that keeps names unique; its first six characters are the
    ''' account number. Empresa keeps company 1's earlier values of ColunasEmpresa for restoring.
    ''' </summary>
    Private Class Cadastro
        Public Conta, Colaborador, CDC, Forma As Integer
        Public Plano, Marca As String
        Public Empresa As New Dictionary(Of String, Object)
    End Class

    ''' <summary>The columns of company 1 the tests set, restored at the end.</summary>
    Private Shared ReadOnly ColunasEmpresa As String() = {"BancoContaNr", "CalendarioNr", "SMTP", "PortaSMTP", "Email", "SMTPAutent", "SMTPTLS"}

    ''' <summary>A bank account of company 1 (its receiving account), a customer, a 30/60 plan, a cost centre and a payment method.</summary>
    Private Function NovoCadastro() As Cadastro
        ' Each call makes its own registers named after Marca, so tests never share a customer,
        ' account or plan, and Remove deletes only what this call made.
        Dim c As New Cadastro With {.Marca = Guid.NewGuid.ToString("N").Substring(0, 8)}
        c.Plano = "P" & c.Marca
        ' Saves company 1's current values of every column in ColunasEmpresa before any test
        ' changes them. Remove writes them back, including nulls, in the same loop.
        For Each col In ColunasEmpresa : c.Empresa(col) = Consulta($"Select {col} From PVenda Where PVendaNr=1") : Next
        ' Bank 341 is created only when missing and is never deleted, because other accounts may
        ' use it.
        Consulta("If Not Exists(Select 1 From Banco Where BancoNr=341) Insert Into Banco (BancoNr, Banco) Values (341, 'Banco Itaú')")
        ' Creates the test's account with Multa 2, JuroDia 0,0333 and PrazoJurosMulta 1. The
        ' late-receipt tests compute their fine and interest from these figures, and NossoNumA 1
        ' starts its boleto numbering.
        c.Conta = CInt(Consulta("Insert Into BancoConta (BancoNr, PVendaNr, AgenciaNr, ContaBancaria, ContaDV, Cedente, CNPJCedente, Carteira, NossoNumA, Saldo, Vinculado, Emitidos, Credito, PrazoJurosMulta, JuroDia, Multa, Descontopg, DiasLimite, OperacaoTR)
            Values (341, 1, '1234', @p0, '0', 'Empresa Modelo Ltda', '12345678000195', '109', 1, 0, 0, 0, 0, 1, 0.0333, 2, 0, 0, 3); Select SCOPE_IDENTITY()", c.Marca.Substring(0, 6)))
        ' Makes the new account company 1's receiving account, so installments of receivables
        ' entered for company 1 take it as their BancoContaNr.
        Consulta("Update PVenda Set BancoContaNr=@p0 Where PVendaNr=1", c.Conta)
        c.Colaborador = CInt(Consulta("Insert Into Colaborador (Colaborador, Pessoa, CNPJCPF, EMailC) Values (@p0, 'Jurídica', '11222333000181', 'cliente@example.com'); Select SCOPE_IDENTITY()", "Cliente " & c.Marca))
        ' A plan of two occurrences 30 days apart whose first installment falls 30 days on. With
        ' no interest, the 1000 of a receivable splits into two installments of 500.
        Consulta("Insert Into PlanoPagto (Plano, Descricao, Ocorrencias, Qtde, Unidade, ParcelaP, UnidadePP, Juros, Skip, FDS) Values (@p0, '30 e 60 dias', 2, 30, 'D', 30, 'D', 0, 0, 0)", c.Plano)
        c.CDC = CInt(Consulta("Insert Into CDC (CDC, DSCDC) Values (@p0, 'Comercial'); Select SCOPE_IDENTITY()", c.Marca))
        ' ExigeDoc 0 lets the settlements go through without a document number for this payment
        ' method.
        c.Forma = CInt(Consulta("Insert Into FormaPagto (FormaPagto, ExigeDoc) Values (@p0, 0); Select SCOPE_IDENTITY()", "Boleto " & c.Marca))
        Return c
    End Function

    Private Sub Remove(c As Cadastro)
        ' Restores company 1 first, so the account deleted below is no longer its receiving
        ' account.
        For Each col In ColunasEmpresa : Consulta($"Update PVenda Set {col}=@p0 Where PVendaNr=1", c.Empresa(col)) : Next
        ' Movements and closed periods of the account go before the account itself.
        Consulta("Delete From BancoMV Where BancoContaNr=@p0; Delete From BancoConciliacao Where BancoContaNr=@p0", c.Conta)
        ' Every receivable of the customer, agreements included, is removed with its installments,
        ' so no test deletes its receivables one by one.
        Consulta("Delete From RCTitulos Where ReceberNr In (Select ReceberNr From Receber Where ColaboradorNr=@p0); Delete From Receber Where ColaboradorNr=@p0", c.Colaborador)
        Consulta("Delete From BancoConta Where BancoContaNr=@p0; Delete From Colaborador Where ColaboradorNr=@p1; Delete From PlanoPagto Where Plano=@p2", c.Conta, c.Colaborador, c.Plano)
        ' Payables are removed the same way by supplier, which also takes the Pagavel records and
        ' the agreements made from them.
        Consulta("Delete From PGTitulos Where PagarNr In (Select PagarNr From Pagar Where ColaboradorNr=@p0); Delete From Pagar Where ColaboradorNr=@p0", c.Colaborador)
        Consulta("Delete From CDC Where CDCNr=@p0; Delete From FormaPagto Where FormaPagtoNr=@p1", c.CDC, c.Forma)
        ' Removes the holiday calendar named after Marca, which only
        ' PagarLancaParcelasForaDoFeriadoEPagaUma creates. Its items go first.
        Consulta("Delete From FeriadoItem Where CalendarioNr In (Select CalendarioNr From Feriado Where Calendario=@p0); Delete From Feriado Where Calendario=@p0", c.Marca)
    End Sub

    ''' <summary>Types a value into a field and leaves it, as the user does (the field's lookup runs).</summary>
    Private Function Digita(f As Form, campo As String, valor As String) As List(Of String)
        ' Finds the field anywhere in the form's control tree; it fails with an index error when
        ' no control has that name.
        Dim c = f.Controls.Find(campo, True)(0)
        Return Mensagens(Sub()
                             c.Focus()
                             c.Text = valor
                             ' Moves focus forward to the next tab stop, wrapping at the end, as
                             ' Tab does. The field's leave and validation handlers run there, and
                             ' any message boxes they show are returned.
                             c.Parent.SelectNextControl(c, True, True, False, True)
                         End Sub)
    End Function

    ''' <summary>Runs acao while a timer presses the dialog's button (its handler metodo), then
    ''' closes the dialog (handler fecha, on its control) when the button left it open.</summary>
    Private Function NoDialogo(nome As String, botao As String, metodo As String, fecha As String, acao As Action) As List(Of String)
        ' feito records that the button was already pressed, so a later tick that still finds the
        ' dialog visible closes it instead of pressing again.
        Dim feito As Boolean = False
        Using t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   ' Only a visible form named nome counts. Ticks before the
                                   ' dialog opens, or after it closes, do nothing.
                                   Dim d = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = nome AndAlso x.Visible)
                                   If d Is Nothing Then Return
                                   ' Handlers named like *_Click take the control and
                                   ' EventArgs.Empty. The others, such as BaixarLancamento and
                                   ' MeClose, take only the control.
                                   Dim aperta = Sub(m As String, c As String) If m.EndsWith("_Click") Then Chama(d, m, d.Controls(c), EventArgs.Empty) Else Chama(d, m, d.Controls(c))
                                   ' fecha holds "handler:control", for example
                                   ' "lbClose_Click:lbClose", split on the colon into the method
                                   ' and the control it gets.
                                   If feito Then aperta(fecha.Split(":"c)(0), fecha.Split(":"c)(1)) Else feito = True : aperta(metodo, botao)
                               End Sub
            t.Start()
            ' The action opens the dialog modally, and this call returns only when the dialog is
            ' gone. Meanwhile the timer's ticks run on the modal loop, and every message box gets
            ' Yes.
            Return Mensagens(acao, DialogResult.Yes)
        End Using
    End Function

    Private Function NaBaixaCR(f As Form) As List(Of String)
        ' Presses CRBaixa's Baixar once and, when the dialog stays open, closes it through
        ' lbClose. The returned list holds the messages of both the Receber screen and the dialog.
        Return NoDialogo("CRBaixa", "cmdBaixar", "cmdBaixar_Click", "lbClose_Click:lbClose", Sub() Chama(f, "cmdBaixarS_Click", f.Controls("cmdBaixarS"), EventArgs.Empty))
    End Function

    ''' <summary>Enters a receivable of 1000 in two installments, the first due dtPrimeira; returns its number.</summary>
    Private Function NovoReceber(f As Form, c As Cadastro, documento As String, emissao As Date, dtPrimeira As Date) As Integer
        ' Each field is typed and left in screen order, so every field's lookup sees the fields
        ' before it already filled.
        Digita(f, "PVendaNr", "1")
        Digita(f, "ColaboradorNr", c.Colaborador)
        Digita(f, "ComprovanteTP", "2")
        Digita(f, "ComprovanteSerie", "T")
        Digita(f, "ComprovanteNr", documento)
        ' Dates and amounts are typed in the dd/MM/yyyy and comma-decimal form the screens expect.
        Digita(f, "ComprovanteDT", emissao.ToString("dd/MM/yyyy"))
        Digita(f, "ComprovanteVl", "1000,00")
        Digita(f, "Referencia", "Venda " & documento)
        Digita(f, "Plano", c.Plano)
        Digita(f, "DTPrimeira", dtPrimeira.ToString("dd/MM/yyyy"))
        Digita(f, "CDCNr", c.CDC)
        Digita(f, "FormaPagtoNr", c.Forma)
        ' Gerar builds the installments from the plan and the first due date; only UPDateForm
        ' saves them.
        Chama(f, "cmdGerar_Click", f.Controls("cmdGerar"), EventArgs.Empty)
        ' The save reports the new number, so the returned number is checked against the one the
        ' document number finds in the table.
        Dim msgs = Mensagens(Sub() Chama(f, "UPDateForm"))
        ' The document number is the register's unique Marca, so the query finds exactly the
        ' receivable just saved.
        Dim nr = CInt(Consulta("Select ReceberNr From Receber Where ComprovanteNr=@p0", documento))
        Assert.Equal({"Conta a Receber Nº.: " & nr}, msgs)
        Return nr
    End Function

    Private Function Titulo(nr As Integer, parcela As Integer, coluna As String) As Object
        ' Reads one column of one installment. The column name is put into the SQL text, while the
        ' numbers are passed as parameters.
        Return Consulta($"Select {coluna} From RCTitulos Where ReceberNr=@p0 And Parcela=@p1", nr, parcela)
    End Function

    ''' <summary>Loads a receivable by its number and makes installment parcela the current row.</summary>
    Private Sub Seleciona(f As Form, nr As Integer, parcela As Integer)
        ' Typing the number loads the receivable into FGrade; Assert.Empty demands that loading it
        ' showed no message.
        Assert.Empty(Digita(f, "ReceberNr", nr))
        Dim g = CType(f.Controls("FGrade"), DataGridView)
        ' Only rows from index 1 on are searched. Val reads the shown Parcela, so installment 1
        ' matches "1". Making its Parcela cell current is what the settle and abate buttons act
        ' on.
        g.CurrentCell = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Index > 0 AndAlso Val(r.Cells("Parcela").FormattedValue) = parcela).Cells("Parcela")
    End Sub

    <Fact>
    Sub ReceberLancaParcelasEBaixaUmaNoBanco()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Using f As New AGE.Receber
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                ' Issued 10 days ago, with the first installment due today. The plan's 30 days
                ' place the second at today plus 30.
                Dim nr = NovoReceber(f, c, c.Marca, Today.AddDays(-10), Today)
                Assert.Equal(2, CInt(Consulta("Select Count(*) From RCTitulos Where ReceberNr=@p0", nr)))
                ' 1000 over two installments gives 500 each.
                Assert.Equal(500D, CDec(Titulo(nr, 1, "Valor")))
                Assert.Equal(Today, CDate(Titulo(nr, 1, "Vencimento")))
                Assert.Equal(Today.AddDays(30), CDate(Titulo(nr, 2, "Vencimento")))
                ' The installment took company 1's receiving account set by NovoCadastro, along
                ' with that account's fine of 2.
                Assert.Equal(c.Conta, CInt(Titulo(nr, 2, "BancoContaNr")))
                Assert.Equal(2D, CDec(Titulo(nr, 2, "Multa")))

                Seleciona(f, nr, 1)
                ' Baixar is enabled only with an open installment current, which Seleciona just
                ' set.
                Assert.True(f.Controls("cmdBaixarS").Enabled)
                Assert.Equal({"Confirma a baixa?"}, NaBaixaCR(f))
                Assert.Equal(Today, CDate(Titulo(nr, 1, "RecebidoEm")))
                Assert.Equal(500D, CDec(Titulo(nr, 1, "ValorRecebido")))
                ' The settlement's bank operation number links the title to its movement on the
                ' account.
                Dim op = Titulo(nr, 1, "OPBancariaNr")
                Assert.Equal(500D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=@p0 And BancoContaNr=@p1", op, c.Conta)))
                ' The receipt is not compensated, so its 500 goes into the account's Vinculado and
                ' not yet into Saldo.
                Assert.Equal(500D, CDec(Consulta("Select Vinculado From BancoConta Where BancoContaNr=@p0", c.Conta)))
                ' Only the selected installment is settled; the second stays open.
                Assert.True(IsDBNull(Titulo(nr, 2, "RecebidoEm")))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>Receber settles today an installment of 500 due 5 days ago (account: fine 2 %, 0,0333 % a
    ''' day, one day of grace): 10,00 of fine and 0,67 of interest for 4 days, counted once, in the title
    ''' and in its bank movement.</summary>
    <Fact>
    Sub ReceberBaixaComAtrasoCobraMultaEJurosUmaVez()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Using f As New AGE.Receber
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                ' Installment 1 is due 5 days ago: 5 days late, less the account's one day of
                ' grace, leaves 4 days of interest.
                Dim nr = NovoReceber(f, c, c.Marca, Today.AddDays(-10), Today.AddDays(-5))
                Seleciona(f, nr, 1)
                ' The receipt date is typed as today before Baixar is pressed, so the fine and
                ' interest are computed for today.
                Assert.Equal({"Confirma a baixa?"}, NaJanela("CRBaixa", Sub() Chama(f, "cmdBaixarS_Click", f.Controls("cmdBaixarS"), EventArgs.Empty), DialogResult.Yes,
                                                            Tecla("RecebidoEm", Today.ToString("dd/MM/yyyy")), Baixa))
                Assert.Equal(10D, CDec(Titulo(nr, 1, "vMulta")))
                ' Worked numbers: fine 500 × 2 % = 10,00; interest 500 × 0,0333 % × 4 = 0,666,
                ' rounded to 0,67. The receipt 510,67 = 500 + 10 + 0,67 appears once in both the
                ' title and the movement.
                Assert.Equal(0.67D, CDec(Titulo(nr, 1, "vJuroDia")))
                Assert.Equal(510.67D, CDec(Titulo(nr, 1, "ValorRecebido")))
                Assert.Equal(510.67D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=@p0", Titulo(nr, 1, "OPBancariaNr"))))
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
                ' Installment 1 falls due 30 days ago and installment 2 today.
                Dim nr = NovoReceber(f, c, c.Marca, Today.AddDays(-40), Today.AddDays(-30))
                ' A closing dated yesterday closes the account's period up to and including
                ' yesterday.
                Consulta("Insert Into BancoConciliacao (BancoContaNr, Dia, Saldo) Values (@p0, @p1, 0)", c.Conta, Today.AddDays(-1))
                Seleciona(f, nr, 1)
                ' The settlement of installment 1 is confirmed and then refused for the closed
                ' period. The two asserts below show nothing was written.
                Assert.Equal({"Confirma a baixa?", "Período fechado! Não são permitidos novos lançamentos com data inferior ou igual a " & Today.AddDays(-1).ToString("dd/MM/yyyy")},
                             NaBaixaCR(f))
                Assert.True(IsDBNull(Titulo(nr, 1, "RecebidoEm")))
                Assert.Equal(0, CInt(Consulta("Select Count(*) From BancoMV Where BancoContaNr=@p0", c.Conta)))
                ' Installment 2, due today, settles on today in spite of the closed period.
                Seleciona(f, nr, 2)
                Assert.Equal({"Confirma a baixa?"}, NaBaixaCR(f))
                Assert.Equal(Today, CDate(Titulo(nr, 2, "RecebidoEm")))
                ' Refused with a fee of 2,50, then received today in the same dialog: the fee is posted once negative.
                Seleciona(f, nr, 1)
                ' Three messages come from one dialog. The first Baixar is confirmed and refused;
                ' after the date is changed to today, the second Baixar asks again and goes
                ' through.
                Assert.Equal({"Confirma a baixa?", "Período fechado! Não são permitidos novos lançamentos com data inferior ou igual a " & Today.AddDays(-1).ToString("dd/MM/yyyy"), "Confirma a baixa?"},
                             NaJanela("CRBaixa", Sub() Chama(f, "cmdBaixarS_Click", f.Controls("cmdBaixarS"), EventArgs.Empty), DialogResult.Yes,
                                      Tecla("Tarifa", "2,50"), Baixa, Tecla("RecebidoEm", Today.ToString("dd/MM/yyyy")), Baixa))
                Assert.Equal(Today, CDate(Titulo(nr, 1, "RecebidoEm")))
                ' Only one fee movement exists on the account, so the fee typed before the refusal
                ' was not posted twice.
                Assert.Equal(-2.5D, CDec(Consulta("Select Valor From BancoMV Where BancoContaNr=@p0 And OperacaoTP=3", c.Conta)))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>Receber abates 120 off an open installment in the abatement panel (RCAbatimento.png): one
    ''' above the installment's value is refused; the installment keeps 380 and a sub-installment 1.01 of
    ''' title Abatimento, outside the total, holds the 120.</summary>
    <Fact>
    Sub ReceberAbateParcela()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Using f As New AGE.Receber
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                ' Installment 1 is due in 5 days, so it is open and can be abated.
                Dim nr = NovoReceber(f, c, c.Marca, Today.AddDays(-10), Today.AddDays(5))
                Seleciona(f, nr, 1)
                Assert.True(f.Controls("cmdabatimento").Enabled)
                Assert.Empty(Mensagens(Sub() CType(f.Controls("cmdabatimento"), Button).PerformClick()))
                Assert.True(f.Controls("DTAbater").Visible)
                ' An abatement above the installment's value is refused as soon as the field is
                ' left. The message carries the limit, 500,00.
                Assert.Equal({"Valor do abatimento deve ser menor igual a.: 500,00"}, Digita(f, "VLAbater", "600,00"))
                Digita(f, "DTAbater", Today.ToString("dd/MM/yyyy"))
                Digita(f, "VLAbater", "120,00")
                Digita(f, "Complemento", "Desconto " & c.Marca)
                ' Abater saves at once and shows no message.
                Assert.Empty(Mensagens(Sub() Chama(f, "cmdAbater_Click", f.Controls("cmdAbater"), EventArgs.Empty)))
                Assert.Equal(380D, CDec(Titulo(nr, 1, "Valor")))
                ' The sub-installment is read as one string. The Concat shows the value with a dot
                ' decimal, the title type, AcordoNr and Complemento.
                Dim ab = Consulta("Select Concat(Valor, '|', TituloTP, '|', AcordoNr, '|', Complemento) From RCTitulos Where ReceberNr=@p0 And Parcela=1.01", nr)
                Assert.Equal("120.00|3|-1|Desconto " & c.Marca, ab)
                Assert.Equal(500D, CDec(Titulo(nr, 2, "Valor")))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>Receber changes the plan of a receivable with nothing received: its two installments are
    ''' replaced by the three of the new plan, with the company's receiving account and its fine.</summary>
    <Fact>
    Sub ReceberTrocaPlano()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        ' A second plan of three occurrences 30 days apart, named after Marca and removed in
        ' Finally.
        Dim plano3 = "Q" & c.Marca
        Consulta("Insert Into PlanoPagto (Plano, Descricao, Ocorrencias, Qtde, Unidade, ParcelaP, UnidadePP, Juros, Skip, FDS) Values (@p0, '3 vezes', 3, 30, 'D', 30, 'D', 0, 0, 0)", plano3)
        Try
            Dim nr As Integer
            Using f As New AGE.Receber
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                nr = NovoReceber(f, c, c.Marca, Today.AddDays(-10), Today.AddDays(5))
            End Using
            ' A new screen loads the receivable as saved, with no state left from its entry.
            Using f As New AGE.Receber
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Seleciona(f, nr, 1)
                Assert.True(f.Controls("cmdTrocaPlano").Enabled)
                ' Trocar plano empties the plan field, so the new plan and first due date are
                ' typed as at entry.
                Chama(f, "cmdTrocaPlano_Click", f.Controls("cmdTrocaPlano"), EventArgs.Empty)
                ' The empty plan field shows the screen is ready for a new plan.
                Assert.Equal("", f.Controls("Plano").Text)
                Digita(f, "Plano", plano3)
                Digita(f, "DTPrimeira", Today.AddDays(10).ToString("dd/MM/yyyy"))
                Chama(f, "cmdGerar_Click", f.Controls("cmdGerar"), EventArgs.Empty)
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal(3, CInt(Consulta("Select Count(*) From RCTitulos Where ReceberNr=@p0", nr)))
                Assert.Equal(plano3, Consulta("Select Plano From Receber Where ReceberNr=@p0", nr))
                Assert.Equal(1000D, CDec(Consulta("Select Sum(Valor) From RCTitulos Where ReceberNr=@p0", nr)))
                ' The first installment is due at today plus 10, and the others follow 30 days
                ' apart: 10 + 30 + 30 = 70 for the third.
                Assert.Equal(Today.AddDays(70), CDate(Titulo(nr, 3, "Vencimento")))
                ' Every new installment takes the company's receiving account again, not a value
                ' copied from the replaced ones.
                Assert.Equal({c.Conta, c.Conta, c.Conta}, {1, 2, 3}.Select(Function(p) CInt(Titulo(nr, p, "BancoContaNr"))))
                Assert.Equal({2D, 0.0333D}, {CDec(Titulo(nr, 3, "Multa")), CDec(Titulo(nr, 3, "JuroDia"))})
            End Using
        Finally
            Remove(c)
            Consulta("Delete From PlanoPagto Where Plano=@p0", plano3)
        End Try
    End Sub

    ''' <summary>Receber cancels a receivable with nothing received and mails the company's alert
    ''' addresses of process 2 (Infra.EmailAlerta, HTML\HAlerta.html) through the SMTP stand-in.</summary>
    <Fact>
    Sub ReceberCancelaEAvisaPorEmail()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        ' The mail folder is built from AGE_DATA: its mail/new subfolder receives the mails the
        ' test reads.
        Dim mail = IO.Path.Combine(Environment.GetEnvironmentVariable("AGE_DATA"), "mail", "new")
        ' Points company 1's alert mail at the local SMTP port given by AGE_SMTP_PORT. It
        ' registers one alert address for process 2, after deleting any existing one.
        Consulta("Update PVenda Set SMTPA='127.0.0.1', PortaSMTPA=@p0, EMailA='age@empresa.example' Where PVendaNr=1;
                  Delete From alerta Where ProcessoNr=2 And PVendaNr=1; Insert Into alerta (ProcessoNr, PVendaNr, email) Values (2, 1, 'financeiro@empresa.example')", Environment.GetEnvironmentVariable("AGE_SMTP_PORT"))
        ' Files already in the folder are noted, so only mails produced by this cancellation are
        ' read.
        Dim antes = If(IO.Directory.Exists(mail), IO.Directory.GetFiles(mail).ToList, New List(Of String))
        Try
            Using f As New AGE.Receber
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Dim nr = NovoReceber(f, c, c.Marca, Today.AddDays(-10), Today.AddDays(5))
                Assert.Empty(Digita(f, "ReceberNr", nr))
                Assert.Equal({"Deseja realmente cancelar o recebimento?", "Recebimento cancelado com sucesso!"},
                             Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                Assert.Equal(1, CInt(Consulta("Select Cancelado From Receber Where ReceberNr=@p0", nr)))
                ' Each new mail file is read whole. The body is the part after the first blank
                ' line, and it is decoded from Base64 as UTF-8 before the receivable's number is
                ' searched for.
                Dim novo = IO.Directory.GetFiles(mail).Except(antes).Select(Function(m) IO.File.ReadAllText(m)).ToList
                Assert.Contains(novo, Function(m) m.Contains("To: financeiro@empresa.example") AndAlso
                    Text.Encoding.UTF8.GetString(Convert.FromBase64String(Text.RegularExpressions.Regex.Split(m, "\r?\n\r?\n")(1))).Contains("Receber nº " & nr))
            End Using
        Finally
            ' Clears the alert SMTP settings and the alert address in Finally, so no later test
            ' mails them.
            Consulta("Update PVenda Set SMTPA=Null, PortaSMTPA=Null, EMailA=Null Where PVendaNr=1; Delete From alerta Where ProcessoNr=2 And PVendaNr=1")
            Remove(c)
        End Try
    End Sub

    Private Function Parcela(nr As Integer, p As Integer, coluna As String) As Object
        ' The payable counterpart of Titulo: one column of one PGTitulos installment.
        Return Consulta($"Select {coluna} From PGTitulos Where PagarNr=@p0 And Parcela=@p1", nr, p)
    End Function

    <Fact>
    Sub PagarLancaParcelasForaDoFeriadoEPagaUma()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            ' A holiday calendar named after Marca; Remove deletes it with its items.
            Dim cal = CInt(Consulta("Insert Into Feriado (Calendario) Values (@p0); Select SCOPE_IDENTITY()", c.Marca))
            Consulta("Insert Into FeriadoItem (CalendarioNr, Dia, Feriado) Values (@p0, @p1, 'Feriado')", cal, Today.AddDays(-1))
            ' Company 1 uses the new calendar, so the holiday yesterday moves due dates that fall
            ' on it.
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
                ' Only the first due date moves off the holiday; the second keeps today plus 30.
                Assert.Equal(Today.AddDays(30), CDate(Parcela(nr, 2, "Vencimento")))

                Digita(f, "PagarNr", nr)
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                ' Rows(1) is taken directly as installment 1; the asserts below read installment
                ' 1.
                g.CurrentCell = g.Rows(1).Cells("Parcela")
                Assert.True(f.Controls("cmdBaixarS").Enabled)
                ' CPBaixa presses Baixar through BaixarLancamento and closes with MeClose; both
                ' handlers take only their control.
                Assert.Equal({"Confirma a baixa?"}, NoDialogo("CPBaixa", "Baixar", "BaixarLancamento", "MeClose:MeClose", Sub() Chama(f, "cmdBaixarS_Click", f.Controls("cmdBaixarS"), EventArgs.Empty)))
                Assert.Equal(Today, CDate(Parcela(nr, 1, "RecebidoEm")))
                Assert.Equal(500D, CDec(Parcela(nr, 1, "ValorRecebido")))
                ' A payment is a negative movement on the account.
                Assert.Equal(-500D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=@p0", Parcela(nr, 1, "OPBancariaNr"))))
                ' Not compensated, the 500 paid waits in Emitidos, the debit counterpart of
                ' Vinculado.
                Assert.Equal(500D, CDec(Consulta("Select Emitidos From BancoConta Where BancoContaNr=@p0", c.Conta)))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>Enters in Pagar a payable of 1000 of c's supplier issued 10 days ago (plan 30/60); returns its number.</summary>
    Private Function NovoPagar(f As Form, c As Cadastro) As Integer
        Digita(f, "PVendaNr", "1")
        Digita(f, "ColaboradorNr", c.Colaborador)
        Digita(f, "ComprovanteTP", "2")
        Digita(f, "ComprovanteSerie", "T")
        Digita(f, "ComprovanteNr", c.Marca)
        Digita(f, "ComprovanteDT", Today.AddDays(-10).ToString("dd/MM/yyyy"))
        Digita(f, "ComprovanteVl", "1000,00")
        Digita(f, "Referencia", "Compra " & c.Marca)
        Digita(f, "Plano", c.Plano)
        Digita(f, "CDCNr", c.CDC)
        Digita(f, "FormaPagtoNr", c.Forma)
        Chama(f, "cmdGerar_Click", f.Controls("cmdGerar"), EventArgs.Empty)
        ' The save's message is not checked here; the number is found by the document number.
        Mensagens(Sub() Chama(f, "UPDateForm"))
        Return CInt(Consulta("Select PagarNr From Pagar Where ComprovanteNr=@p0", c.Marca))
    End Function

    ''' <summary>Pagar abates 120 off an open installment in the abatement panel: the installment keeps 380 and
    ''' a sub-installment 1.01 of title Abatimento, outside the total, holds the 120.</summary>
    <Fact>
    Sub PagarAbateParcela()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Using f As New AGE.Pagar
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Dim nr = NovoPagar(f, c)
                Digita(f, "PagarNr", nr)
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                g.CurrentCell = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Index > 0 AndAlso Val(r.Cells("Parcela").FormattedValue) = 1).Cells("Parcela")
                Assert.True(f.Controls("cmdabatimento").Enabled)
                Assert.Empty(Mensagens(Sub() CType(f.Controls("cmdabatimento"), Button).PerformClick()))
                Assert.True(f.Controls("DTAbater").Visible)
                Digita(f, "DTAbater", Today.ToString("dd/MM/yyyy"))
                Digita(f, "VLAbater", "120,00")
                Digita(f, "Complemento", "Desconto " & c.Marca)
                Assert.Empty(Mensagens(Sub() Chama(f, "cmdAbater_Click", f.Controls("cmdAbater"), EventArgs.Empty)))
                Assert.Equal(380D, CDec(Parcela(nr, 1, "Valor")))
                Dim ab = Consulta("Select Concat(Valor, '|', TituloTP, '|', AcordoNr, '|', Complemento) From PGTitulos Where PagarNr=@p0 And Parcela=1.01", nr)
                Assert.Equal("120.00|3|-1|Desconto " & c.Marca, ab)
                Assert.Equal(500D, CDec(Parcela(nr, 2, "Valor")))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>Fills BancoLanc up to the operation: account 341/conta of company 1, cost centre, operation.</summary>
    ''' <summary>Enters in BancoLanc a movement of the operation, day and value, not compensated yet.</summary>
    Private Sub LancaNaoCompensado(c As Cadastro, conta As String, operacaoTP As Integer, dia As Date, valor As String)
        Using f As New AGE.BancoLanc
            Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
            ' Operacao fills bank, account, company, cost centre and operation type, in that
            ' order.
            Operacao(f, c, conta, operacaoTP)
            Digita(f, "Lancamento", dia.ToString("dd/MM/yyyy"))
            Digita(f, "Valor", valor)
            Digita(f, "FormaPagtoNr", c.Forma)
            ' Compensada is left unchecked, so saving asks to confirm a movement that is not
            ' compensated, and Yes confirms it.
            Assert.Equal({"Confirma lançamento não compensado?"}, Mensagens(Sub() Chama(f, "UPDateForm"), DialogResult.Yes))
        End Using
    End Sub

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
        ' The destination account, also of bank 341, is numbered D plus the first six characters
        ' of Marca. It is deleted in Finally together with its movements.
        Dim destino = CInt(Consulta("Insert Into BancoConta (BancoNr, PVendaNr, ContaBancaria, Saldo, Vinculado, Emitidos, OperacaoTR) Values (341, 1, @p0, 0, 0, 0, 3); Select SCOPE_IDENTITY()", "D" & c.Marca.Substring(0, 6)))
        Try
            Using f As New AGE.BancoLanc
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                ' Operation type 6 is the transfer: the screen names it Transferência, disables
                ' the bank field and enables the counterpart account fields.
                Operacao(f, c, c.Marca.Substring(0, 6), 6)
                Assert.Equal("Transferência", f.Controls("Operacao").Text)
                Assert.False(f.Controls("BancoNr").Enabled)
                Assert.True(f.Controls("BancoNrcp").Enabled)
                Assert.False(f.Controls("FormaPagtoNr").Enabled)
                Digita(f, "Lancamento", Today.ToString("dd/MM/yyyy"))
                Digita(f, "Valor", "300,00")
                ' Compensated, the transfer goes straight into both accounts' Saldo.
                CType(f.Controls("Compensada"), CheckBox).Checked = True
                Digita(f, "BancoNrcp", "341")
                Digita(f, "ContaBancariacp", "D" & c.Marca.Substring(0, 6))
                Digita(f, "Tarifa", "4,50")
                Digita(f, "Historico", "Transferência " & c.Marca)
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                ' A successful save empties the form, starting with the bank field.
                Assert.Equal("", f.Controls("BancoNr").Text)

                Dim saida = Consulta("Select OPBancariaNr From BancoMV Where BancoContaNr=@p0 And OperacaoTP=6", c.Conta)
                Assert.Equal(-300D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=@p0", saida)))
                ' The destination's movement points back to the source through OPOrigem and to the
                ' source account through BancoContaNrcp.
                Assert.Equal(300D, CDec(Consulta("Select Valor From BancoMV Where BancoContaNr=@p0 And OPOrigem=@p1 And BancoContaNrcp=@p2", destino, saida, c.Conta)))
                Assert.Equal(-4.5D, CDec(Consulta("Select Valor From BancoMV Where BancoContaNr=@p0 And OperacaoTP=3", c.Conta)))
                ' Worked numbers: the source loses 300 and the fee of 4,50: 0 − 300 − 4,50 =
                ' −304,50. The destination gains 300, with no fee.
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
                ' Operation type 1 is not a transfer, so the counterpart bank field stays
                ' disabled.
                Operacao(f, c, c.Marca.Substring(0, 6), 1)
                Assert.False(f.Controls("BancoNrcp").Enabled)
                ' A launch date after today is refused as soon as the field is left.
                Assert.Equal({"Data de Lançamento não deve ser maior do que Hoje."}, Digita(f, "Lancamento", Today.AddDays(1).ToString("dd/MM/yyyy")))
                ' Closes the period up to yesterday after the date checks, so the next date typed
                ' meets the closing.
                Consulta("Insert Into BancoConciliacao (BancoContaNr, Dia, Saldo) Values (@p0, @p1, 0)", c.Conta, Today.AddDays(-1))
                Digita(f, "Lancamento", Today.AddDays(-2).ToString("dd/MM/yyyy"))
                Digita(f, "Valor", "100,00")
                CType(f.Controls("Compensada"), CheckBox).Checked = True
                Digita(f, "FormaPagtoNr", c.Forma)
                ' Two days ago lies inside the closed period. The save is refused with both
                ' messages and writes no movement, as the count below shows.
                Assert.Equal({"Período fechado! Não são permitidos novos lançamentos com data inferior ou igual a " & Today.AddDays(-1).ToString("dd/MM/yyyy"), "Não foi possível gravar Lançamento."},
                             Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal(0, CInt(Consulta("Select Count(*) From BancoMV Where BancoContaNr=@p0", c.Conta)))

                Digita(f, "Lancamento", Today.ToString("dd/MM/yyyy"))
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                ' With today's date the compensated 100 goes straight into Saldo.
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
                ' Typing the account with no closings shows a message, which Digita returns.
                Assert.Equal({"Nenhum período fechado para este Banco/Conta."}, Digita(f, "ContaBancaria", c.Marca.Substring(0, 6)))
                Consulta("Insert Into BancoConciliacao (BancoContaNr, Dia, Saldo, UserCad) Values (@p0, @p1, 10, 1), (@p0, @p2, 20, 1)", c.Conta, Today.AddDays(-20), Today.AddDays(-10))
                ' The account is typed empty and then again, so it is looked up anew with the two
                ' closings now present.
                Digita(f, "ContaBancaria", "")
                Assert.Empty(Digita(f, "ContaBancaria", c.Marca.Substring(0, 6)))
                Dim g = CType(f.Controls("dgdados"), DataGridView)
                Assert.Equal(2, g.Rows.Count)
                ' Rows(1) holds the later closing, ten days ago.
                Assert.Equal(Today.AddDays(-10), CDate(g.Rows(1).Cells("Dia").Value))
                ' Removing the latest closing reopens its period; the message is checked as the
                ' screen shows it.
                Assert.Equal({"Confirma a a liberação do Perído?"}, Mensagens(Sub() Chama(f, "RemoveRow", g.Rows(1)), DialogResult.Yes))
                Assert.Equal(1, g.Rows.Count)
                ' The earlier closing stays, so the period up to twenty days ago remains closed.
                Assert.Equal(Today.AddDays(-20), CDate(Consulta("Select Max(Dia) From BancoConciliacao Where BancoContaNr=@p0", c.Conta)))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>Shows Conciliacao and searches the movements of account 341/conta up to today; returns its grid.</summary>
    Private Function ConciliacaoPesquisada(f As Form, conta As String) As DataGridView
        ' Shows the screen and fills bank, account and the Ate date. Pesquisar is pressed on the
        ' control inside the Dialog panel, and the grid is then found anywhere in the form.
        Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
        Digita(f, "BancoNr", "341")
        Digita(f, "ContaBancaria", conta)
        Digita(f, "Ate", Today.ToString("dd/MM/yyyy"))
        Assert.Empty(Mensagens(Sub() Chama(f, "GetPesquisa", f.Controls("Dialog").Controls("cmdPesquisar"))))
        Return CType(f.Controls.Find("FGrade", True)(0), DataGridView)
    End Function

    <Fact>
    Sub ConciliacaoCompensaLancamentoEFechaPeriodo()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim conta = c.Marca.Substring(0, 6)
        Try
            ' A credit (operation 1) of 100 from yesterday, not compensated, so it waits in
            ' Vinculado.
            LancaNaoCompensado(c, conta, 1, Today.AddDays(-1), "100,00")
            Assert.Equal(100D, CDec(Consulta("Select Vinculado From BancoConta Where BancoContaNr=@p0", c.Conta)))

            Using f As New AGE.Conciliacao
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Dim d = f.Controls("Dialog")
                Digita(f, "BancoNr", "341")
                Digita(f, "ContaBancaria", conta)
                ' Selecting the account shows its pending credit in the Dialog panel.
                Assert.Equal("100,00", d.Controls("Vinculado").Text)
                Digita(f, "Ate", Today.ToString("dd/MM/yyyy"))
                Dim pesquisa = Sub() Chama(f, "GetPesquisa", d.Controls("cmdPesquisar"))
                Assert.Empty(Mensagens(pesquisa))
                Dim g = CType(f.Controls.Find("FGrade", True)(0), DataGridView)
                Assert.Equal(1, g.Rows.Count)
                Assert.Equal(100D, CDec(g.Rows(0).Cells("SaldoVinc").Value))

                g.Rows(0).Selected = True
                Dim b = f.Controls("Result").Controls("Botoeira")
                ' Compensating the selected movement goes through the edit dialog's cmdCompensar
                ' with no field typed.
                Assert.Empty(NaEdicao("cmdCompensar", "", "", Sub() Chama(f, "ShowCompensar", b.Controls("Compensar"))))
                Assert.Equal(100D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(0D, CDec(Consulta("Select Vinculado From BancoConta Where BancoContaNr=@p0", c.Conta)))
                ' Compensation adds the clearing entry to the grid: one row becomes two, and the
                ' second row carries the balances.
                Assert.Equal(2, g.Rows.Count)
                Assert.Equal(100D, CDec(g.Rows(1).Cells("SaldoDia").Value))
                Assert.Equal(0D, CDec(g.Rows(1).Cells("SaldoVinc").Value))

                ' Every message box gets Yes; the first message is the confirmation and the second
                ' the result.
                Dim fecha = Function() Mensagens(Sub() Chama(f, "ClosePeriod", b.Controls("Fechar")), DialogResult.Yes)
                Dim msgs = fecha()
                Assert.Equal(2, msgs.Count)
                Assert.Equal("Período fechado com sucesso.", msgs(1))
                Assert.Equal(100D, CDec(Consulta("Select Saldo From BancoConciliacao Where BancoContaNr=@p0 And Dia=@p1", c.Conta, Today)))
                ' Closing again on the same day is refused, because a closing dated today now
                ' exists.
                Assert.Equal("Já existe um fechamento com data igual ou inferior a data de fechamento informada.", fecha()(1))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>Conciliacao edits the history of a movement (EDHistorico), charts the account's credits and
    ''' debits per day (CHConciliacao), prints its report and exports its search to a workbook.</summary>
    <Fact>
    Sub ConciliacaoEditaHistoricoGraficoRelatorioEExcel()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim conta = c.Marca.Substring(0, 6)
        Try
            ' One pending credit of 70 from yesterday is the only movement that chart, report and
            ' workbook show.
            LancaNaoCompensado(c, conta, 1, Today.AddDays(-1), "70,00")

            Using f As New AGE.Conciliacao
                Dim g = ConciliacaoPesquisada(f, conta)
                Dim b = f.Controls("Result").Controls("Botoeira")
                g.Rows(0).Selected = True
                ' Types the new history in the edit dialog and saves it; both the table and the
                ' grid row must show it.
                Assert.Empty(NaEdicao("cmdGravar", "Historico", "Depósito " & c.Marca, Sub() Chama(f, "ShowEditControl", b.Controls("Historico"))))
                Assert.Equal("Depósito " & c.Marca, Consulta("Select Historico From BancoMV Where BancoContaNr=@p0", c.Conta))
                Assert.Equal("Depósito " & c.Marca, g.Rows(0).Cells("Historico").Value)

                Assert.True(b.Controls("Grafico").Enabled)
                ' The chart of credits and debits per day opens in the PChart panel.
                Assert.Empty(Mensagens(Sub() Chama(f, "IChart", b.Controls("Grafico"))))
                Assert.True(f.Controls("PChart").Visible)
                Dim grafico = CType(f.Controls("PChart").Controls("ChartMovimento"), Windows.Forms.DataVisualization.Charting.Chart)
                ' One point per series: the day's 70 as credit and 0 as debit.
                Assert.Equal(70.0, grafico.Series("Creditos").Points.Single.YValues(0))
                Assert.Equal(0.0, grafico.Series("Debitos").Points.Single.YValues(0))
                Chama(f, "HClose", f.Controls("PChart").Controls("HClose"))
                Assert.False(f.Controls("PChart").Visible)

                Dim msgs As New List(Of String)
                ' The report is picked from its list and closed by NoRelatorio, which returns the
                ' rows it showed; messages go into msgs.
                Dim rel = NoRelatorio(Sub() Chama(f, "ShowReport", b.Controls("Relatorio")), msgs)
                Assert.Empty(msgs)
                Assert.Equal("Depósito " & c.Marca, rel.Rows.Cast(Of DataRow).Single()("Historico"))

                ' Exporting to Excel must produce exactly one workbook and no message.
                Assert.Single(Planilhas(Sub() Assert.Empty(Mensagens(Sub() Chama(f, "ExportExcel", b.Controls("Excel"))))))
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
            ' A debit (operation 2) of 40 from two days ago, not compensated, waits in Emitidos.
            LancaNaoCompensado(c, conta, 2, Today.AddDays(-2), "40,00")
            Assert.Equal(40D, CDec(Consulta("Select Emitidos From BancoConta Where BancoContaNr=@p0", c.Conta)))

            Using f As New AGE.Conciliacao
                Dim g = ConciliacaoPesquisada(f, conta)
                Dim b = f.Controls("Result").Controls("Botoeira")
                g.Rows(0).Selected = True
                ' Compensated on yesterday, typed in DiaCorrente: 40 leaves Saldo (0 − 40 = −40)
                ' and Emitidos goes back to 0.
                Assert.Empty(NaEdicao("cmdCompensar", "DiaCorrente", Today.AddDays(-1).ToString("dd/MM/yyyy"), Sub() Chama(f, "ShowCompensar", b.Controls("Compensar"))))
                Assert.Equal(-40D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(0D, CDec(Consulta("Select Emitidos From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(2, g.Rows.Count)

                ' The original points to its clearing entry, which is the one to reverse.
                g.ClearSelection()
                g.Rows(0).Selected = True
                Dim clearing = g.Rows(1).Cells("OPBancariaNr").Value
                ' Reversing the original is refused; the message names the clearing entry's
                ' operation number, which is read from row 1.
                Assert.Equal({$"Necessário estornar operação de Compensação ({clearing})."}, Mensagens(Sub() Chama(f, "ShowEstornar", b.Controls("Estornar"))))
                g.ClearSelection()
                g.Rows(1).Selected = True
                ' The reversal dated today is later than the compensation yesterday, so the
                ' confirmation comes with that notice in the same box.
                Assert.Equal({$"Data de estorno maior do que data de compensação.{vbCr}{vbCr}Confirma o Estorno da Operação Bancária?"},
                             NaEdicao("cmdEstornar", "Motivo", "Cheque devolvido", Sub() Chama(f, "ShowEstornar", b.Controls("Estornar"))))
                ' The reversal puts the 40 back: −40 + 40 = 0.
                Assert.Equal(0D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(3, g.Rows.Count)
                Assert.Equal(40D, CDec(g.Rows(2).Cells("Valor").Value))

                ' The balance recalculated from the movements is the one the operations kept.
                Consulta("Update BancoConta Set Saldo=999, Emitidos=999, Vinculado=999 Where BancoContaNr=@p0", c.Conta)
                ' The balances are spoiled with 999 first, so the recalculation must rebuild all
                ' three from the movements.
                Assert.Equal({"Confirma recálculo do Saldo?"}, Mensagens(Sub() Chama(f, "ShowSaldo", b.Controls("Saldo")), DialogResult.Yes))
                Assert.Equal(0D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(0D, CDec(Consulta("Select Emitidos From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.Equal(0D, CDec(Consulta("Select Vinculado From BancoConta Where BancoContaNr=@p0", c.Conta)))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>A receipt settled in Receber (CRBaixa, credit) and a payment settled in Pagadoria (CPBaixa,
    ''' debit), both not compensated: Recalcular Saldo counts them as pending credit and debit, and
    ''' Conciliacao compensates each, marking its title compensated.</summary>
    <Fact>
    Sub ConciliacaoCompensaBaixasDoReceberEDoPagar()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Dim rc, pg As Integer
            Using f As New AGE.Receber
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                ' Settles installment 1 of 500, due today, in CRBaixa: a pending credit of 500.
                rc = NovoReceber(f, c, c.Marca, Today.AddDays(-10), Today)
                Seleciona(f, rc, 1)
                Assert.Equal({"Confirma a baixa?"}, NaBaixaCR(f))
            End Using
            ' A payable of one installment of 250 due today, paid below from Pagadoria: a pending
            ' debit of 250.
            pg = Pagavel(c, 1)
            Using f As New AGE.Pagadoria
                PagadoriaAbertos(f, c).Rows(0).Selected = True
                Dim b = f.Controls("Result").Controls("Botoeira")
                ' Pagadoria pays only approved titles, so the title is approved first.
                Mensagens(Sub() Chama(f, "ShowAprovar", b.Controls("Aprovar")), DialogResult.Yes)
                ' CPBaixa is pressed through BaixarLancamento and closed with MeClose.
                Assert.Equal({"Confirma a baixa?"}, NoDialogo("CPBaixa", "Baixar", "BaixarLancamento", "MeClose:MeClose", Sub() Chama(f, "ShowBaixa", b.Controls("Baixar"))))
            End Using
            Dim conta = Function(col As String) CDec(Consulta($"Select {col} From BancoConta Where BancoContaNr=@p0", c.Conta))

            Using f As New AGE.Conciliacao
                Dim g = ConciliacaoPesquisada(f, c.Marca.Substring(0, 6)), b = f.Controls("Result").Controls("Botoeira")
                ' Spoils the balances, so ShowSaldo must rebuild them from the movements.
                Consulta("Update BancoConta Set Saldo=999, Emitidos=999, Vinculado=999 Where BancoContaNr=@p0", c.Conta)
                Assert.Equal({"Confirma recálculo do Saldo?"}, Mensagens(Sub() Chama(f, "ShowSaldo", b.Controls("Saldo")), DialogResult.Yes))
                ' Saldo 0, Vinculado 500 from the receipt, Emitidos 250 from the payment.
                Assert.Equal({0D, 500D, 250D}, {conta("Saldo"), conta("Vinculado"), conta("Emitidos")})

                ' Each settlement's movement is found in the grid by its operation number,
                ' selected alone and compensated.
                For Each op In {Titulo(rc, 1, "OPBancariaNr"), Parcela(pg, 1, "OPBancariaNr")}
                    g.ClearSelection()
                    g.Rows.Cast(Of DataGridViewRow).Single(Function(r) CDec(r.Cells("OPBancariaNr").Value) = CDec(op)).Selected = True
                    Assert.Empty(NaEdicao("cmdCompensar", "", "", Sub() Chama(f, "ShowCompensar", b.Controls("Compensar"))))
                Next
                ' Worked numbers: Saldo = 0 + 500 − 250 = 250, and both pending balances fall to
                ' 0.
                Assert.Equal({250D, 0D, 0D}, {conta("Saldo"), conta("Vinculado"), conta("Emitidos")})
                Assert.True(CBool(Titulo(rc, 1, "Compensado")))
                Assert.True(CBool(Parcela(pg, 1, "Compensado")))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>A payable of the supplier c.Colaborador issued 20 days ago with parcelas installments of 250
    ''' due today, then monthly, paid from c.Conta; returns its number.</summary>
    Private Function Pagavel(c As Cadastro, parcelas As Integer) As Integer
        ' The next free PagarNr is taken directly, since the record is inserted with SQL and not
        ' through the screen.
        Dim nr = CInt(Consulta("Select IsNull(Max(PagarNr),0)+1 From Pagar"))
        ' Moves the program's Pagar counter past nr when it was at or below it, so a payable saved
        ' later through the screen does not take the same number.
        Consulta("Update Contadores Set Contador=@p0+1 Where PVendaNr=0 And Doc='Pagar' And Contador<=@p0", nr)
        ' The document value is 250 times the installments: 250 for one, 500 for two.
        Consulta("Insert Into Pagar (PagarNr, PVendaNr, ColaboradorNr, ComprovanteTP, ComprovanteNr, ComprovanteDT, ComprovanteVl, Referencia) Values (@p0, 1, @p1, 2, @p2, @p3, @p4, 'Compra Pagadoria')", nr, c.Colaborador, c.Marca, Today.AddDays(-20), 250 * parcelas)
        For p = 1 To parcelas
            ' Each installment is worth 250, with no fine or interest, and is paid from c.Conta.
            ' Installment p falls due today plus p − 1 months, and its title number is Marca/p.
            Consulta("Insert Into PGTitulos (PagarNr, Parcela, TituloTP, TituloNr, Emissao, Vencimento, Valor, Multa, JuroDia, Descontopg, DiasLimite, FormaPagtoNr, BancoContaNr) Values (@p0, @p1, 1, @p2, @p3, @p4, 250, 0, 0, 0, 0, @p5, @p6)",
                     nr, p, $"{c.Marca}/{p}", Today.AddDays(-20), Today.AddMonths(p - 1), c.Forma, c.Conta)
        Next
        Return nr
    End Function

    ''' <summary>Shows Pagadoria and searches the supplier's titles to pay in company 1; returns its grid.</summary>
    Private Function PagadoriaAbertos(f As Form, c As Cadastro) As DataGridView
        Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
        Digita(f, "PVendaNr", "1")
        Digita(f, "ColaboradorNr", c.Colaborador)
        ' Abertos lists the supplier's open titles of company 1.
        Assert.Empty(Mensagens(Sub() Chama(f, "GetPesquisa", f.Controls("Dialog").Controls("cmdAbertos"))))
        Return CType(f.Controls.Find("FGrade", True)(0), DataGridView)
    End Function

    <Fact>
    Sub PagadoriaAprovaEPagaTitulo()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Dim nr = Pagavel(c, 1)
            Using f As New AGE.Pagadoria
                Dim g = PagadoriaAbertos(f, c)
                Dim d = f.Controls("Dialog"), b = f.Controls("Result").Controls("Botoeira")
                Assert.Equal(1, g.Rows.Count)
                g.ClearSelection()
                g.Rows(0).Selected = True
                ' Paying a title not yet approved is refused.
                Assert.Equal({"Um ou mais títulos selecionados não estão aprovados para pagamento!"}, Mensagens(Sub() Chama(f, "ShowBaixa", b.Controls("Baixar"))))
                ' Approval confirms first and then reports how many titles were approved, 1 here.
                Assert.Equal({"Confirma aprovação dos título(s) selecionado(s)?", "1 pagamento(s) aprovado(s) com sucesso!"}, Mensagens(Sub() Chama(f, "ShowAprovar", b.Controls("Aprovar")), DialogResult.Yes))
                Assert.Equal(1, CInt(Consulta("Select PagtoAprovado From PGTitulos Where PagarNr=@p0", nr)))
                ' Baixar opens CPBaixa. NoDialogo presses its Baixar and closes the dialog when it
                ' stays open.
                Assert.Equal({"Confirma a baixa?"}, NoDialogo("CPBaixa", "Baixar", "BaixarLancamento", "MeClose:MeClose", Sub() Chama(f, "ShowBaixa", b.Controls("Baixar"))))
                Assert.Equal(Today, CDate(Consulta("Select RecebidoEm From PGTitulos Where PagarNr=@p0", nr)))
                Assert.Equal(250D, CDec(Consulta("Select ValorRecebido From PGTitulos Where PagarNr=@p0", nr)))
                Assert.Equal(-250D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=(Select OPBancariaNr From PGTitulos Where PagarNr=@p0)", nr)))
                ' A paid title leaves the search, which is reloaded empty.
                Assert.Equal(0, g.Rows.Count)
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>Pagadoria withdraws an approval (refused on a title not approved), marks a title for
    ''' protest and takes the mark off, prints its search's report and exports it to a workbook.</summary>
    <Fact>
    Sub PagadoriaReprovaProtestaRelatorioEExcel()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Dim nr = Pagavel(c, 1)
            Using f As New AGE.Pagadoria
                Dim g = PagadoriaAbertos(f, c)
                Dim b = f.Controls("Result").Controls("Botoeira")
                ' Protestar and Acordo are enabled once the search shows an open title.
                Assert.True(b.Controls("Protestar").Enabled AndAlso b.Controls("Acordo").Enabled)
                ' Reproving a title that is not approved is refused.
                Assert.Equal({"Selecionar apenas títulos aprovados!"}, Mensagens(Sub() Chama(f, "ShowReprovar", b.Controls("Reprovar"))))
                ' Approves first, so the reproval below has something to withdraw.
                Mensagens(Sub() Chama(f, "ShowAprovar", b.Controls("Aprovar")), DialogResult.Yes)
                Assert.Equal({"Confirma reprovação dos título(s) selecionado(s)?", "1 pagamento(s) reprovado(s) com sucesso!"}, Mensagens(Sub() Chama(f, "ShowReprovar", b.Controls("Reprovar")), DialogResult.Yes))
                Assert.Equal(0, CInt(Consulta("Select PagtoAprovado From PGTitulos Where PagarNr=@p0", nr)))
                Assert.True(IsDBNull(Consulta("Select AprovadoPor From PGTitulos Where PagarNr=@p0", nr)))

                ' Protestar toggles: the first press marks the title for protest, the second
                ' removes the mark.
                Assert.Equal({"Confirma Protesto do título selecionado?", "Protesto efetuado com sucesso!"}, Mensagens(Sub() Chama(f, "ShowProtestar", b.Controls("Protestar")), DialogResult.Yes))
                Assert.True(CBool(Consulta("Select EProtesto From PGTitulos Where PagarNr=@p0", nr)))
                Assert.Equal({"Confirma Remoção do Protesto do título selecionado?", "Remoção do Protesto efetuado com sucesso!"}, Mensagens(Sub() Chama(f, "ShowProtestar", b.Controls("Protestar")), DialogResult.Yes))
                Assert.False(CBool(Consulta("Select EProtesto From PGTitulos Where PagarNr=@p0", nr)))

                Assert.Single(Planilhas(Sub() Assert.Empty(Mensagens(Sub() Chama(f, "ExportExcel", b.Controls("Excel"))))))

                ' The report of the search: the supplier's title to pay.
                Dim msgs As New List(Of String)
                ' The report of the current search holds one row, the title of 250.
                Dim rel = NoRelatorio(Sub() Chama(f, "ShowReport", b.Controls("Relatorio")), msgs)
                Assert.Empty(msgs)
                Assert.Equal(1, rel.Rows.Count)
                Assert.Equal(250D, CDec(rel.Rows(0)("Valor")))

                ' A leftover instalment (1.01, approved) stays the current one: in Pagar opened by Conta a
                ' Pagar, and in the desk rebuilt after the payment dialog is closed.
                Consulta("Insert Into PGTitulos (PagarNr, Parcela, TituloTP, TituloNr, Emissao, Vencimento, Valor, Multa, JuroDia, Descontopg, DiasLimite, FormaPagtoNr, BancoContaNr, PagtoAprovado) Values (@p0, 1.01, 1, @p1, @p2, @p3, 50, 0, 0, 0, 0, @p4, @p5, 1)",
                         nr, c.Marca & "/1.01", Today.AddDays(-20), Today.AddDays(5), c.Forma, c.Conta)
                ' Searches again, so the inserted leftover installment 1.01 shows in the grid.
                Assert.Empty(Mensagens(Sub() Chama(f, "GetPesquisa", f.Controls("Dialog").Controls("cmdAbertos"))))
                Dim sobra = Sub()
                                ' Makes the leftover the current row through its Titulox cell, and
                                ' the only selected one.
                                Dim r = g.Rows.Cast(Of DataGridViewRow).First(Function(x) CDec(x.Cells("Parcela").Value) = 1.01D)
                                g.ClearSelection()
                                g.CurrentCell = r.Cells("Titulox")
                                r.Selected = True
                            End Sub
                sobra()
                ' Origem opens the title's payable in a Pagar screen, found below among the open
                ' forms and closed in Finally.
                Assert.Empty(Mensagens(Sub() Chama(f, "ShowOrigem", b.Controls("Origem"))))
                Dim p = Application.OpenForms.Cast(Of Form).First(Function(x) x.Name = "Pagar")
                Try
                    Assert.Equal(1.01D, CDec(CType(p.Controls.Find("FGrade", True)(0), DataGridView).CurrentRow.Cells("Parcela").Value))
                Finally
                    p.Close()
                End Try
                sobra()
                ' Opens CPBaixa and closes it without paying; MeClose is both the button and the
                ' closing handler.
                NoDialogo("CPBaixa", "MeClose", "MeClose", "MeClose:MeClose", Sub() Chama(f, "ShowBaixa", b.Controls("Baixar")))
                ' After the dialog closes, the rebuilt search keeps the leftover as the current
                ' row.
                Assert.Equal(1.01D, CDec(g.CurrentRow.Cells("Parcela").Value))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>Pagadoria's agreement: the open titles selected become a new payable of document Acordo
    ''' (their total), entered in the Pagar dialog it opens (a document number in use is refused);
    ''' they carry its number and leave the titles to pay.</summary>
    <Fact>
    Sub PagadoriaFazAcordoDosTitulosEmAberto()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            ' Two installments of 250, so the agreement totals 500.
            Dim nr = Pagavel(c, 2)
            ' An agreement of the supplier's already numbered X plus Marca, type 4 and series A,
            ' so typing that number in the dialog is refused.
            Consulta("Insert Into Pagar (PagarNr, PVendaNr, ColaboradorNr, ComprovanteTP, ComprovanteSerie, ComprovanteNr, ComprovanteDT, ComprovanteVl) Values (@p0, 1, @p1, 4, 'A', @p2, @p3, 1)", nr + 1, c.Colaborador, "X" & c.Marca, Today)
            ' Moves the Pagar counter past nr + 1, the record just inserted, so the agreement
            ' saved through the screen takes a new number.
            Consulta("Update Contadores Set Contador=@p0 Where PVendaNr=0 And Doc='Pagar' And Contador<=@p0", nr + 2)
            Using f As New AGE.Pagadoria
                Dim g = PagadoriaAbertos(f, c)
                ' Selects every open title of the supplier, all of which go into the agreement.
                For Each r As DataGridViewRow In g.Rows : r.Selected = True : Next
                Dim vistos As New List(Of String)
                ' The first step only reads what the dialog opened with. The steps then type
                ' series A, the number in use (refused), the free number, plan, cost centre and
                ' payment method, and finally press Gerar and Gravar.
                Dim msgs = NaJanela("Pagar", Sub() Chama(f, "ShowAcordo", f.Controls("Result").Controls("Botoeira").Controls("Acordo")), DialogResult.Yes,
                                    Sub(d) vistos.AddRange({d.Controls("Comprovante").Text, d.Controls("ComprovanteTP").Text, d.Controls("ComprovanteVl").Text}),
                                    Tecla("ComprovanteSerie", "A"), Tecla("ComprovanteNr", "X" & c.Marca), Tecla("ComprovanteNr", c.Marca), Tecla("Plano", c.Plano),
                                    Tecla("CDCNr", c.CDC), Tecla("FormaPagtoNr", c.Forma),
                                    Sub(d) Chama(d, "cmdGerar_Click", d.Controls("cmdGerar"), EventArgs.Empty),
                                    Sub(d) Chama(d, "cmdGravar_Click", d.Controls("cmdGravar"), EventArgs.Empty))
                ' The dialog opens as document Acordo, type 4, with the titles' total of 500,00.
                Assert.Equal({"Acordo", "4", "500,00"}, vistos)
                ' The only message is the refusal of the number in use; the save itself shows
                ' none.
                Assert.Equal({"Comprovante existente."}, msgs)
                Dim acordo = CInt(Consulta("Select PagarNr From Pagar Where ComprovanteNr=@p0 And ComprovanteTP=4", c.Marca))
                ' Both original installments now carry the agreement's number in AcordoNr.
                Assert.Equal(2, CInt(Consulta("Select Count(*) From PGTitulos Where PagarNr=@p0 And AcordoNr=@p1", nr, acordo)))
                Assert.Equal(500D, CDec(Consulta("Select Sum(Valor) From PGTitulos Where PagarNr=@p0", acordo)))
                ' The reloaded search shows only the agreement's installments.
                Assert.True(g.Rows.Cast(Of DataGridViewRow).All(Function(r) CInt(r.Cells("PagarNr").Value) = acordo))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>Pagadoria swaps the account of the selected titles and the project and cost centre of
    ''' their payable, each in its dialog (EditControl); a swap with no account given is refused.</summary>
    <Fact>
    Sub PagadoriaTrocaContaProjetoECentroDeCusto()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim conta = CInt(Consulta("Insert Into PlanoConta (ContaContabil, Descricao, Plano) Values (@p0, 'Fornecedores', '0'); Select SCOPE_IDENTITY()", c.Marca))
        Dim projeto = CInt(Consulta("Insert Into Projeto (Projeto, DSProjeto) Values (@p0, 'Obra'); Select SCOPE_IDENTITY()", c.Marca))
        Try
            Dim nr = Pagavel(c, 2)
            Using f As New AGE.Pagadoria
                Dim g = PagadoriaAbertos(f, c)
                ' Rows(1) is selected; both installments of the payable are then checked.
                g.Rows(1).Selected = True
                Dim h = f.Controls("Header"), d = f.Controls("Dialog")
                Assert.True(d.Controls("TrocaConta").Enabled AndAlso h.Controls("TrocaProjeto").Enabled AndAlso h.Controls("TrocaCDC").Enabled)
                ' The account swap with no account typed is refused.
                Assert.Equal({"Necessário informar ao menos uma Conta."}, NaEdicao("cmdTrocar", "", "", Sub() Chama(f, "ShowEditControl", d.Controls("TrocaConta"))))
                Assert.Equal({"Conta(s) trocada(s) com sucesso."}, NaEdicao("cmdTrocar", "CTTransacaoNr", conta, Sub() Chama(f, "ShowEditControl", d.Controls("TrocaConta"))))
                Assert.Equal(2, CInt(Consulta("Select Count(*) From PGTitulos Where PagarNr=@p0 And CTTransacaoNr=@p1", nr, conta)))
                ' The grid's account column now shows the swapped account's code, Marca.
                Assert.Equal(c.Marca, g.Rows(0).Cells("CTTransacao").Value)
                Assert.Equal({"Projeto(s) trocado(s) com sucesso."}, NaEdicao("cmdTrocar", "ProjetoNr", projeto, Sub() Chama(f, "ShowEditControl", h.Controls("TrocaProjeto"))))
                Assert.Equal(projeto, CInt(Consulta("Select ProjetoNr From Pagar Where PagarNr=@p0", nr)))
                Assert.Equal({"CDC(s) trocado(s) com sucesso."}, NaEdicao("cmdTrocar", "CDCNr", c.CDC, Sub() Chama(f, "ShowEditControl", h.Controls("TrocaCDC"))))
                Assert.Equal(c.CDC, CInt(Consulta("Select CDCNr From Pagar Where PagarNr=@p0", nr)))
            End Using
        Finally
            Remove(c)
            Consulta("Delete From PlanoConta Where ContaContabilNr=@p0; Delete From Projeto Where ProjetoNr=@p1", conta, projeto)
        End Try
    End Sub

    ''' <summary>Runs acao (a report button) while a timer picks the first report of the list it shows
    ''' (Enter, through the list's ProcessCmdKey) and closes the report window, keeping the rows it
    ''' showed; returns them.</summary>
    Private Function NoRelatorio(acao As Action, vistas As List(Of String)) As DataTable
        ' escolhidas records the lists already answered with Enter, so each list gets Enter only
        ' once across ticks. linhas stays Nothing when no report window appears.
        Dim linhas As DataTable = Nothing, escolhidas As New List(Of Form)
        Using t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   For Each w In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible).ToList
                                       ' The report list is recognised by its type name ETLBrowse
                                       ' or its form name FBrowse.
                                       If (w.GetType.Name = "ETLBrowse" OrElse w.Name = "FBrowse") AndAlso Not escolhidas.Contains(w) Then
                                           escolhidas.Add(w)
                                           ' Chosen from the message loop: the report it opens is modal.
                                           Dim lista = w
                                           w.BeginInvoke(Sub() Chama(lista, "ProcessCmdKey", New Message, Keys.Return))
                                       ElseIf w.Name = "FReport" Then
                                           ' Keeps the table bound to the report's Cabecalho grid
                                           ' before closing it; Single demands exactly one such
                                           ' grid.
                                           linhas = CType(w.Controls.Find("Cabecalho", True).OfType(Of DataGridView).Single.DataSource, DataTable)
                                           w.Close()
                                       End If
                                   Next
                               End Sub
            t.Start()
            vistas.AddRange(Mensagens(acao))
        End Using
        ' Returns the rows taken from the last report window seen.
        Return linhas
    End Function

    ''' <summary>A receivable of two installments of 200 paid by boleto (c.Forma) into c.Conta, the
    ''' account issuing boletos (wallet 109, nosso número from 100), company 1 mailing through the SMTP
    ''' stand-in and Personal 4000 pointing to a folder of its own; returns the receivable's number.</summary>
    Private Function Cobravel(c As Cadastro, pasta As String) As Integer
        ' Makes c.Conta the account issuing boletos for payment method c.Forma. NossoNumA 100
        ' means the boletos issued here number from 101.
        Consulta("Update BancoConta Set BOFormaPagtoNr=@p0, Cedente='Empresa Modelo Ltda', CNPJCedente='12345678000195', Carteira='109', NossoNumA=100 Where BancoContaNr=@p1", c.Forma, c.Conta)
        Consulta("Update PVenda Set SMTP='127.0.0.1', PortaSMTP=@p0, Email='cobranca@empresa.example', SMTPAutent=0, SMTPTLS=0 Where PVendaNr=1", CInt(Environment.GetEnvironmentVariable("AGE_SMTP_PORT")))
        IO.Directory.CreateDirectory(IO.Path.Combine(pasta, "CNABREM"))
        ' Personal 4000 holds the folder used for boleto files. Each test sets its own folder here
        ' and resets the value in Finally.
        Consulta("Update Personal Set Personalizacao=@p0 Where PersonalNr=4000", pasta)
        ' Takes the next free ReceberNr directly, and the counter below is moved past it.
        Dim nr = CInt(Consulta("Select IsNull(Max(ReceberNr),0)+1 From Receber"))
        ' The counter the program numbers receivables from moves past it.
        Consulta("Update Contadores Set Contador=@p0+1 Where PVendaNr=0 And Doc='Receber' And Contador<=@p0", nr)
        Consulta("Insert Into Receber (ReceberNr, PVendaNr, ColaboradorNr, ComprovanteTP, ComprovanteNr, ComprovanteDT, ComprovanteVL, Referencia) Values (@p0, 1, @p1, 2, @p2, @p3, 400, 'Venda cobrança')", nr, c.Colaborador, c.Marca, Today.AddDays(-5))
        For p = 1 To 2
            ' Installment p of 200 falls due today plus 30 × p: the first at 30 days, the second
            ' at 60. Both carry the fine 2 and JuroDia 0,0333.
            Consulta("Insert Into RCTitulos (ReceberNr, Parcela, TituloTP, TituloNr, Emissao, Vencimento, Valor, Multa, JuroDia, Descontopg, DiasLimite, FormaPagtoNr, BancoContaNr) Values (@p0, @p1, 1, @p2, @p3, @p4, 200, 2, 0.0333, 0, 0, @p5, @p6)",
                     nr, p, $"{c.Marca}/{p}", Today.AddDays(-5), Today.AddDays(30 * p), c.Forma, c.Conta)
        Next
        Return nr
    End Function

    ''' <summary>Shows Cobranca and searches the customer's titles to receive in company 1; returns its grid.</summary>
    Private Function CobrancaAReceber(f As Form, c As Cadastro) As DataGridView
        Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
        Digita(f, "PVendaNr", "1")
        Digita(f, "ColaboradorNr", c.Colaborador)
        ' A Receber lists the customer's open titles of company 1 in FGrade.
        Assert.Empty(Mensagens(Sub() Chama(f, "cmdAReceber_Click", f.Controls("cmdAReceber"), EventArgs.Empty)))
        Return CType(f.Controls("FGrade"), DataGridView)
    End Function

    ''' <summary>Runs acao while a timer, in the dialog nome it opens, runs each step (typing a field or
    ''' pressing a button) and then closes the dialog if still open; every message box gets resposta.</summary>
    Private Function NaJanela(nome As String, acao As Action, resposta As DialogResult, ParamArray passos() As Action(Of Form)) As List(Of String)
        ' passo is the next step to run. ocupado makes a tick return while an earlier step is
        ' still running, since a message box shown by that step lets the timer tick again inside
        ' it.
        Dim passo = 0, ocupado = False
        Using t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   Dim d = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = nome AndAlso x.Visible)
                                   ' Ticks before the dialog shows, or after it closes, do
                                   ' nothing.
                                   If d Is Nothing OrElse ocupado Then Return
                                   ocupado = True
                                   ' One step runs per tick, 150 ms apart. After the last step,
                                   ' each tick presses lbClose until the dialog is gone.
                                   If passo < passos.Length Then passos(passo)(d) Else Chama(d, "lbClose_Click", d.Controls("lbClose"), EventArgs.Empty)
                                   passo += 1
                                   ocupado = False
                               End Sub
            t.Start()
            Return Mensagens(acao, resposta)
        End Using
    End Function

    ''' <summary>Cobranca's settle button on the selected titles, steps run in its CRBaixa dialog.</summary>
    Private Function NaBaixaCobranca(f As Form, resposta As DialogResult, ParamArray passos() As Action(Of Form)) As List(Of String)
        ' Opens CRBaixa from Cobranca's Baixar for the titles selected in the grid; resposta
        ' answers every message box.
        Return NaJanela("CRBaixa", Sub() Chama(f, "cmdBaixarS_Click", f.Controls("cmdBaixarS"), EventArgs.Empty), resposta, passos)
    End Function

    Private Shared Function Tecla(campo As String, valor As String) As Action(Of Form)
        Return Sub(d As Form)
                   Dim x = d.Controls(campo)
                   If Not x.Enabled Then Return ' a disabled field takes no typing
                   x.Focus()
                   x.Text = valor
                   ' Leaves the field forward as Tab does, so its validation runs before the next
                   ' step.
                   d.SelectNextControl(x, True, True, False, True)
               End Sub
    End Function

    ''' <summary>
    ''' The step that presses CRBaixa's Baixar, shared by the tests that settle titles.
    ''' </summary>
    Private Shared ReadOnly Baixa As Action(Of Form) = Sub(d) Chama(d, "cmdBaixar_Click", d.Controls("cmdBaixar"), EventArgs.Empty)

    ''' <summary>Cobranca settles a title through CRBaixa: a receipt dated tomorrow is refused, one above
    ''' the amount due asks to confirm the gain (answered No, nothing is posted), the amount due settles
    ''' it with its bank movement in the account's pending balance.</summary>
    <Fact>
    Sub CobrancaBaixaTituloERecusaDataFuturaEValorAcima()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "baixa-" & c.Marca)
        Try
            Dim nr = Cobravel(c, pasta)
            Using f As New AGE.Cobranca
                Dim g = CobrancaAReceber(f, c)
                Dim seleciona = Sub()
                                    Dim r = g.Rows.Cast(Of DataGridViewRow).First(Function(x) CDec(x.Cells("Parcela").Value) = 1)
                                    g.ClearSelection()
                                    ' Makes the first visible cell of installment 1 current and
                                    ' selects only that row, the title Baixar acts on.
                                    g.CurrentCell = r.Cells.Cast(Of DataGridViewCell).First(Function(x) x.Visible)
                                    r.Selected = True
                                End Sub
                seleciona()
                ' Tomorrow is refused as soon as the date is left. The receipt of 250 against 200
                ' due asks to confirm the gain, answered No, so nothing is posted.
                Assert.Equal({"Data Recebimento não deve ser maior do que Hoje.", "Confirma baixa com ganho financeiro?"},
                             NaBaixaCobranca(f, DialogResult.No, Tecla("RecebidoEm", Today.AddDays(1).ToString("dd/MM/yyyy")), Tecla("RecebidoEm", Today.ToString("dd/MM/yyyy")), Tecla("ValorRecebido", "250,00"), Baixa))
                Assert.True(IsDBNull(Titulo(nr, 1, "RecebidoEm")))
                ' No movement was written on the account.
                Assert.Equal(0, CInt(Consulta("Select Count(*) From BancoMV Where BancoContaNr=@p0", c.Conta)))

                seleciona()
                ' Every box gets Yes this time, and the amount due of 200 settles the title.
                Assert.Equal({"Confirma a baixa?"}, NaBaixaCobranca(f, DialogResult.Yes, Tecla("ValorRecebido", "200,00"), Baixa))
                Assert.Equal(Today, CDate(Titulo(nr, 1, "RecebidoEm")))
                Assert.Equal(200D, CDec(Titulo(nr, 1, "ValorRecebido")))
                Assert.Equal(200D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=@p0", Titulo(nr, 1, "OPBancariaNr"))))
                ' Not compensated, the 200 waits in Vinculado.
                Assert.Equal(200D, CDec(Consulta("Select Vinculado From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Assert.True(IsDBNull(Titulo(nr, 2, "RecebidoEm")))
            End Using
        Finally
            Consulta("Update Personal Set Personalizacao='' Where PersonalNr=4000")
            Remove(c)
        End Try
    End Sub

    ''' <summary>Cobranca cancels an issued boleto (two confirmations; the title loses its nosso número),
    ''' marks and unmarks it for protest, exports its search to a workbook and prints its report.</summary>
    <Fact>
    Sub CobrancaCancelaBoletoProtestaExcelERelatorio()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "cancela-" & c.Marca)
        ' Takes the highest payment method named Boleto, or 0 when none exists.
        Dim boleto = CInt(Consulta("Select IsNull(Max(FormaPagtoNr),0) From FormaPagto Where FormaPagto='Boleto'"))
        ' When no Boleto method existed, one is created and deleted again in Finally.
        Dim criouBoleto = boleto = 0
        Try
            If criouBoleto Then boleto = CInt(Consulta("Insert Into FormaPagto (FormaPagto, ExigeDoc) Values ('Boleto', 0); Select SCOPE_IDENTITY()"))
            Dim nr = Cobravel(c, pasta)
            ' Gives installment 1 nosso número 101 and its document under the Boleto method, as an
            ' issued boleto.
            Consulta("Update RCTitulos Set NossoNum=101, FormaPagtoDoc='101', FormaPagtoNr=@p1 Where ReceberNr=@p0 And Parcela=1", nr, boleto)
            Using f As New AGE.Cobranca
                Dim g = CobrancaAReceber(f, c)
                Dim r = g.Rows.Cast(Of DataGridViewRow).First(Function(x) CDec(x.Cells("Parcela").Value) = 1)
                g.CurrentCell = r.Cells.Cast(Of DataGridViewCell).First(Function(x) x.Visible)
                ' The cancellation asks twice and then reminds the user to cancel at the bank as
                ' well. All three boxes get Yes.
                Assert.Equal({"Confirma o cancelamento do Boleto?", "Tem certeza do cancelamento do Boleto?", "Se ainda não cancelou no Banco, não esqueça de cancelar."},
                             Mensagens(Sub() Chama(f, "cmdCancelaBoleto_Click", f.Controls("cmdCancelaBoleto"), EventArgs.Empty), DialogResult.Yes))
                Assert.True(IsDBNull(Titulo(nr, 1, "NossoNum")))
                Assert.True(IsDBNull(Titulo(nr, 1, "FormaPagtoDoc")))
                ' Protest marks the open title, and pressed again takes the mark off.
                Assert.Empty(Mensagens(Sub() Chama(f, "cmdProtestar_Click", f.Controls("cmdProtestar"), EventArgs.Empty)))
                Assert.True(CBool(Titulo(nr, 1, "EProtesto")))
                Assert.Empty(Mensagens(Sub() Chama(f, "cmdProtestar_Click", f.Controls("cmdProtestar"), EventArgs.Empty)))
                Assert.False(CBool(Titulo(nr, 1, "EProtesto")))

                ' Exporting the search writes one workbook and shows no message.
                Assert.Single(Planilhas(Sub() Assert.Empty(Mensagens(Sub() Chama(f, "cmdExportar_Click", f.Controls("cmdExportar"), EventArgs.Empty)))))

                ' The report of the search: the customer's two titles to receive.
                Assert.True(f.Controls("cmdReport").Enabled)
                Dim msgs As New List(Of String)
                ' The report button is clicked through PerformClick. NoRelatorio picks the first
                ' report and returns its rows.
                Dim rel = NoRelatorio(Sub() CType(f.Controls("cmdReport"), Button).PerformClick(), msgs)
                Assert.Empty(msgs)
                ' The report's rows sum the two titles: 200 + 200 = 400.
                Assert.Equal(400D, rel.Rows.Cast(Of DataRow).Sum(Function(x) CDec(x("Valor"))))
            End Using
        Finally
            Consulta("Update Personal Set Personalizacao='' Where PersonalNr=4000")
            Remove(c)
            If criouBoleto Then Consulta("Delete From FormaPagto Where FormaPagtoNr=@p0", boleto)
        End Try
    End Sub

    ''' <summary>Cobranca's print button shows the result grid in the print preview (after the printer dialog).</summary>
    <Fact>
    Sub CobrancaMostraAGradeNaVisualizacaoDeImpressao()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "imprime-" & c.Marca)
        Try
            Cobravel(c, pasta)
            Using f As New AGE.Cobranca
                CobrancaAReceber(f, c)
                ' Visualizacao returns the names of the dialogs shown and the number of preview
                ' pages.
                Dim v As (Dialogos As List(Of String), Paginas As Integer)
                Assert.Empty(Mensagens(Sub() v = Visualizacao(Sub() CType(f.Controls("cmdPrint"), Button).PerformClick())))
                ' The printer dialog comes first, then the print preview.
                Assert.Equal({"DialogForm", "PrintPreviewDialog"}, v.Dialogos)
                Assert.Equal(1, v.Paginas)
            End Using
        Finally
            Consulta("Update Personal Set Personalizacao='' Where PersonalNr=4000")
            Remove(c)
        End Try
    End Sub

    ''' <summary>Cobranca's agreement: the open titles selected are renegotiated as a new receivable
    ''' (document Acordo, their total), entered in the Receber dialog it opens (a document number in
    ''' use is refused); they carry its number and leave the open titles.</summary>
    <Fact>
    Sub CobrancaFazAcordoDosTitulosEmAberto()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "acordo-" & c.Marca)
        Try
            Dim nr = Cobravel(c, pasta)
            ' An agreement of the customer's with the number X<marca>: the new one may not take it.
            Consulta("Insert Into Receber (ReceberNr, PVendaNr, ColaboradorNr, ComprovanteTP, ComprovanteSerie, ComprovanteNr, ComprovanteDT, ComprovanteVL) Values (@p0, 1, @p1, 4, 'A', @p2, @p3, 1)", nr + 1, c.Colaborador, "X" & c.Marca, Today)
            Consulta("Update Contadores Set Contador=@p0 Where PVendaNr=0 And Doc='Receber' And Contador<=@p0", nr + 2)
            Using f As New AGE.Cobranca
                Dim g = CobrancaAReceber(f, c)
                Assert.True(f.Controls("cmdAcordo").Enabled)
                For Each r As DataGridViewRow In g.Rows : r.Selected = True : Next
                Dim vistos As New List(Of String)
                ' The first step reads the dialog's document, type, value, customer name and
                ' whether the series field is enabled. The steps then type the fields, with the
                ' number in use before the free one, and press Gerar and Gravar.
                Dim msgs = NaJanela("Receber", Sub() Chama(f, "cmdAcordo_Click", f.Controls("cmdAcordo"), EventArgs.Empty), DialogResult.Yes,
                                    Sub(d) vistos.AddRange({d.Controls("Comprovante").Text, d.Controls("ComprovanteTP").Text, d.Controls("ComprovanteVl").Text, d.Controls("Colaborador").Text, CStr(d.Controls("ComprovanteSerie").Enabled)}),
                                    Tecla("ComprovanteSerie", "A"), Tecla("ComprovanteNr", "X" & c.Marca), Tecla("ComprovanteNr", c.Marca), Tecla("Plano", c.Plano), Tecla("DTPrimeira", Today.AddDays(10).ToString("dd/MM/yyyy")),
                                    Tecla("CDCNr", c.CDC), Tecla("FormaPagtoNr", c.Forma),
                                    Sub(d) Chama(d, "cmdGerar_Click", d.Controls("cmdGerar"), EventArgs.Empty),
                                    Sub(d) Chama(d, "cmdGravar_Click", d.Controls("cmdGravar"), EventArgs.Empty))
                ' The dialog opens as Acordo, type 4, 400,00 (two titles of 200), for the customer
                ' of Cobravel, with the series field enabled.
                Assert.Equal({"Acordo", "4", "400,00", "Cliente " & c.Marca, "True"}, vistos)
                Dim acordo = CInt(Consulta("Select ReceberNr From Receber Where ComprovanteNr=@p0 And ComprovanteTP=4", c.Marca))
                Assert.Equal({"Comprovante existente."}, msgs)
                Assert.Equal(2, CInt(Consulta("Select Count(*) From RCTitulos Where ReceberNr=@p0 And AcordoNr=@p1", nr, acordo)))
                Assert.Equal(400D, CDec(Consulta("Select Sum(Valor) From RCTitulos Where ReceberNr=@p0", acordo)))
                ' The agreement's first installment falls on the typed first date, today plus 10.
                Assert.Equal(Today.AddDays(10), CDate(Consulta("Select Min(Vencimento) From RCTitulos Where ReceberNr=@p0", acordo)))
                ' The search the dialog's callback reloads shows the agreement's installments in place of the titles.
                Assert.Equal(2, g.Rows.Count)
                Assert.True(g.Rows.Cast(Of DataGridViewRow).All(Function(r) CInt(r.Cells("ReceberNr").Value) = acordo))
            End Using
        Finally
            Consulta("Update Personal Set Personalizacao='' Where PersonalNr=4000")
            Remove(c)
        End Try
    End Sub

    ''' <summary>Cobranca swaps the account of the selected titles and the project and cost centre of
    ''' their receivable, each in its dialog (EditControl).</summary>
    <Fact>
    Sub CobrancaTrocaContaProjetoECentroDeCusto()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "troca-" & c.Marca)
        Dim conta = CInt(Consulta("Insert Into PlanoConta (ContaContabil, Descricao, Plano) Values (@p0, 'Clientes', '0'); Select SCOPE_IDENTITY()", c.Marca))
        Dim projeto = CInt(Consulta("Insert Into Projeto (Projeto, DSProjeto) Values (@p0, 'Obra'); Select SCOPE_IDENTITY()", c.Marca))
        Try
            Dim nr = Cobravel(c, pasta)
            Using f As New AGE.Cobranca
                Dim g = CobrancaAReceber(f, c)
                ' Makes the first visible cell of row 0 current and selects the row, so the swaps
                ' act on that title.
                g.CurrentCell = g.Rows(0).Cells.Cast(Of DataGridViewCell).First(Function(x) x.Visible)
                g.Rows(0).Selected = True
                Assert.True(f.Controls("TrocaConta").Enabled AndAlso f.Controls("TrocaProjeto").Enabled AndAlso f.Controls("TrocaCDC").Enabled)
                Assert.Equal({"Conta(s) trocada(s) com sucesso."}, NaEdicao("cmdTrocar", "CTTransacaoNr", conta, Sub() Chama(f, "ShowEditControl", f.Controls("TrocaConta"))))
                Assert.Equal(2, CInt(Consulta("Select Count(*) From RCTitulos Where ReceberNr=@p0 And CTTransacaoNr=@p1", nr, conta)))
                Assert.Equal(c.Marca, g.Rows(0).Cells("CTTransacao").Value)
                ' The project swap shows one message; its text is not checked here.
                Assert.Single(NaEdicao("cmdTrocar", "ProjetoNr", projeto, Sub() Chama(f, "ShowEditControl", f.Controls("TrocaProjeto"))))
                Assert.Equal(projeto, CInt(Consulta("Select ProjetoNr From Receber Where ReceberNr=@p0", nr)))
                Assert.Single(NaEdicao("cmdTrocar", "CDCNr", c.CDC, Sub() Chama(f, "ShowEditControl", f.Controls("TrocaCDC"))))
                Assert.Equal(c.CDC, CInt(Consulta("Select CDCNr From Receber Where ReceberNr=@p0", nr)))

                ' A leftover instalment (1.01) stays the current one: in the search rebuilt after an account
                ' swap, and in Receber opened by the Título button.
                Consulta("Insert Into RCTitulos (ReceberNr, Parcela, TituloTP, TituloNr, Emissao, Vencimento, Valor, Multa, JuroDia, Descontopg, DiasLimite, FormaPagtoNr, BancoContaNr) Values (@p0, 1.01, 1, @p1, @p2, @p3, 50, 2, 0.0333, 0, 0, @p4, @p5)",
                         nr, c.Marca & "/1.01", Today.AddDays(-5), Today.AddDays(35), c.Forma, c.Conta)
                ' A Receber searches again, so the leftover installment 1.01 shows.
                Assert.Empty(Mensagens(Sub() Chama(f, "cmdAReceber_Click", f.Controls("cmdAReceber"), EventArgs.Empty)))
                Dim sobra = g.Rows.Cast(Of DataGridViewRow).First(Function(x) CDec(x.Cells("Parcela").Value) = 1.01D)
                g.ClearSelection()
                g.CurrentCell = sobra.Cells.Cast(Of DataGridViewCell).First(Function(x) x.Visible)
                sobra.Selected = True
                Assert.Equal({"Conta(s) trocada(s) com sucesso."}, NaEdicao("cmdTrocar", "CTTransacaoNr", conta, Sub() Chama(f, "ShowEditControl", f.Controls("TrocaConta"))))
                ' The search rebuilt after the swap keeps the leftover as the current row.
                Assert.Equal(1.01D, CDec(g.CurrentRow.Cells("Parcela").Value))
                ' Título opens the title's receivable in a Receber screen, found below and closed
                ' in Finally.
                Assert.Empty(Mensagens(Sub() Chama(f, "cmdReceber_Click", f.Controls("cmdReceber"), EventArgs.Empty)))
                Dim rc = Application.OpenForms.Cast(Of Form).First(Function(x) x.Name = "Receber")
                Try
                    Assert.Equal(1.01D, CDec(CType(rc.Controls.Find("FGrade", True)(0), DataGridView).CurrentRow.Cells("Parcela").Value))
                Finally
                    rc.Close()
                End Try
            End Using
        Finally
            Consulta("Update Personal Set Personalizacao='' Where PersonalNr=4000")
            Remove(c)
            Consulta("Delete From PlanoConta Where ContaContabilNr=@p0; Delete From Projeto Where ProjetoNr=@p1", conta, projeto)
        End Try
    End Sub

    ''' <summary>Cobranca's titles picked as the user picks them: a click on the first and Shift+Down
    ''' select two, whose boletos are e-mailed (two mails with the PDF); a title without bank account
    ''' (BancoContaNr 0) clicked alone is settled, its account typed in CRBaixa.</summary>
    <Fact>
    Sub CobrancaEscolheTitulosComMouseEnviaEBaixaSemConta()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "escolhe-" & c.Marca)
        Dim caixa = IO.Path.Combine(Environment.GetEnvironmentVariable("AGE_DATA"), "mail", "new")
        Try
            Dim nr = Cobravel(c, pasta)
            ' Installment 3 has BancoContaNr 0, no bank account, so its account must be typed in
            ' CRBaixa.
            Consulta("Insert Into RCTitulos (ReceberNr, Parcela, TituloTP, TituloNr, Emissao, Vencimento, Valor, Multa, JuroDia, Descontopg, DiasLimite, FormaPagtoNr, BancoContaNr) Values (@p0, 3, 1, @p1, @p2, @p3, 200, 2, 0.0333, 0, 0, @p4, 0)",
                     nr, c.Marca & "/3", Today.AddDays(-5), Today.AddDays(90), c.Forma)
            Using f As New AGE.Cobranca
                Dim g = CobrancaAReceber(f, c)
                Dim clica = Sub(parcela As Integer)
                                Dim i = g.Rows.Cast(Of DataGridViewRow).First(Function(x) CDec(x.Cells("Parcela").Value) = parcela).Index
                                ' Clicks 5 pixels inside the first visible column's cell of the
                                ' installment's row, with the grid's own mouse handlers.
                                Dim r = g.GetCellDisplayRectangle(MeGrid.Grid.VisibleColumnsOf(g).First.Index, i, False)
                                Dim m As New MouseEventArgs(MouseButtons.Left, 1, r.X + 5, r.Y + 5, 0)
                                Chama(g, "OnMouseDown", m) : Chama(g, "OnMouseUp", m)
                            End Sub
                clica(1)
                ' Shift+Down extends the selection from the clicked row to the next one.
                Chama(g, "OnKeyDown", New KeyEventArgs(Keys.Shift Or Keys.Down))
                Assert.Equal({1D, 2D}, g.SelectedRows.Cast(Of DataGridViewRow).Select(Function(r) CDec(r.Cells("Parcela").Value)).OrderBy(Function(p) p))

                ' The boleto bank and account are typed in the fields ending in b before mailing.
                Digita(f, "BancoNrb", "341")
                Digita(f, "ContaBancariab", c.Marca.Substring(0, 6))
                Dim antes = If(IO.Directory.Exists(caixa), IO.Directory.GetFiles(caixa).ToList, New List(Of String))
                ' Confirming the mailing sends one mail per selected title; both boxes get Yes.
                Assert.Equal({"Confirma o envio do(s) boleto(s) por e-mail?", "E-Mail(s) enviado(s)!"}, Mensagens(Sub() Chama(f, "prnEmail_Click", f.Controls("prnEmail"), EventArgs.Empty), DialogResult.Yes))
                Dim novos = IO.Directory.GetFiles(caixa).Except(antes).Select(Function(m) IO.File.ReadAllText(m)).ToList
                Assert.Equal(2, novos.Count)
                Assert.True(novos.All(Function(m) m.Contains("To: cliente@example.com") AndAlso m.Contains("boleto.pdf")))

                clica(3)
                ' Only the account is typed in CRBaixa. The asserts show the movement landed on
                ' c.Conta while the title once had none.
                Assert.Equal({"Confirma a baixa?"}, NaBaixaCobranca(f, DialogResult.Yes, Tecla("ContaBancaria", c.Marca.Substring(0, 6)), Baixa))
                Assert.Equal(Today, CDate(Titulo(nr, 3, "RecebidoEm")))
                ' The settlement's movement is on the account typed in the dialog.
                Assert.Equal(c.Conta, CInt(Consulta("Select BancoContaNr From BancoMV Where OPBancariaNr=@p0", Titulo(nr, 3, "OPBancariaNr"))))
                Assert.True(IsDBNull(Titulo(nr, 1, "RecebidoEm")))
            End Using
        Finally
            Consulta("Update Personal Set Personalizacao='' Where PersonalNr=4000")
            Remove(c)
        End Try
    End Sub

    <Fact>
    Sub CobrancaEnviaBoletosPorEmailEGeraRemessa()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "boletos-" & c.Marca)
        ' The working directory is restored in Finally. The seeded-folder test asserts the
        ' remittance leaves it as it found it.
        Dim dir = Environment.CurrentDirectory
        Dim caixa = IO.Path.Combine(Environment.GetEnvironmentVariable("AGE_DATA"), "mail", "new")
        Try
            Dim nr = Cobravel(c, pasta)
            Using f As New AGE.Cobranca
                Dim g = CobrancaAReceber(f, c)
                Assert.Equal(2, g.Rows.Count)
                Digita(f, "BancoNrb", "341")
                Digita(f, "ContaBancariab", c.Marca.Substring(0, 6))
                For Each r As DataGridViewRow In g.Rows : r.Selected = True : Next

                ' Counts the files already in the mail folder, so exactly two new mails can be
                ' required.
                Dim antes = If(IO.Directory.Exists(caixa), IO.Directory.GetFiles(caixa).Length, 0)
                Assert.Equal({"Confirma o envio do(s) boleto(s) por e-mail?", "E-Mail(s) enviado(s)!"}, Mensagens(Sub() Chama(f, "prnEmail_Click", f.Controls("prnEmail"), EventArgs.Empty), DialogResult.Yes))
                ' Each of the two boletos took the next number after NossoNumA 100: 101 + 102 =
                ' 203.
                Assert.Equal(203D, CDec(Consulta("Select Sum(NossoNum) From RCTitulos Where ReceberNr=@p0 And NossoNum In (101, 102)", nr)))
                ' The account's counter ends at 103, past the two numbers given.
                Assert.Equal(103D, CDec(Consulta("Select NossoNumA From BancoConta Where BancoContaNr=@p0", c.Conta)))
                Dim mails = IO.Directory.GetFiles(caixa).Select(Function(m) IO.File.ReadAllText(m)).Where(Function(m) m.Contains("To: cliente@example.com") AndAlso m.Contains("boleto.pdf")).ToList
                ' The content filter reads every mail in the folder, including any left by earlier
                ' runs. That is why the exact count of two comes from the file count instead.
                Assert.True(mails.Count >= 2 AndAlso IO.Directory.GetFiles(caixa).Length - antes = 2)

                For Each r As DataGridViewRow In g.Rows : r.Selected = True : Next
                Dim msgs = Mensagens(Sub() Chama(f, "prnCnab_Click", f.Controls("prnCnab"), EventArgs.Empty), DialogResult.Yes)
                ' The remittance goes to pasta/CNABREM/341/<account>/<year>-<month>/00000001.txt.
                ' The month is not padded, since it is an Integer put into the string.
                Dim arquivo = IO.Path.Combine(pasta, "CNABREM", "341", c.Marca.Substring(0, 6), $"{Today.Year}-{Today.Month}", "00000001.txt")
                Assert.Equal("Confirma geração do CNAB?", msgs(0))
                Assert.StartsWith("CNAB gerado com sucesso.", msgs(1))
                Dim linhas = IO.File.ReadAllLines(arquivo)
                ' Four lines of 400 characters each for the two selected titles.
                Assert.Equal(4, linhas.Length)
                Assert.True(linhas.All(Function(l) l.Length = 400))
                Dim nn2 = CInt(Consulta("Select NossoNum From RCTitulos Where ReceberNr=@p0 And Parcela=2", nr))
                ' Substring(62, 8) holds positions 63 to 70, the nosso número written with eight
                ' digits. Single demands that exactly one detail line has installment 2's number.
                Dim detalhe = linhas.Single(Function(l) l.Substring(62, 8) = nn2.ToString("00000000"))
                ' Positions 121 to 126 hold the due date as ddMMyy. Installment 2 falls due at
                ' today plus 60.
                Assert.Equal(Today.AddDays(60).ToString("ddMMyy"), detalhe.Substring(120, 6))
                ' Positions 127 to 139 hold the value in cents over 13 digits: 200,00 gives 20000,
                ' padded to 0000000020000.
                Assert.Equal("0000000020000", detalhe.Substring(126, 13))
            End Using
        Finally
            Environment.CurrentDirectory = dir
            Consulta("Update Personal Set Personalizacao='' Where PersonalNr=4000")
            Remove(c)
        End Try
    End Sub

    ''' <summary>Pagadoria's titles picked as the user picks them: a click on the first and Shift+Down
    ''' select two (Mono's grid, bound to the search, kept the second alone), and Aprovar approves both.</summary>
    <Fact>
    Sub PagadoriaEscolheTitulosComMouseEAprova()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Dim nr = Pagavel(c, 2)
            Using f As New AGE.Pagadoria
                Dim g = PagadoriaAbertos(f, c)
                ' Clicks inside the first visible column of row 0 and extends the selection with
                ' Shift+Down, as the user does.
                Dim r = g.GetCellDisplayRectangle(MeGrid.Grid.VisibleColumnsOf(g).First.Index, 0, False)
                Dim m As New MouseEventArgs(MouseButtons.Left, 1, r.X + 5, r.Y + 5, 0)
                Chama(g, "OnMouseDown", m) : Chama(g, "OnMouseUp", m)
                ' The approval then reports two titles approved, and both are marked in the table.
                Chama(g, "OnKeyDown", New KeyEventArgs(Keys.Shift Or Keys.Down))
                Assert.Equal({"Confirma aprovação dos título(s) selecionado(s)?", "2 pagamento(s) aprovado(s) com sucesso!"},
                             Mensagens(Sub() Chama(f, "ShowAprovar", f.Controls("Result").Controls("Botoeira").Controls("Aprovar")), DialogResult.Yes))
                Assert.Equal(2, CInt(Consulta("Select Count(*) From PGTitulos Where PagarNr=@p0 And PagtoAprovado=1", nr)))
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>Cobranca settles a title 10 days late received yesterday (account: fine 2 %, 0,0333 % a
    ''' day, one day of grace): changing Recebido em computes 4,00 of fine and 0,53 of interest for 8 days
    ''' (CalcNMultas), kept in the title and its bank movement.</summary>
    <Fact>
    Sub CobrancaBaixaTituloAtrasadoComMultaEJuros()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        ' semente keeps Personal 4000's earlier value, which Finally writes back.
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "atraso-" & c.Marca), semente = Consulta("Select Personalizacao From Personal Where PersonalNr=4000")
        Try
            Dim nr = Cobravel(c, pasta)
            ' Installment 1 falls due 10 days ago and was issued 40 days ago.
            Consulta("Update RCTitulos Set Emissao=@p1, Vencimento=@p2 Where ReceberNr=@p0 And Parcela=1", nr, Today.AddDays(-40), Today.AddDays(-10))
            Using f As New AGE.Cobranca
                Dim g = CobrancaAReceber(f, c)
                Dim r = g.Rows.Cast(Of DataGridViewRow).First(Function(x) CDec(x.Cells("Parcela").Value) = 1)
                g.ClearSelection()
                g.CurrentCell = r.Cells.Cast(Of DataGridViewCell).First(Function(x) x.Visible)
                r.Selected = True
                ' Received yesterday, installment 1 is 9 days late; less the one day of grace,
                ' that leaves 8 days of interest.
                Assert.Equal({"Confirma a baixa?"}, NaBaixaCobranca(f, DialogResult.Yes, Tecla("RecebidoEm", Today.AddDays(-1).ToString("dd/MM/yyyy")), Baixa))
            End Using
            Assert.Equal(Today.AddDays(-1), CDate(Titulo(nr, 1, "RecebidoEm")))
            ' Fine: 200 × 2 % = 4,00.
            Assert.Equal(4D, CDec(Titulo(nr, 1, "vMulta")))
            ' Interest: 200 × 0,0333 % × 8 = 0,5328, rounded to 0,53. The receipt is 200 + 4 +
            ' 0,53 = 204,53.
            Assert.Equal(0.53D, CDec(Titulo(nr, 1, "vJuroDia")))
            Assert.Equal(204.53D, CDec(Titulo(nr, 1, "ValorRecebido")))
            Assert.Equal(204.53D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=@p0", Titulo(nr, 1, "OPBancariaNr"))))
        Finally
            Consulta("Update Personal Set Personalizacao=@p0 Where PersonalNr=4000", semente)
            Remove(c)
        End Try
    End Sub

    ''' <summary>Cobranca settles two late titles together (clicked and Shift+Down) with a fee of 2,50, received
    ''' yesterday: each title gets the date, its fine (4,00), its interest (8 and 18 days) and its amount due
    ''' (CalcNMultas' A receber), and leaves the titles to receive; one movement of the amount received and
    ''' the fee's movement are posted.</summary>
    <Fact>
    Sub CobrancaBaixaDoisTitulosAtrasadosJuntosComTarifa()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "juntos-" & c.Marca), semente = Consulta("Select Personalizacao From Personal Where PersonalNr=4000")
        Try
            Dim nr = Cobravel(c, pasta)
            ' Installment p falls due 10 × p days ago: installment 1 at 10 days, installment 2 at
            ' 20.
            Consulta("Update RCTitulos Set Emissao=@p1, Vencimento=DateAdd(day, -10*Parcela, @p2) Where ReceberNr=@p0", nr, Today.AddDays(-40), Today)
            Using f As New AGE.Cobranca
                Dim g = CobrancaAReceber(f, c)
                Dim rc = g.GetCellDisplayRectangle(MeGrid.Grid.VisibleColumnsOf(g).First.Index, 0, False)
                Dim m As New MouseEventArgs(MouseButtons.Left, 1, rc.X + 5, rc.Y + 5, 0)
                Chama(g, "OnMouseDown", m) : Chama(g, "OnMouseUp", m)
                Chama(g, "OnKeyDown", New KeyEventArgs(Keys.Shift Or Keys.Down))
                ' After the settlement the search reloads empty, so a second message reports that
                ' nothing was found.
                Assert.Equal({"Confirma a baixa?", "Nenhum resultado encontrado!."}, NaBaixaCobranca(f, DialogResult.Yes, Tecla("RecebidoEm", Today.AddDays(-1).ToString("dd/MM/yyyy")), Tecla("Tarifa", "2,50"), Baixa))
                Assert.Equal(0, g.Rows.Count)
            End Using
            For Each t In {(1, 0.53D), (2, 1.2D)}
                Assert.Equal(Today.AddDays(-1), CDate(Titulo(nr, t.Item1, "RecebidoEm")))
                ' Received yesterday, the titles are 9 and 19 days late. Less one day of grace
                ' that is 8 and 18 days: 200 × 0,0333 % × 8 = 0,53 and × 18 = 1,1988, rounded to
                ' 1,20. ValorRecebido of each title is 200 + 4 = 204.
                Assert.Equal({4D, t.Item2, 204D}, {CDec(Titulo(nr, t.Item1, "vMulta")), CDec(Titulo(nr, t.Item1, "vJuroDia")), CDec(Titulo(nr, t.Item1, "ValorRecebido"))})
            Next
            ' Both titles share a single bank operation.
            Assert.Equal(Titulo(nr, 1, "OPBancariaNr"), Titulo(nr, 2, "OPBancariaNr"))
            ' The shared movement is (200 + 4 + 0,53) + (200 + 4 + 1,20) = 409,73. The fee is
            ' posted apart, as the next assert shows.
            Assert.Equal(409.73D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=@p0", Titulo(nr, 1, "OPBancariaNr"))))
            Assert.Equal(-2.5D, CDec(Consulta("Select Valor From BancoMV Where BancoContaNr=@p0 And OperacaoTP=3", c.Conta)))
        Finally
            Consulta("Update Personal Set Personalizacao=@p0 Where PersonalNr=4000", semente)
            Remove(c)
        End Try
    End Sub

    ''' <summary>Receber's installment takes another bank and account through the look-up icon of its
    ''' Banco and Conta cells (VisualFind, view Cobrança): the bank picked clears the account, the account
    ''' picked is the one saved.</summary>
    <Fact>
    Sub ReceberEscolheBancoDaParcelaPelaLupa()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        ' A second account, of bank 1, numbered like c.Conta. It is deleted in Finally, after
        ' Remove.
        Dim outra = OutraConta(c)
        Try
            Using f As New AGE.Receber
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                ' The screen has its binding context before any look-up, as under the program's start (made
                ' by the look-up's list, Mono rebinds the screen's grid and its current row goes back to the first).
                Assert.NotNull(f.BindingContext)
                Dim nr = NovoReceber(f, c, c.Marca, Today.AddDays(-10), Today.AddDays(10))
                Seleciona(f, nr, 2)
                ' Cobrança shows the installment's bank and account columns in the grid.
                Chama(f, "cmdCobranca_Click", f.Controls("cmdCobranca"), EventArgs.Empty)
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                PelaLupa(f, "BancoNr", "1")
                ' Picking another bank empties the installment's account cell.
                Assert.Equal("", g.CurrentRow.Cells("ContaBancaria").FormattedValue)
                PelaLupa(f, "ContaBancaria", c.Marca.Substring(0, 6))
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                ' The saved installment points at the account of bank 1, not at c.Conta.
                Assert.Equal(outra, CInt(Titulo(nr, 2, "BancoContaNr")))
            End Using
        Finally
            Remove(c)
            Consulta("Delete From BancoConta Where BancoContaNr=@p0", outra)
        End Try
    End Sub

    ''' <summary>An account of bank 1 (made when missing) numbered after the register's mark; its BancoContaNr.</summary>
    Private Function OutraConta(c As Cadastro) As Integer
        Consulta("If Not Exists(Select 1 From Banco Where BancoNr=1) Insert Into Banco (BancoNr, Banco) Values (1, 'Banco do Brasil')")
        ' Same number as c.Conta but bank 1, so only the bank picked tells the two apart.
        Return CInt(Consulta("Insert Into BancoConta (BancoNr, PVendaNr, AgenciaNr, ContaBancaria, ContaDV, Saldo, Vinculado, Emitidos, Credito, Tipo) Values (1, 1, '0001', @p0, '1', 0, 0, 0, 0, 'Corrente'); Select SCOPE_IDENTITY()", c.Marca.Substring(0, 6)))
    End Function

    ''' <summary>Clicks the grid's cell of coluna in the current row, its look-up icon (VisualFind), and
    ''' double-clicks (as the window gets it: down, up, double click, up) the row of the list whose first cell shows valor.</summary>
    Private Sub PelaLupa(f As Form, coluna As String, valor As String)
        Dim g = CType(f.Controls("FGrade"), DataGridView), lista = CType(f.Controls("fgBrowse"), DataGridView)
        ' Clicks 5 pixels inside the column's cell in the current row, which shows the VisualFind
        ' icon the next assert requires.
        Dim rc = g.GetCellDisplayRectangle(g.Columns(coluna).Index, g.CurrentRow.Index, False)
        Dim m As New MouseEventArgs(MouseButtons.Left, 1, rc.X + 5, rc.Y + 5, 0)
        Chama(g, "OnMouseDown", m) : Chama(g, "OnMouseUp", m) : Chama(g, "OnMouseClick", m)
        Assert.True(f.Controls("VisualFind").Visible)
        ' VisualFind opens the list fgBrowse for the clicked column.
        Chama(f, "VisualFind_Click", f.Controls("VisualFind"), EventArgs.Empty)
        ' The list row whose first cell shows valor is the one picked.
        Dim celula = lista.GetCellDisplayRectangle(0, lista.Rows.Cast(Of DataGridViewRow).First(Function(x) x.Cells(0).FormattedValue.ToString = valor).Index, False)
        ' Packs the cell's centre into a mouse message's lParam: y in the high 16 bits, x in the
        ' low. For example, a cell at Left 10, Top 40, 100 wide and 20 high gives x 60 and y 50,
        ' so 50 × 65536 + 60 = 3276860.
        Dim ponto = New IntPtr((celula.Top + celula.Height \ 2) << 16 Or (celula.Left + celula.Width \ 2))
        ' Sends left button down, up, double click and up to the list's WndProc. wParam is 1 with
        ' the button down and 0 on each release.
        For Each msg In {&H201, &H202, &H203, &H202}
            Chama(lista, "WndProc", Message.Create(lista.Handle, msg, New IntPtr(If(msg = &H202, 0, 1)), ponto))
        Next
    End Sub

    ''' <summary>Pagar's installments take another bank through the look-up icon of their Banco cell (view
    ''' Pagadoria), which clears the account: saved (F5), installment 1, its account left empty, keeps none, and
    ''' installment 2 the account then picked through its Conta cell.</summary>
    <Fact>
    Sub PagarEscolheBancoDaParcelaPelaLupa()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim outra = OutraConta(c)
        Try
            Using f As New AGE.Pagar
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                Assert.NotNull(f.BindingContext) ' as in ReceberEscolheBancoDaParcelaPelaLupa
                Dim nr = NovoPagar(f, c)
                Assert.Empty(Digita(f, "PagarNr", nr))
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                For Each p In {1, 2}
                    ' Makes installment p current, switches to the Pagadoria columns and picks
                    ' bank 1 for it; its account cell empties each time.
                    g.CurrentCell = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Index > 0 AndAlso Val(r.Cells("Parcela").FormattedValue) = p).Cells("Parcela")
                    Chama(f, "cmdPagadoria_Click", f.Controls("cmdPagadoria"), EventArgs.Empty)
                    PelaLupa(f, "BancoNr", "1")
                    Assert.Equal("", g.CurrentRow.Cells("ContaBancaria").FormattedValue)
                Next
                PelaLupa(f, "ContaBancaria", c.Marca.Substring(0, 6))
                ' F5 saves through ProcessCmdKey, with no message shown.
                Assert.Empty(Mensagens(Sub() Chama(f, "ProcessCmdKey", New Message, Keys.F5)))
                ' Installment 1, with its account left empty, saves 0. Installment 2 saves the
                ' account picked by its Conta cell.
                Assert.Equal({0, outra}, {1, 2}.Select(Function(p) CInt(Parcela(nr, p, "BancoContaNr"))))
                Assert.Empty(Digita(f, "PagarNr", nr))
                ' Reloading the payable still shows installment 1 without an account.
                Assert.Equal("", g.Rows(1).Cells("ContaBancaria").FormattedValue)
            End Using
        Finally
            Remove(c)
            Consulta("Delete From BancoConta Where BancoContaNr=@p0", outra)
        End Try
    End Sub

    ''' <summary>Cobranca mails boletos and writes the remittance with the boleto folder the seed gives
    ''' (Boletos\, read from the program's folder) and no CNABREM folder yet: it is made, and the remittance
    ''' goes to Boletos\CNABREM\&lt;bank&gt;\&lt;account&gt;\&lt;yyyy-m&gt;, with no folder named after that path.</summary>
    <Fact>
    Sub CobrancaEnviaBoletosNaPastaSemeada()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "semeada-" & c.Marca)
        Dim dir = Environment.CurrentDirectory, semente = Consulta("Select Personalizacao From Personal Where PersonalNr=4000")
        Dim caixa = IO.Path.Combine(Environment.GetEnvironmentVariable("AGE_DATA"), "mail", "new")
        Try
            Cobravel(c, pasta)
            ' A relative folder, read against the working directory.
            Consulta("Update Personal Set Personalizacao='Boletos\' Where PersonalNr=4000")
            ' The working directory is set to pasta, so the relative Boletos folder resolves
            ' inside it.
            Environment.CurrentDirectory = pasta
            Using f As New AGE.Cobranca
                Dim g = CobrancaAReceber(f, c)
                Digita(f, "BancoNrb", "341")
                Digita(f, "ContaBancariab", c.Marca.Substring(0, 6))
                For Each r As DataGridViewRow In g.Rows : r.Selected = True : Next
                Dim antes = If(IO.Directory.Exists(caixa), IO.Directory.GetFiles(caixa).Length, 0)
                Assert.Equal({"Confirma o envio do(s) boleto(s) por e-mail?", "E-Mail(s) enviado(s)!"}, Mensagens(Sub() Chama(f, "prnEmail_Click", f.Controls("prnEmail"), EventArgs.Empty), DialogResult.Yes))
                Assert.Equal(2, IO.Directory.GetFiles(caixa).Length - antes)
                For Each r As DataGridViewRow In g.Rows : r.Selected = True : Next
                ' Only the confirmation is checked here. The file itself is checked at its
                ' expected path below.
                Assert.Equal("Confirma geração do CNAB?", Mensagens(Sub() Chama(f, "prnCnab_Click", f.Controls("prnCnab"), EventArgs.Empty), DialogResult.Yes)(0))
            End Using
            ' The remittance left the working directory where the test set it.
            Assert.Equal(pasta, Environment.CurrentDirectory)
            Assert.True(IO.File.Exists(IO.Path.Combine(pasta, "Boletos", "CNABREM", "341", c.Marca.Substring(0, 6), $"{Today.Year}-{Today.Month}", "00000001.txt")))
            ' Every path under pasta is cut after pasta and checked for a backslash. On a system
            ' whose separator is '/', such a name would be a single folder named after the whole
            ' Windows-style path.
            Assert.DoesNotContain(IO.Directory.GetDirectories(pasta, "*", IO.SearchOption.AllDirectories), Function(d) d.Substring(pasta.Length).Contains("\"))
        Finally
            Environment.CurrentDirectory = dir
            Consulta("Update Personal Set Personalizacao=@p0 Where PersonalNr=4000", semente)
            Remove(c)
        End Try
    End Sub

    ''' <summary>The boleto engine's typeable line for Itaú's published example (agency 1565, account
    ''' 13877-4, wallet 175, nosso número 12345678, due 09/03/2011, R$ 2.952,95), and the due-date
    ''' factor across its restart (9999 on 21/02/2025, 1000 again the next day).</summary>
    <Fact>
    Sub BoletoLinhaDigitavelDoExemploItau()
        Dim b As New ACBrLib.Boleto.ACBrBoleto()
        b.Config.Banco.Numero = "341"
        b.Config.Cedente.Agencia = "1565"
        b.Config.Cedente.Conta = "13877"
        Dim t As New ACBrLib.Boleto.Titulo With {.Carteira = "175", .NossoNumero = "12345678", .Vencimento = New Date(2011, 3, 9), .ValorDocumento = 2952.95D}
        ' RetornaLinhaDigitavel(0) reads the first included title, so the title must be included
        ' first.
        b.IncluirTitulos({t})
        Assert.Equal("34191.75124 34567.861561 51387.710000 3 49010000295295", b.RetornaLinhaDigitavel(0))
        ' The factor is checked on the last day before its restart and on the day after.
        Assert.Equal(9999, ACBrLib.Boleto.ACBrBoleto.FatorVencimento(New Date(2025, 2, 21)))
        Assert.Equal(1000, ACBrLib.Boleto.ACBrBoleto.FatorVencimento(New Date(2025, 2, 22)))
    End Sub

    ''' <summary>A return file line: the header (bank 341, agency and account) or a detail that
    ''' settles nosso número nn on today with the paid value and the fee, in the CNAB 400 layout.</summary>
    Private Shared Function LinhaRetorno(tipo As Char, agencia As String, conta As String, Optional nn As Integer = 0, Optional pago As Decimal = 0, Optional tarifa As Decimal = 0) As String
        Dim l = New String(" "c, 400).ToCharArray
        ' poe writes s at the 1-based position pos of the 400-character line, which is index pos −
        ' 1. Every position not written stays a space.
        Dim poe = Sub(pos As Integer, s As String) s.CopyTo(0, l, pos - 1, s.Length)
        poe(1, tipo)
        ' Type 0 is the header; any other type is written as a detail. Type 9 with empty agency
        ' and account is left blank after its first character.
        If tipo = "0"c Then
            poe(2, "2RETORNO01COBRANCA") : poe(27, agencia) : poe(33, conta) : poe(77, "341BANCO ITAU SA")
        Else
            ' The detail's nosso número takes eight digits at position 63, and again with a
            ' trailing 0 at position 86.
            poe(4, "12345678000195") : poe(18, agencia) : poe(24, conta) : poe(63, nn.ToString("00000000")) : poe(86, nn.ToString("00000000") & "0")
            ' Amounts are written in cents over 13 digits: a fee of 1,50 gives 150, padded to
            ' 0000000000150. The paid 198,50 at position 254 gives 0000000019850.
            poe(109, "06") : poe(111, Today.ToString("ddMMyy")) : poe(117, "DOC") : poe(176, (tarifa * 100).ToString("0000000000000"))
            poe(254, (pago * 100).ToString("0000000000000")) : poe(296, Today.ToString("ddMMyy"))
        End If
        Return New String(l)
    End Function

    <Fact>
    Sub CNABRetornoBaixaTituloPagoELancaTarifa()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "retorno-" & c.Marca)
        ' A five-digit account from 10000 to 99999, derived from Marca, which the header and
        ' detail lines carry as their account.
        Dim conta = (Math.Abs(c.Marca.GetHashCode()) Mod 90000 + 10000).ToString
        ' Takes the Boleto payment method, or 0 when the query finds none, in which case one is
        ' created below and deleted in Finally.
        Dim boleto = CInt(Consulta("Select FormaPagtoNr From FormaPagto Where FormaPagto='Boleto'"))
        Dim criouBoleto = boleto = 0
        Try
            If criouBoleto Then boleto = CInt(Consulta("Insert Into FormaPagto (FormaPagto, ExigeDoc) Values ('Boleto', 0); Select SCOPE_IDENTITY()"))
            Dim nr = Cobravel(c, pasta)
            ' The account takes the five-digit number, so the return file's account matches it.
            Consulta("Update BancoConta Set ContaBancaria=@p0 Where BancoContaNr=@p1", conta, c.Conta)
            Consulta("Update RCTitulos Set NossoNum=101, FormaPagtoNr=@p1 Where ReceberNr=@p0 And Parcela=1", nr, boleto)
            ' The return file holds a header, one detail settling nosso número 101 with 198,50
            ' paid and 1,50 fee, and a line of type 9.
            IO.File.WriteAllLines(IO.Path.Combine(pasta, "RET1.ret"), {LinhaRetorno("0"c, "1234", conta), LinhaRetorno("1"c, "1234", conta, 101, 198.5D, 1.5D), LinhaRetorno("9"c, "", "")})
            Using f As New AGE.CNABRetorno
                Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                ' The folder is given with a trailing separator, and the file name goes apart in
                ' ArqRet.
                f.Controls("DirArqRet").Text = pasta & IO.Path.DirectorySeparatorChar
                f.Controls("ArqRet").Text = "RET1.ret"
                Assert.Empty(Mensagens(Sub() Chama(f, "CarregaBoletos")))
                ' Loading the file shows the account read from it and one title.
                Assert.Equal(conta, f.Controls("ContaBancaria").Text)
                Assert.Equal("1", f.Controls("qTitulos").Text)
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                Assert.Equal(nr, CInt(g.Rows(0).Cells("ReceberNr").Value))
                ' Baixar is called through its ButtonArea handler with a left click. The message
                ' reports the count and asks about another file, answered Yes.
                Assert.Equal({"1 Título(s) baixado(s) com sucesso." & vbCr & "Deseja baixar outro arquivo retorno?"},
                             Mensagens(Sub() Chama(f, "cmdBaixar_ClickButtonArea", f.Controls("cmdBaixar"), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)), DialogResult.Yes))
            End Using
            Assert.Equal(Today, CDate(Titulo(nr, 1, "RecebidoEm")))
            ' The title records 200: the 198,50 paid plus the 1,50 fee.
            Assert.Equal(200D, CDec(Titulo(nr, 1, "ValorRecebido")))
            Assert.True(IsDBNull(Titulo(nr, 2, "RecebidoEm")))
            Assert.Equal(200D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=@p0", Titulo(nr, 1, "OPBancariaNr"))))
            Assert.Equal(-1.5D, CDec(Consulta("Select Valor From BancoMV Where BancoContaNr=@p0 And OperacaoTP=3", c.Conta)))
            ' Worked numbers: +200 received − 1,50 fee = 198,50 on the account's Saldo.
            Assert.Equal(198.5D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", c.Conta)))
        Finally
            Consulta("Update Personal Set Personalizacao='' Where PersonalNr=4000")
            Remove(c)
            If criouBoleto Then Consulta("Delete From FormaPagto Where FormaPagtoNr=@p0", boleto)
        End Try
    End Sub
#Region "Pagadoria: several titles paid together, a fee"
    ''' <summary>Approves the rows selected in Pagadoria, selects them again (approval leaves the first) and pays
    ''' them: its Baixar opens CPBaixa, where the fee tarifa is typed and Baixar pressed (closed after a
    ''' refusal); returns the messages shown.</summary>
    Private Function PagaNaPagadoria(f As Form, tarifa As String) As List(Of String)
        Dim b = f.Controls("Result").Controls("Botoeira"), g = CType(f.Controls.Find("FGrade", True)(0), DataGridView)
        ' The rows are saved before approving, and selected again afterwards.
        Dim linhas = g.SelectedRows.Cast(Of DataGridViewRow).ToList
        Mensagens(Sub() Chama(f, "ShowAprovar", b.Controls("Aprovar")), DialogResult.Yes)
        linhas.ForEach(Sub(r) r.Selected = True)
        Using t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   Dim d = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = "CPBaixa" AndAlso x.Visible)
                                   If d Is Nothing Then Return
                                   ' Stops the timer at the first sight of the dialog, so the fee
                                   ' is typed and Baixar pressed only once.
                                   t.Stop()
                                   d.Controls("Tarifa").Text = tarifa
                                   Chama(d, "BaixarLancamento", d.Controls("Baixar"))
                                   ' When the dialog is still open after Baixar, MeClose closes
                                   ' it, so ShowBaixa can return.
                                   If d.Visible Then Chama(d, "MeClose", d.Controls("MeClose"))
                               End Sub
            t.Start()
            Return Mensagens(Sub() Chama(f, "ShowBaixa", b.Controls("Baixar")), DialogResult.Yes)
        End Using
    End Function

    ''' <summary>Two titles paid together from Pagadoria: each gets the payment date, its amount and its fine,
    ''' one bank movement of their sum is posted, and they leave the titles to pay.</summary>
    <Fact>
    Sub PagadoriaPagaDoisTitulosJuntos()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Dim nr = Pagavel(c, 2)
            Using f As New AGE.Pagadoria
                Dim g = PagadoriaAbertos(f, c)
                ' Both installments are selected and paid in one settlement with no fee.
                For Each r As DataGridViewRow In g.Rows : r.Selected = True : Next
                ' PagaNaPagadoria approves, selects the rows again and pays; only the settlement's
                ' confirmation is shown.
                Assert.Equal({"Confirma a baixa?"}, PagaNaPagadoria(f, "0,00"))
                For p = 1 To 2
                    Assert.Equal(Today, CDate(Consulta("Select RecebidoEm From PGTitulos Where PagarNr=@p0 And Parcela=@p1", nr, p)))
                    Assert.Equal(250D, CDec(Consulta("Select ValorRecebido From PGTitulos Where PagarNr=@p0 And Parcela=@p1", nr, p)))
                    Assert.Equal(0D, CDec(Consulta("Select vMulta From PGTitulos Where PagarNr=@p0 And Parcela=@p1", nr, p)))
                Next
                ' The shared movement is the sum of both installments, negative as a payment:
                ' −(250 + 250) = −500.
                Assert.Equal(-500D, CDec(Consulta("Select Valor From BancoMV Where OPBancariaNr=(Select OPBancariaNr From PGTitulos Where PagarNr=@p0 And Parcela=1)", nr)))
                Assert.Equal(0, g.Rows.Count)
            End Using
        Finally
            Remove(c)
        End Try
    End Sub

    ''' <summary>A title paid from Pagadoria with a fee: the fee is posted as a compensated movement of the
    ''' account's fee operation and taken off the balance.</summary>
    <Fact>
    Sub PagadoriaPagaComTarifa()
        Assert.True(Login("admin", "admin"))
        Dim c = NovoCadastro()
        Try
            Dim nr = Pagavel(c, 1)
            Using f As New AGE.Pagadoria
                PagadoriaAbertos(f, c).Rows(0).Selected = True
                Assert.Equal({"Confirma a baixa?"}, PagaNaPagadoria(f, "3,50"))
            End Using
            Assert.Equal(250D, CDec(Consulta("Select ValorRecebido From PGTitulos Where PagarNr=@p0", nr)))
            Dim tarifa = Function(col As String) Consulta($"Select {col} From BancoMV Where BancoContaNr=@p0 And OperacaoTP=3", c.Conta)
            ' The fee is a movement of −3,50 with DC 1 on the account, compensated on today.
            Assert.Equal({-3.5D, 1D}, {CDec(tarifa("Valor")), CDec(tarifa("DC"))})
            Assert.Equal(Today, CDate(tarifa("Compensacao")))
            ' The payment of 250 is not compensated and stays out of Saldo, so only the fee leaves
            ' it: 0 − 3,50 = −3,50.
            Assert.Equal(-3.5D, CDec(Consulta("Select Saldo From BancoConta Where BancoContaNr=@p0", c.Conta)))
        Finally
            Remove(c)
        End Try
    End Sub
#End Region
End Class
