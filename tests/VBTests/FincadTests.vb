''' <summary>
''' The finance registers through their own handlers: payment methods, cost centres and their mask,
''' project groups and stoppage reasons.
''' </summary>
Public Class FincadTests
    ''' <summary>
    ''' Builds a label that differs on each run: the prefix, a space and the first eight hex digits
    ''' of a new GUID (the "N" format has no hyphens), so a two-letter prefix gives an 11-character
    ''' name. Tests find their own rows by this label and delete them afterwards.
    ''' </summary>
    Private Function Unico(prefixo As String) As String
        Return prefixo & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Types text into the field and leaves it, as the screen validates it (VDActiveControl).</summary>
    Private Function Digita(f As Form, campo As String, texto As String) As Boolean
        ' The field becomes the active control before its text is set, so VDActiveControl
        ' validates this field as the one being left. Its Boolean result is returned as it is: the
        ' tests expect True when the value is accepted and False when it is refused.
        f.ActiveControl = f.Controls(campo)
        f.Controls(campo).Text = texto
        Return Chama(f, "VDActiveControl")
    End Function

    Private Function Aviso(f As Form, campo As String) As String
        ' Reads the form's non-public instance field Noticia by reflection to reach its
        ' ErrorProvider. GetError returns an empty string when the control carries no error. If
        ' the field is renamed, GetField returns Nothing and this line throws.
        Dim n As ErrorProvider = f.GetType.GetField("Noticia", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
        Return n.GetError(f.Controls(campo))
    End Function

    <Fact>
    Sub FormaPagtoIncluiRecusaDuplicadaEmUsoNaoExclui()
        ' Every test first logs in as admin and asserts that the login succeeded, so a failed
        ' login stops the test before any screen opens.
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("FP")
        Using f = Abre(New AGE.FormaPagto)
            ' An empty list of messages from Grava means the save raised no notice at all.
            Assert.Empty(Grava(f, "FormaPagto", nome))
            Dim nr = Consulta("Select FormaPagtoNr From FormaPagto Where FormaPagto=@p0", nome)
            ' Saving the same name again must be refused, and the message must name the number
            ' that the first save assigned.
            Assert.Equal({"Forma de Pagamento já lançado com o nº " & nr}, Grava(f, "FormaPagto", nome))
            ' Puts the new payment method in use through a Receber row numbered -nr. The SQL
            ' negates the parameter, so the row cannot clash with positive receivable numbers and
            ' can be found again by the same expression.
            Consulta("Insert Into Receber (ReceberNr, PVendaNr, ColaboradorNr, FormaPagtoNr) Values (-@p0, 1, 0, @p0)", nr)
            ' The Finally block removes the blocking row even when the assertion fails; otherwise
            ' the payment method stays in use and the delete below cannot succeed.
            Try
                ' Two messages are expected in order: the confirmation, then the refusal that
                ' names the Receber holding this payment method.
                Assert.Equal({"Confirma exclusão da Forma de Pagamento?", "Receber Nº -" & nr & ", contém esta Forma de Pagamento"}, Exclui(f, Linha(f, "FormaPagto", nome)))
            Finally
                Consulta("Delete From Receber Where ReceberNr=-@p0", nr)
            End Try
            ' Once the blocking row is gone, the same delete must succeed. The two asserts below
            ' check both the table and the screen's grid.
            Exclui(f, Linha(f, "FormaPagto", nome))
            Assert.Null(Consulta("Select FormaPagtoNr From FormaPagto Where FormaPagtoNr=@p0", nr))
            Assert.Null(Linha(f, "FormaPagto", nome))
        End Using
    End Sub

    <Fact>
    Sub CentroCustoDoisNiveisNaMascara()
        Assert.True(Login("admin", "admin"))
        ' Keeps each digit 0 to 9 that starts no CDC code. The first free digit becomes a fresh
        ' level-1 code and the second a code with no parent. For example, if codes start with 0, 1
        ' and 2, then d is "3" and semPai is "4". With fewer than two free digits, livres(1)
        ' throws.
        Dim livres = "0123456789".Select(Function(c) c.ToString).Where(Function(c) CInt(Consulta("Select Count(*) From CDC Where CDC Like @p0", c & "%")) = 0).ToList
        Dim d = livres(0), semPai = livres(1)
        Using f = Abre(New AGE.CentroCusto)
            ' Level 1 is saved before level 2 (d & ".01"), because a child code is accepted only
            ' when its parent already exists.
            Assert.True(Digita(f, "CDC", d))
            Assert.Empty(Grava(f, "DSCDC", "Nível 1"))
            Assert.True(Digita(f, "CDC", d & ".01"))
            Assert.Empty(Grava(f, "DSCDC", "Nível 2"))
            Assert.Equal("Nível 2", Consulta("Select DSCDC From CDC Where CDC=@p0", d & ".01"))
            ' "d.1" breaks the #.## mask, which needs two digits at the second level. The refusal
            ' reaches the user as the ErrorProvider text read by Aviso.
            Assert.False(Digita(f, "CDC", d & ".1"))
            Assert.Equal("Centro de Custo " & d & ".1, não esta no formato correto." & vbCr & "Formato #.##, onde # deve ser um número de 0 a 9.", Aviso(f, "CDC"))
            ' The second level is well formed here, but its first-level parent, the free digit
            ' semPai, was never saved, so the code is refused.
            Assert.False(Digita(f, "CDC", semPai & ".01"))
            Assert.Equal("Centro de Custo " & semPai & ".01, não possuí Conta Antecessora.", Aviso(f, "CDC"))
            ' A third level is refused because the mask has only two. No message is checked, only
            ' the refusal.
            Assert.False(Digita(f, "CDC", d & ".01.0001"))
            ' Clears the refused input, so the grid operations below start from a screen that is
            ' not in the middle of an entry.
            Chama(f, "CancelInput")
            ' A parent that still has a child cannot be deleted; the second message gives the
            ' reason, and the next line shows the row is still there.
            Assert.Equal({"Confirma exclusão do Centro de Custo?", "CDC possuí Conta(s) sucessora."}, Exclui(f, Linha(f, "CDC", d)))
            Assert.NotNull(Consulta("Select CDCNr From CDC Where CDC=@p0", d))
            ' The child is deleted first and then the parent; the reverse order would hit the
            ' refusal shown above.
            Exclui(f, Linha(f, "CDC", d & ".01"))
            Exclui(f, Linha(f, "CDC", d))
            ' Concat(@p0, '%') matches the digit and everything below it, so a count of 0 shows
            ' that the whole test tree is gone.
            Assert.Equal(0, CInt(Consulta("Select Count(*) From CDC Where CDC Like Concat(@p0, '%')", d)))
        End Using
    End Sub

    <Fact>
    Sub GrupoPJIncluiEEmUsoNaoExclui()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("GP")
        Using f = Abre(New AGE.GrupoPJ)
            Assert.Empty(Grava(f, "Grupo", nome))
            Dim nr = Consulta("Select GrupoNr From GrupoPJ Where Grupo=@p0", nome)
            ' A project row pointing at the group's number puts the group in use. The project
            ' reuses the group's unique name, so it can be deleted by name.
            Consulta("Insert Into Projeto (Projeto, GrupoNr) Values (@p0, @p1)", nome, nr)
            Try
                Assert.Equal({"Confirma exclusão do Grupo?", "Projeto " & nome & ", esta cadastrado nesse grupo"}, Exclui(f, Linha(f, "Grupo", nome)))
            Finally
                ' Removed in Finally so that the group can still be deleted below even when the
                ' assertion fails.
                Consulta("Delete From Projeto Where Projeto=@p0", nome)
            End Try
            Exclui(f, Linha(f, "Grupo", nome))
            Assert.Null(Consulta("Select GrupoNr From GrupoPJ Where GrupoNr=@p0", nr))
        End Using
    End Sub

    <Fact>
    Sub ParalisacaoPJIncluiComResponsabilidade()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("PP")
        Using f = Abre(New AGE.ParalisacaoPJ)
            ' Responsibility 9 is refused when the field is left. Responsibility 2 is accepted and
            ' fills the description field Responsabilidade with "Cliente".
            Assert.False(Digita(f, "ResponsabilidadeNr", "9"))
            Assert.True(Digita(f, "ResponsabilidadeNr", "2"))
            Assert.Equal("Cliente", f.Controls("Responsabilidade").Text)
            Assert.Empty(Grava(f, "Paralisacao", nome))
            ' The saved row keeps the number 2, and the grid row shows its description rather than
            ' the number.
            Assert.Equal(2, CInt(Consulta("Select ResponsabilidadeNr From ParalisacaoPJ Where Paralisacao=@p0", nome)))
            Assert.Equal("Cliente", Linha(f, "Paralisacao", nome).Cells("Responsabilidade").Value)
            ' Deletes the row this test saved.
            Consulta("Delete From ParalisacaoPJ Where Paralisacao=@p0", nome)
        End Using
    End Sub

    ''' <summary>Paralisação PJ edits a reason after a refused save: the responsibility 9 (none) is refused
    ''' on Tab, Gravar asks for the reason, F3 clears, the row double-clicked takes another reason and
    ''' responsibility, Tab goes on to Suspende (the check box kept the refused field as its active
    ''' control and the program ended there) and Gravar saves it.</summary>
    <Fact>
    Sub ParalisacaoPJEditaDepoisDeGravarRecusado()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("PP")
        ' The row is inserted directly, so the screen finds it in its grid; both names that the
        ' test may leave behind are deleted in Finally.
        Consulta("Insert Into ParalisacaoPJ (Paralisacao, ResponsabilidadeNr, Suspenso) Values (@p0, 1, 0)", nome)
        Try
            Using f = Abre(New AGE.ParalisacaoPJ)
                Dim motivo = f.Controls("Paralisacao"), resp = f.Controls("ResponsabilidadeNr"), g = CType(f.Controls("dgdados"), DataGridView)
                ' Leaves the responsibility field holding 9 through Tab, the same way a user
                ' would, so the screen refuses it and focus stays on it.
                f.ActiveControl = resp
                resp.Text = "9"
                Tecla(resp, Keys.Tab)
                ' InsertGrid is called with the GradeIns control. With no reason typed, the only
                ' expected message is "Necessário informar.".
                Assert.Equal({"Necessário informar."}, Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns"))))
                ' F3 is pressed on whichever control holds focus after the refusal, which clears
                ' the input.
                Tecla(f.ActiveControl, Keys.F3)
                ' A cell of the pre-inserted row is made current before OnDoubleClick, so the
                ' double-click loads that row into the fields.
                g.CurrentCell = Linha(f, "Paralisacao", nome).Cells("Paralisacao")
                Chama(g, "OnDoubleClick", EventArgs.Empty)
                f.ActiveControl = motivo
                ' The reason text is changed to nome & "B", and each field is left with Tab so its
                ' own validation runs before the save.
                motivo.Text = nome & "B"
                Tecla(motivo, Keys.Tab)
                resp.Text = "3"
                Tecla(resp, Keys.Tab)
                ' With a reason and responsibility 3 both accepted, the save must raise no
                ' message.
                Assert.Empty(Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns"))))
            End Using
            ' Checked after the form is disposed: the row under the new name must hold
            ' responsibility 3.
            Assert.Equal(3, CInt(Consulta("Select ResponsabilidadeNr From ParalisacaoPJ Where Paralisacao=@p0", nome & "B")))
        Finally
            ' Deletes under both names, so cleanup works whether the edit renamed the row or added
            ' a new one.
            Consulta("Delete From ParalisacaoPJ Where Paralisacao In (@p0, @p1)", nome, nome & "B")
        End Try
    End Sub

    <Fact>
    Sub ProjetoIncluiEditaComGrupoECentroDeCusto()
        Assert.True(Login("admin", "admin"))
        ' The spaces are removed so the project code is one ten-character token ("PJ" plus eight
        ' hex digits). The same string is then used as the cost-centre code inserted below.
        Dim codigo = Unico("PJ").Replace(" ", ""), grupo = Unico("GP")
        ' SCOPE_IDENTITY returns the identity value generated by the insert in the same batch.
        ' That value is a SQL numeric, which comes back with no decimals, so ToString gives plain
        ' digits for typing.
        Dim grupoNr = Consulta("Insert Into GrupoPJ (Grupo) Values (@p0); Select SCOPE_IDENTITY()", grupo)
        ' The cost centre is inserted directly with the project code as its CDC, which bypasses
        ' the screen's #.## mask.
        Dim cdcNr = Consulta("Insert Into CDC (CDC, DSCDC) Values (@p0, 'Teste'); Select SCOPE_IDENTITY()", codigo)
        Try
            Using f = Abre(New AGE.Projeto)
                Assert.True(Digita(f, "Projeto", codigo))
                f.Controls("DSProjeto").Text = "Obra"
                ' A negative group number is refused, and then the real number is accepted;
                ' accepting it fills the group's name.
                Assert.False(Digita(f, "GrupoNr", "-" & grupoNr))
                Assert.True(Digita(f, "GrupoNr", grupoNr.ToString))
                Assert.Equal(grupo, f.Controls("Grupo").Text)
                ' Typing the cost-centre code must fill the hidden CDCNr field with that cost
                ' centre's number, which is the value stored with the project.
                Assert.True(Digita(f, "CDC", codigo))
                Assert.Equal(cdcNr.ToString, f.Controls("CDCNr").Text)
                ' UPDateForm must return 1 and raise no message. Afterwards the Projeto field is
                ' empty, which shows that the screen clears itself after saving.
                Assert.Empty(Mensagens(Sub() Assert.Equal(1, Chama(f, "UPDateForm"))))
                Assert.Equal("", f.Controls("Projeto").Text)
                ' Typing the code again reloads the saved project: its description and group name
                ' come back.
                Assert.True(Digita(f, "Projeto", codigo))
                Assert.Equal("Obra", f.Controls("DSProjeto").Text)
                Assert.Equal(grupo, f.Controls("Grupo").Text)
                f.Controls("DSProjeto").Text = "Obra B"
                ' The second save of a loaded project must update it; the count below shows that
                ' no second row was inserted.
                Chama(f, "UPDateForm")
            End Using
            ' The row must carry the edited description, the chosen group and cost centre, and
            ' UserCad 1.
            Assert.Equal("Obra B", Consulta("Select DSProjeto From Projeto Where Projeto=@p0 And GrupoNr=@p1 And CDCNr=@p2 And UserCad=1", codigo, grupoNr, cdcNr))
            Assert.Equal(1, CInt(Consulta("Select Count(*) From Projeto Where Projeto=@p0", codigo)))
        Finally
            ' One batch removes the project before its group and cost centre.
            Consulta("Delete From Projeto Where Projeto=@p0; Delete From GrupoPJ Where GrupoNr=@p1; Delete From CDC Where CDCNr=@p2", codigo, grupoNr, cdcNr)
        End Try
    End Sub

    ''' <summary>F7 on a loaded project, confirmed: refused while a Receber holds it, then deleted.</summary>
    <Fact>
    Sub ProjetoExcluiComF7()
        Assert.True(Login("admin", "admin"))
        Dim codigo = Unico("PJ").Replace(" ", "")
        ' The new project is put in use by a Receber row numbered with the project's number
        ' negated.
        Dim nr = CInt(Consulta("Insert Into Projeto (Projeto, DSProjeto) Values (@p0, 'Obra'); Select SCOPE_IDENTITY()", codigo))
        Consulta("Insert Into Receber (ReceberNr, PVendaNr, ColaboradorNr, ProjetoNr) Values (-@p0, 1, 0, @p0)", nr)
        Try
            Using f = Abre(New AGE.Projeto)
                Assert.True(Digita(f, "Projeto", codigo))
                ' Passing DialogResult.Yes answers the confirmation raised by F7 on the code
                ' field. The second message is the refusal that names the receivable.
                Assert.Equal({"Deseja realmente excluir o Projeto?", "Receber nº -" & nr & ", contém este Projeto"}, Mensagens(Sub() Tecla(f.Controls("Projeto"), Keys.F7), DialogResult.Yes))
                ' After the receivable is removed, the project is loaded again and F7 yields only
                ' the confirmation, which means it was deleted.
                Consulta("Delete From Receber Where ReceberNr=-@p0", nr)
                Assert.True(Digita(f, "Projeto", codigo))
                Assert.Equal({"Deseja realmente excluir o Projeto?"}, Mensagens(Sub() Tecla(f.Controls("Projeto"), Keys.F7), DialogResult.Yes))
            End Using
            Assert.Null(Consulta("Select ProjetoNr From Projeto Where ProjetoNr=@p0", nr))
        Finally
            ' Repeats both deletes so that nothing stays behind when an assertion fails before the
            ' screen deletes the project.
            Consulta("Delete From Receber Where ReceberNr=-@p0; Delete From Projeto Where ProjetoNr=@p0", nr)
        End Try
    End Sub

    ''' <summary>Old-style field: the user enters it, types the text and leaves it with Tab (the screens'
    ''' ProcessCmdKey: Mula.key = Enter, next control), so the screen validates it (get, callfunction);
    ''' True when the focus could leave.</summary>
    Private Function Valida(f As Form, campo As String, texto As String) As Boolean
        Dim tb = f.Controls(campo)
        f.ActiveControl = tb
        tb.Text = texto
        ' Mula.key is shared state. While it holds Enter, the screens' key handling treats the
        ' move to the next control as an Enter, which triggers their validation.
        AGE.AGEDeclares.Mula.key = Keys.Enter
        ' The arguments are: move forward, tab stops only, include nested controls, and wrap
        ' around.
        f.SelectNextControl(tb, True, True, False, True)
        ' Resets the shared key to 0, so later input is not mistaken for an Enter.
        AGE.AGEDeclares.Mula.key = 0
        ' A screen keeps focus on a field it refuses, so focus having moved away means the value
        ' was accepted.
        Return f.ActiveControl IsNot tb
    End Function

    <Fact>
    Sub BancoComDuasContasEditaEExclui()
        Assert.True(Login("admin", "admin"))
        ' Takes the highest bank number above 900 plus one, or 901 when there is none. For
        ' example, if 905 exists, the test uses 906, which keeps test banks out of the low range.
        Dim nr = CInt(Consulta("Select IsNull(Max(BancoNr),900)+1 From Banco Where BancoNr>900"))
        Try
            Using f = Abre(New AGE.Banco)
                ' Focus starts on Mensagem, so entering BancoNr is a real change of active
                ' control.
                f.ActiveControl = f.Controls("Mensagem")
                Valida(f, "BancoNr", nr.ToString)
                f.Controls("Banco").Text = "Banco " & nr
                ' Each pass saves one account of the same bank. The agency is "0" followed by the
                ' bank number, for example "0906", and the wallet is 17. After the save the fields
                ' are cleared, and the bank is loaded again before the next account.
                For Each conta In {"1001", "1002"}
                    Assert.True(Valida(f, "ContaBancaria", conta))
                    Valida(f, "AgenciaNr", "0" & nr)
                    Valida(f, "Carteira", "17")
                    Assert.Empty(Mensagens(Sub() Assert.True(Chama(f, "UPDateForm") > 0)))
                    Assert.Equal("", f.Controls("BancoNr").Text)
                    Valida(f, "BancoNr", nr.ToString)
                    Assert.Equal("Banco " & nr, f.Controls("Banco").Text)
                Next
                ' Both accounts must have been saved with RecPag 2 and Saldo 0, values the test
                ' never types.
                Assert.Equal(2, CInt(Consulta("Select Count(*) From BancoConta Where BancoNr=@p0 And AgenciaNr=@p1 And Carteira='17' And RecPag=2 And Saldo=0", nr, "0" & nr)))
                ' Loading account 1001 refills its other fields, such as the wallet.
                Valida(f, "ContaBancaria", "1001")
                Assert.Equal("17", f.Controls("Carteira").Text)
                Valida(f, "AgenciaNr", "")
                ' Saving with an empty agency is refused, and the message names the field.
                Assert.Equal({"Necessário informar.: Agência"}, Mensagens(Sub() Chama(f, "UPDateForm")))
                Valida(f, "AgenciaNr", "0999")
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal("0999", Consulta("Select AgenciaNr From BancoConta Where BancoNr=@p0 And ContaBancaria='1001'", nr))
                Valida(f, "BancoNr", nr.ToString)
                ' A bank that still has accounts cannot be deleted. The refusal names the first
                ' account.
                Assert.Equal({"Confirma a exclusão do Banco?", "Banco com a conta 1001."}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                ' Each account is deleted first, with the bank and the account loaded before every
                ' DeleteForm; only then is the bank itself deleted.
                For Each conta In {"1001", "1002"}
                    Valida(f, "BancoNr", nr.ToString)
                    Valida(f, "ContaBancaria", conta)
                    Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes)
                Next
                Valida(f, "BancoNr", nr.ToString)
                Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes)
            End Using
            ' The Union returns Nothing only when neither Banco nor BancoConta holds the number.
            Assert.Null(Consulta("Select BancoNr From Banco Where BancoNr=@p0 Union Select BancoNr From BancoConta Where BancoNr=@p0", nr))
        Finally
            Consulta("Delete From BancoConta Where BancoNr=@p0; Delete From Banco Where BancoNr=@p0", nr)
        End Try
    End Sub

    <Fact>
    Sub BancoInstrucaoPorBancoEmUsoNaoExclui()
        Assert.True(Login("admin", "admin"))
        Dim nr = CInt(Consulta("Select IsNull(Max(BancoNr),900)+1 From Banco Where BancoNr>900"))
        ' The bank is inserted directly, so this screen only needs to find it.
        Consulta("Insert Into Banco (BancoNr, Banco) Values (@p0, 'Teste')", nr)
        Try
            Using f = Abre(New AGE.BancoInstrucao)
                ' nr + 1 is above every existing bank number, so it is refused as unknown.
                Assert.False(Digita(f, "BancoNr", (nr + 1).ToString))
                Assert.True(Digita(f, "BancoNr", nr.ToString))
                Assert.Equal("Teste", f.Controls("Banco").Text)
                f.Controls("InstrucaoNr").Text = "01"
                Assert.Empty(Grava(f, "Instrucao", "Protestar após 5 dias"))
                ' The bank is typed again before the second instruction is entered.
                Assert.True(Digita(f, "BancoNr", nr.ToString))
                f.Controls("InstrucaoNr").Text = "02"
                Assert.Empty(Grava(f, "Instrucao", "Não receber após o vencimento"))
                ' DG_DblClick receives the row of instruction 01 and loads it. The save that
                ' follows changes its text, and the count of 2 below shows it was updated, not
                ' added.
                Chama(f, "DG_DblClick", Linha(f, "InstrucaoNr", "01"))
                Assert.Empty(Grava(f, "Instrucao", "Protestar após 10 dias"))
                Assert.Equal("Protestar após 10 dias", Consulta("Select Instrucao From BancoInstrucao Where BancoNr=@p0 And InstrucaoNr='01'", nr))
                Assert.Equal(2, CInt(Consulta("Select Count(*) From BancoInstrucao Where BancoNr=@p0", nr)))
                ' An account whose Instrucao2 is "02" puts instruction 02 in use for this bank.
                Consulta("Insert Into BancoConta (BancoNr, ContaBancaria, Instrucao2) Values (@p0, 'X1', '02')", nr)
                Assert.Equal({"Confirma exclusão da Instrução?", "Conta Bancária Nº " & nr & " - X1, contém esta Instrução"}, Exclui(f, Linha(f, "InstrucaoNr", "02")))
                Consulta("Delete From BancoConta Where BancoNr=@p0", nr)
                ' With the account removed, the delete succeeds and one instruction remains.
                Exclui(f, Linha(f, "InstrucaoNr", "02"))
                Assert.Equal(1, CInt(Consulta("Select Count(*) From BancoInstrucao Where BancoNr=@p0", nr)))
            End Using
        Finally
            Consulta("Delete From BancoConta Where BancoNr=@p0; Delete From BancoInstrucao Where BancoNr=@p0; Delete From Banco Where BancoNr=@p0", nr)
        End Try
    End Sub
    Private Function Livres(sql As String) As List(Of String)
        Return "123456789".Select(Function(c) c.ToString).Where(Function(c) CInt(Consulta(sql, c & "%")) = 0).ToList
    End Function

    ''' <summary>Types an account code and its description on a chart-of-accounts screen and saves it.</summary>
    Private Function GravaConta(f As Form, conta As String, descricao As String) As List(Of String)
        ' Messages from validating the code come first, followed by those from the save button's
        ' handler. An empty list means that both steps were silent.
        Dim msgs = Mensagens(Sub() Valida(f, "ContaContabil", conta))
        f.Controls("Descricao").Text = descricao
        msgs.AddRange(Mensagens(Sub() Chama(f, "cmdGravar_Click", Nothing, EventArgs.Empty)))
        Return msgs
    End Function

    <Fact>
    Sub PlanosDeContasEmDoisNiveisNaMascaraComContaGerencial()
        Assert.True(Login("admin", "admin"))
        ' Two digits that start no account in any plan: d for the test tree and semPai for a code
        ' without a parent.
        Dim digitos = Livres("Select Count(*) From PlanoConta Where ContaContabil Like @p0")
        Dim d = digitos(0), semPai = digitos(1)
        Try
            Using g = Abre(New AGE.PContasG)
                ' The managerial screen saves the level-1 account and then its child; the
                ' three-digit second level is refused by the format.
                Assert.Empty(GravaConta(g, d, "Despesas gerenciais"))
                Assert.Empty(GravaConta(g, d & ".01", "Pessoal"))
                Assert.Equal({"Conta não esta no formato definido."}, Mensagens(Sub() Valida(g, "ContaContabil", d & ".001")))
            End Using
            ' Plano '1' is where the managerial screen stored d.01, and its number is later
            ' expected as the link.
            Dim nrg = Consulta("Select ContaContabilNr From PlanoConta Where Plano='1' And ContaContabil=@p0", d & ".01")
            Using f = Abre(New AGE.PContas)
                Assert.Empty(GravaConta(f, d, "Despesas"))
                Assert.Empty(GravaConta(f, d & ".01", "Pessoal"))
                Assert.Equal({"Conta não possui antecessora."}, Mensagens(Sub() Valida(f, "ContaContabil", semPai & ".01")))
                Assert.Equal({"Conta não esta no formato definido."}, Mensagens(Sub() Valida(f, "ContaContabil", d & ".1")))
                ' Four levels are refused, while three levels are accepted just below. The
                ' accepted form is d, then two digits, then three digits.
                Assert.Equal({"Conta não esta no formato definido."}, Mensagens(Sub() Valida(f, "ContaContabil", d & ".1.1.1")))
                Valida(f, "ContaContabil", d & ".01.001")
                f.Controls("Descricao").Text = "Salários"
                ' Linking the managerial account d.01 fills its description, "Pessoal", in
                ' DescricaoG.
                Assert.True(Valida(f, "ContaGerencial", d & ".01"))
                Assert.Equal("Pessoal", f.Controls("DescricaoG").Text)
                Assert.Empty(Mensagens(Sub() Chama(f, "cmdGravar_Click", Nothing, EventArgs.Empty)))
                ' The link is stored as ContaContabilNrg on the plan '0' row and must equal the
                ' managerial number read above.
                Assert.Equal(nrg, Consulta("Select ContaContabilNrg From PlanoConta Where Plano='0' And ContaContabil=@p0", d & ".01.001"))
                ' The grid must show the three accounts of the test tree: d, d.01 and d.01.001.
                Assert.Equal(3, CType(f.Controls("FGrade"), DataGridView).Rows.Cast(Of DataGridViewRow).Count(Function(r) r.Cells("ContaContabil").Value.ToString.StartsWith(d)))
                ' The test expects RecPag of d.01 to equal the first digit; for example, d "3"
                ' gives RecPag 3.
                Assert.Equal(CInt(d), CInt(Consulta("Select RecPag From PlanoConta Where Plano='0' And ContaContabil=@p0", d & ".01")))
                Dim grade As DataGridView = f.Controls("FGrade")
                Dim exclui = Function(conta As String)
                                 ' Selects the cell of the row whose code matches exactly, then
                                 ' presses Delete in the grid's KeyDown handler and answers Yes to
                                 ' any question.
                                 grade.CurrentCell = grade.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("ContaContabil").Value.ToString = conta).Cells("ContaContabil")
                                 Return Mensagens(Sub() Chama(f, "FGrade_KeyDown", grade, New KeyEventArgs(Keys.Delete)), DialogResult.Yes)
                             End Function
                ' Deleting d.01, which still has a child, raises no message at all; the check
                ' below shows that the row stays.
                Assert.Empty(exclui(d & ".01"))
                Assert.Equal({"Deseja realmente excluir a Conta?", "Conta excluída."}, exclui(d & ".01.001"))
                Assert.Null(Consulta("Select ContaContabilNr From PlanoConta Where Plano='0' And ContaContabil=@p0", d & ".01.001"))
                Assert.NotNull(Consulta("Select ContaContabilNr From PlanoConta Where Plano='0' And ContaContabil=@p0", d & ".01"))
            End Using
        Finally
            ' Removes every account starting with d in both plans, whatever the test managed to
            ' create.
            Consulta("Delete From PlanoConta Where ContaContabil Like @p0", d & "%")
        End Try
    End Sub
    <Fact>
    Sub ContasPadraoDeReceberEPagarPorCodigo()
        Assert.True(Login("admin", "admin"))
        Dim d = Livres("Select Count(*) From PlanoConta Where ContaContabil Like @p0")(0)
        Dim antes As New DataTable
        ' Copies every ContasPadrao row first, because the cleanup below deletes the whole table
        ' and then restores the copy.
        Using a As New SqlClient.SqlDataAdapter("Select * From ContasPadrao", ETL.Global.SQLConnect) : a.Fill(antes) : End Using
        ' Two level-3 accounts are inserted directly into plan '0', without their parents. Their
        ' numbers are the values the screen must store.
        Dim rc = Consulta("Insert Into PlanoConta (ContaContabil, Descricao, Plano) Values (@p0, 'Receitas de vendas', '0'); Select SCOPE_IDENTITY()", d & ".01.001")
        Dim pc = Consulta("Insert Into PlanoConta (ContaContabil, Descricao, Plano) Values (@p0, 'Compras', '0'); Select SCOPE_IDENTITY()", d & ".02.001")
        Try
            Using f = Abre(New AGE.ContasPadrao)
                ' An account that does not exist is refused; an existing one fills its description
                ' field.
                Assert.False(Digita(f, "RCTransacao", d & ".09.999"))
                Assert.True(Digita(f, "RCTransacao", d & ".01.001"))
                Assert.Equal("Receitas de vendas", f.Controls("RCTransacaoD").Text)
                Assert.True(Digita(f, "PCTransacao", d & ".02.001"))
                ' The same account may serve two fields: here the receivable account also becomes
                ' the payable discount account.
                Assert.True(Digita(f, "PCDesconto", d & ".01.001"))
                Assert.Equal({"Contas gravadas com sucesso."}, Mensagens(Sub() Chama(f, "UPDateForm")))
            End Using
            ' MovimentoNr 1 holds the receivable (RC) fields and 2 the payable (PC) fields.
            ' PCDesconto is stored as CTDescontoNr of row 2.
            Assert.Equal(CInt(rc), CInt(Consulta("Select CTTransacaoNr From ContasPadrao Where MovimentoNr=1")))
            Assert.Equal(CInt(pc), CInt(Consulta("Select CTTransacaoNr From ContasPadrao Where MovimentoNr=2")))
            Assert.Equal(CInt(rc), CInt(Consulta("Select CTDescontoNr From ContasPadrao Where MovimentoNr=2")))
            ' A new instance of the screen must load the saved accounts, both the code and its
            ' description.
            Using f = Abre(New AGE.ContasPadrao)
                Assert.Equal(d & ".02.001", f.Controls("PCTransacao").Text)
                Assert.Equal("Compras", f.Controls("PCTransacaoD").Text)
            End Using
        Finally
            Consulta("Delete From ContasPadrao; Delete From PlanoConta Where ContaContabilNr In (@p0, @p1)", rc, pc)
            ' Rebuilds the saved rows column by column, covering the five columns listed here.
            For Each r As DataRow In antes.Rows
                Consulta("Insert Into ContasPadrao (MovimentoNr, CTTransacaoNr, CTJuroMultaNr, CTDescontoNr, CTTaxaNr) Values (@p0, @p1, @p2, @p3, @p4)", r("MovimentoNr"), r("CTTransacaoNr"), r("CTJuroMultaNr"), r("CTDescontoNr"), r("CTTaxaNr"))
            Next
        End Try
    End Sub
    Private Shared Function Celula(f As Form, linha As Integer, coluna As String, texto As String) As List(Of String)
        ' Find with True also searches nested containers. First takes the first match and throws
        ' if the grid is absent.
        Dim g As MeGrid.Grid = f.Controls.Find("dgdados", True).First
        g.Focus()
        ' The cell is chosen by column name and row index. BeginEdit(True) selects the existing
        ' text, so the new text replaces it.
        g.CurrentCell = g(coluna, linha)
        If Not g.IsCurrentCellInEditMode Then g.BeginEdit(True)
        ' The column name is the assertion message, so a failure shows which cell would not enter
        ' edit mode.
        Assert.True(g.EditingControl IsNot Nothing, coluna)
        g.EditingControl.Text = texto
        ' The grid's own validation is run as if Tab were pressed in the editing box, and the
        ' messages it raises are returned.
        Return Mensagens(Sub() OGrid.Funcs.ExecValidating(CType(g.EditingControl, DataGridViewTextBoxEditingControl), Keys.Tab))
    End Function

    <Fact>
    Sub FeriadosCalendarioComDoisFeriadosEDuplicado()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("Cal"), copia = Unico("Cal")
        Try
            Using f = Abre(New AGE.Feriados)
                ' The calendar name is typed first; the result of its validation is not checked.
                Digita(f, "Calendario", nome)
                ' The day is typed as eight digits (day, month, year) with no separators, and the
                ' grid turns it into a date.
                Assert.Empty(Celula(f, 0, "Dia", "25122030"))
                Assert.Empty(Celula(f, 0, "Feriado", "Natal"))
                ' Typing a day already in the grid on another row is refused.
                Assert.Equal({"Dia já informado"}, Celula(f, 1, "Dia", "25122030"))
                Assert.Empty(Celula(f, 1, "Dia", "01012031"))
                Assert.Empty(Celula(f, 1, "Feriado", "Ano Novo"))
                ' The messages are captured before the number is read, because the number only
                ' exists after the save.
                Dim msgs = Mensagens(Sub() Chama(f, "UPDateForm"))
                Dim nr = Consulta("Select CalendarioNr From Feriado Where Calendario=@p0", nome)
                Assert.Equal({"Calendário gravado com o número " & nr & "."}, msgs)
                Assert.Equal(New Date(2030, 12, 25), CDate(Consulta("Select Dia From FeriadoItem Where CalendarioNr=@p0 And Feriado='Natal'", nr)))
                ' Loading by number fills the name, and the grid shows both days formatted plus an
                ' empty row for new input.
                Assert.True(Digita(f, "CalendarioNr", nr.ToString))
                Assert.Equal(nome, f.Controls("Calendario").Text)
                Dim g As DataGridView = f.Controls("dgdados")
                Assert.Equal({"25/12/2030", "01/01/2031", ""}, g.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("Dia").FormattedValue.ToString).ToArray)
                ' A form holds a button and a TextBox named NewValue containing the copy's name.
                ' The button is what DuplicaCalendario receives.
                Using popup As New Form, confirma As New Galdenix.Button, novo As New TextBox With {.Name = "NewValue", .Text = copia}
                    popup.Controls.AddRange({confirma, novo})
                    ' The copy must be saved under the next number, nr + 1. This holds only if no
                    ' other calendar was inserted in between.
                    Assert.Equal({"Calendário gravado com o número " & (CInt(nr) + 1) & "."}, Mensagens(Sub() Chama(f, "DuplicaCalendario", confirma)))
                End Using
            End Using
            ' The copy must carry both holidays of the source calendar.
            Assert.Equal(2, CInt(Consulta("Select Count(*) From FeriadoItem I Inner Join Feriado F On F.CalendarioNr=I.CalendarioNr Where F.Calendario=@p0", copia)))
        Finally
            ' Holiday rows are deleted through the join before their calendars are deleted.
            Consulta("Delete I From FeriadoItem I Inner Join Feriado F On F.CalendarioNr=I.CalendarioNr Where F.Calendario In (@p0, @p1); Delete From Feriado Where Calendario In (@p0, @p1)", nome, copia)
        End Try
    End Sub

    ''' <summary>A loaded calendar's Renomear and Duplicar, clicked, open their pop-ups (EditControl): the
    ''' name confirmed renames it, and the copy is a new calendar with its holidays.</summary>
    <Fact>
    Sub FeriadosRenomeiaEDuplicaPelosPopUps()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("Cal"), novo = Unico("Cal"), copia = Unico("Cal")
        ' The calendar and one holiday are inserted directly, so only the renaming and the copying
        ' go through the screen.
        Dim nr = Consulta("Insert Into Feriado (Calendario) Values (@p0); Select SCOPE_IDENTITY()", nome)
        Consulta("Insert Into FeriadoItem (CalendarioNr, Dia, Feriado) Values (@p0, '2030-12-25', 'Natal')", nr)
        Try
            Using f = Abre(New AGE.Feriados)
                Dim clica = Sub(botao As String)
                                ' The button must be enabled, which happens only once a calendar
                                ' is loaded. Its name is the assertion message.
                                Assert.True(f.Controls(botao).Enabled, botao)
                                Chama(f.Controls(botao), "OnClick", EventArgs.Empty)
                            End Sub
                Assert.True(Digita(f, "CalendarioNr", nr.ToString))
                ' Renaming confirms the new name in the pop-up and raises no message; the table
                ' then holds the new name under the same number.
                Assert.Empty(NaEdicao("dkConfirma", "NewValue", novo, Sub() clica("EDCalendario")))
                Assert.Equal(novo, Consulta("Select Calendario From Feriado Where CalendarioNr=@p0", nr))
                ' The copy's expected number is the current maximum plus one.
                Dim proximo = CInt(Consulta("Select Max(CalendarioNr) From Feriado")) + 1
                Assert.Equal({"Calendário gravado com o número " & proximo & "."}, NaEdicao("dkConfirma", "NewValue", copia, Sub() clica("DPCalendario")))
                Assert.Equal("Natal", Consulta("Select I.Feriado From FeriadoItem I Inner Join Feriado F On F.CalendarioNr=I.CalendarioNr Where F.Calendario=@p0", copia))
            End Using
        Finally
            ' All three names are covered: the original, the renamed one and the copy.
            Consulta("Delete I From FeriadoItem I Inner Join Feriado F On F.CalendarioNr=I.CalendarioNr Where F.Calendario In (@p0, @p1, @p2); Delete From Feriado Where Calendario In (@p0, @p1, @p2)", nome, novo, copia)
        End Try
    End Sub

    ''' <summary>
    ''' Shared and read-only, so it is computed once for the class. If AGE_DATA is unset,
    ''' Path.Combine throws while the class is being initialized.
    ''' </summary>
    Private Shared ReadOnly PastaMercos As String = Path.Combine(Environment.GetEnvironmentVariable("AGE_DATA"), "mercos")

    ''' <summary>A plan of three monthly instalments, the first 30 days after the document, a weekend
    ''' due date moved to the Monday after, 30% and 30% on the first two: saved from the screen, it
    ''' splits a document into 300, 300 and 400; edited to one instalment the split is locked; in use
    ''' it is not deleted; its deletion reaches the company's Mercos.</summary>
    <Fact>
    Sub PlanoPagtoTresParcelasComRateioEmUsoNaoExclui()
        Assert.True(Login("admin", "admin"))
        ' The plan code is "T" plus eight upper-case hex digits.
        Dim plano = "T" & Guid.NewGuid.ToString("N").Substring(0, 8).ToUpper
        ' The highest receivable number plus one is reserved for the row that later puts the plan
        ' in use.
        Dim nr = CInt(Consulta("Select IsNull(Max(ReceberNr),0)+1 From Receber"))
        ' Random.Next excludes its upper bound, so the id has six digits, from 100000 to 999998.
        Dim idMercos = New Random().Next(100000, 999999).ToString
        Try
            Using f = Abre(New AGE.PlanoPagto)
                Dim grade = CType(f.Controls("FGrade"), DataGridView)
                Valida(f, "Plano", plano)
                Valida(f, "Descricao", "Três parcelas")
                Valida(f, "Ocorrencias", "3")
                Valida(f, "Qtde", "1")
                Valida(f, "Unidade", "Mês")
                Valida(f, "ParcelaP", "30")
                Valida(f, "UnidadePP", "Dia")
                ' FDS 1 is accepted and its description "Posterga" is shown; the invalid week day
                ' 9 is cleared instead of kept.
                Assert.True(Valida(f, "FDS", "1"))
                Assert.Equal("Posterga", f.Controls("DFDS").Text)
                Valida(f, "DiaSemana", "9")
                Assert.Equal("", f.Controls("DiaSemana").Text)
                ' Rateio lists the percentages of the leading instalments separated by commas.
                ' "50,50" is refused with this message and "30,30" is accepted.
                Assert.Equal({"Rateio deve ser menor ou igual 100%."}, Mensagens(Sub() Valida(f, "Rateio", "50,50")))
                Valida(f, "Rateio", "30,30")
                ' Focus is moved to Juros before VDUPDate and the save, so the last field edited
                ' has been left.
                f.ActiveControl = f.Controls("Juros")
                Assert.True(Chama(f, "VDUPDate"))
                Assert.Equal(1, Chama(f, "UPDateForm"))
                Assert.Equal("", f.Controls("Descricao").Text)
                ' Single fails if the plan is missing from the grid or appears twice.
                Dim linha = grade.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells("Plano").Value.ToString = plano)
                Assert.Equal("Posterga", linha.Cells("DFDS").FormattedValue)

                ' The plan is read back from the table, and the columns that the split uses are
                ' compared joined by "|".
                Dim dtPlano = New AGE.AGETables.GetTables().DTReturn("Select * From PlanoPagto Where Plano='" & plano & "'", Nothing, Nothing, False, False, True)
                Assert.Equal("3|1|Mês|30|Dia|1|30,30", String.Join("|", {"Ocorrencias", "Qtde", "Unidade", "ParcelaP", "UnidadePP", "FDS", "Rateio"}.Select(Function(c) dtPlano.Rows(0)(c).ToString)))
                Dim doc As New DataTable
                doc.Columns.Add("ComprovanteVL", GetType(Decimal)) : doc.Columns.Add("ComprovanteDT", GetType(Date))
                doc.Rows.Add(1000D, #1/6/2026#)
                Dim parcelas As New DataTable
                For Each c In {"Parcela", "Vencimento", "Valor"} : parcelas.Columns.Add(c) : Next
                ' BoomParcelas fills the instalments from the document row and the plan row. 30%
                ' of 1000 is 300, another 30% is 300, and the last takes the rest, 1000 - 600 =
                ' 400. The first falls due 30 days after the document, then monthly; the third
                ' date lands on a weekend and moves to the Monday after.
                Call New AGE.Financeira.Parcelas().BoomParcelas(parcelas, doc.Rows(0), dtPlano.Rows(0))
                ' The expected text relies on a culture with a comma decimal separator and a slash
                ' date separator.
                Assert.Equal({"1 05/02/2026 300,00", "2 05/03/2026 300,00", "3 06/04/2026 400,00"},
                             parcelas.Rows.Cast(Of DataRow).Select(Function(r) r("Parcela") & " " & CDate(r("Vencimento")).ToString("dd/MM/yyyy") & " " & CDec(r("Valor")).ToString("N2")).ToArray)

                Valida(f, "Plano", plano)
                Assert.Equal("Três parcelas", f.Controls("Descricao").Text)
                Assert.Equal("30,30", f.Controls("Rateio").Text)
                ' With a single instalment there is nothing to split, so Rateio becomes read-only
                ' and empty.
                Valida(f, "Ocorrencias", "1")
                Assert.True(CType(f.Controls("Rateio"), TextBox).ReadOnly)
                Assert.Equal("", f.Controls("Rateio").Text)
                f.ActiveControl = f.Controls("Juros")
                Assert.Equal(1, Chama(f, "UPDateForm"))
                ' IsNull turns a null Rateio into '', so "1|" means one instalment and no split
                ' stored.
                Assert.Equal("1|", Consulta("Select Concat(Ocorrencias,'|',IsNull(Rateio,'')) From PlanoPagto Where Plano=@p0", plano))

                ' A receivable using the plan blocks its deletion; the plan is loaded by
                ' double-clicking its grid row before DeleteForm.
                Consulta("Insert Into Receber (ReceberNr, PVendaNr, ColaboradorNr, Plano) Values (@p0, 1, 1, @p1)", nr, plano)
                grade.CurrentCell = grade.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells("Plano").Value.ToString = plano).Cells("Plano")
                Chama(f, "FGrade_DoubleClick", grade, EventArgs.Empty)
                Assert.Equal({"Deseja realmente excluir o Plano?", "Plano usado na conta a receber nº " & nr & "."}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                Consulta("Delete From Receber Where ReceberNr=@p0", nr)
            End Using
            ' Exported to the company's Mercos (the integrations' stand-in), its deletion marks it deleted there.
            MainWindow().Controls("CallFunctions").Text = "1"
            ' Both tokens come from Codpwds on fixed strings. The main window's CallFunctions
            ' field is set to "1" before each call.
            Dim tokenApp = AGE.AUTIOSQL.Codpwds("app-teste")
            MainWindow().Controls("CallFunctions").Text = "1"
            Dim tokenEmpresa = AGE.AUTIOSQL.Codpwds("empresa-teste")
            ' Replaces any earlier WebAPI row of company 1 for this application with the
            ' configured URL and the two tokens.
            Consulta("Delete From WebAPI Where PVendaNr=1 And Aplicacao='Mercos'; Insert Into WebAPI (PVendaNr, Aplicacao, URL, AToken, CToken) Values (1, 'Mercos', @p0, @p1, @p2)", AGE.My.Settings.URLMercos, tokenApp, tokenEmpresa)
            Directory.CreateDirectory(Path.Combine(PastaMercos, "condicoes_pagamento"))
            ' A JSON record with excluido false is written under the plan's id in the
            ' condicoes_pagamento folder. The update below stores that id in IDWWW.
            File.WriteAllText(Path.Combine(PastaMercos, "condicoes_pagamento", idMercos & ".json"), "{""id"": " & idMercos & ", ""nome"": """ & plano & """, ""excluido"": false}")
            Consulta("Update PlanoPagto Set IDWWW=@p0 Where Plano=@p1", idMercos, plano)
            Using f = Abre(New AGE.PlanoPagto)
                Dim grade = CType(f.Controls("FGrade"), DataGridView)
                grade.CurrentCell = grade.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells("Plano").Value.ToString = plano).Cells("Plano")
                Chama(f, "FGrade_DoubleClick", grade, EventArgs.Empty)
                ' With nothing using it, the plan is deleted and disappears from the grid.
                Assert.Equal({"Deseja realmente excluir o Plano?", "Plano excluído."}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                Assert.DoesNotContain(grade.Rows.Cast(Of DataGridViewRow), Function(r) r.Cells("Plano").Value.ToString = plano)
            End Using
            Assert.Null(Consulta("Select Plano From PlanoPagto Where Plano=@p0", plano))
            ' The record file must now be marked deleted, and it must keep the plan's name.
            Dim registro = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(PastaMercos, "condicoes_pagamento", idMercos & ".json")))
            Assert.True(CBool(registro("excluido")))
            Assert.Equal(plano, registro("nome").ToString)
        Finally
            Consulta("Delete From Receber Where ReceberNr=@p0; Delete From PlanoPagto Where Plano=@p1; Delete From WebAPI Where PVendaNr=1 And Aplicacao='Mercos'", nr, plano)
            ' File.Delete raises no error when the file is already missing.
            File.Delete(Path.Combine(PastaMercos, "condicoes_pagamento", idMercos & ".json"))
        End Try
    End Sub

    ''' <summary>The desks' titles in the cash flow of a company: open receivable instalments (300, 300, 400)
    ''' and payable ones (250, 250) by month under their accounts, rolled up to the synthetic accounts, the
    ''' period's movement (50, 50, 400) between the opening and closing balances, a cell's titles, the
    ''' chart and the Excel copy; the realized flow from the compensated bank movements.</summary>
    <Fact>
    Sub GestaoFinanceiraFluxoDeCaixaComOsTitulosESeusTotais()
        Assert.True(Login("admin", "admin"))
        ' A new company is created, and user 1 is given access to it so the screen can select it.
        Dim emp = CInt(Consulta("Insert Into PVenda (PVenda, NomeCurto) Values (@p0, @p0); Select SCOPE_IDENTITY()", Unico("Emp")))
        Consulta("Insert Into UsuarioPVenda (UsuarioNr, PVendaNr) Values (1, @p0)", emp)
        ' Two digits free in plan '0': rc for the receivable tree and pg for the payable tree,
        ' each three levels deep.
        Dim digitos = Livres("Select Count(*) From PlanoConta Where Plano='0' And ContaContabil Like @p0")
        Dim rc = digitos(0), pg = digitos(1)
        For Each c In {rc, rc & ".01", rc & ".01.001", pg, pg & ".01", pg & ".01.001"}
            Consulta("Insert Into PlanoConta (ContaContabil, Descricao, Plano) Values (@p0, @p1, '0')", c, "Conta " & c)
        Next
        Dim conta = Function(c As String) CInt(Consulta("Select ContaContabilNr From PlanoConta Where Plano='0' And ContaContabil=@p0", c))
        Dim colab = CInt(Consulta("Insert Into Colaborador (Colaborador, Pessoa) Values (@p0, 'Jurídica'); Select SCOPE_IDENTITY()", Unico("Cliente")))
        Dim nrR = CInt(Consulta("Select IsNull(Max(ReceberNr),0)+1 From Receber")), nrP = CInt(Consulta("Select IsNull(Max(PagarNr),0)+1 From Pagar"))
        Dim nrMV = CInt(Consulta("Select IsNull(Max(OPBancariaNr),0)+1 From BancoMV"))
        ' The first day of the month two months ahead, so every title is still open in the
        ' projected flow.
        Dim mes = New Date(Today.Year, Today.Month, 1).AddMonths(2)
        Try
            Consulta("Insert Into Receber (ReceberNr, PVendaNr, ColaboradorNr, ComprovanteDT, ComprovanteVL, ContaContabilNr) Values (@p0, @p1, @p2, @p3, 1000, @p4)", nrR, emp, colab, Today, conta(rc & ".01.001"))
            For i = 0 To 2
                ' The receivable of 1000 is split into 300, 300 and 400, each due on the 10th of
                ' three consecutive months.
                Consulta("Insert Into RCTitulos (ReceberNr, Parcela, Vencimento, Valor) Values (@p0, @p1, @p2, @p3)", nrR, i + 1, mes.AddMonths(i).AddDays(9), If(i = 2, 400D, 300D))
            Next
            Consulta("Insert Into Pagar (PagarNr, PVendaNr, ColaboradorNr, ComprovanteDT, ComprovanteVL, ContaContabilNr) Values (@p0, @p1, @p2, @p3, 500, @p4)", nrP, emp, colab, Today, conta(pg & ".01.001"))
            For i = 0 To 1
                ' The payable of 500 is split into two instalments of 250, due on the 20th of the
                ' first two months.
                Consulta("Insert Into PGTitulos (PagarNr, Parcela, Vencimento, Valor) Values (@p0, @p1, @p2, 250)", nrP, i + 1, mes.AddMonths(i).AddDays(19))
            Next
            Using f = Abre(New AGE.GestaoFinanceira)
                ' Searches nested containers; index 0 throws when the control is missing.
                Dim ctl = Function(n As String) f.Controls.Find(n, True)(0)
                Dim grade = CType(ctl("FGrade"), DataGridView), cab = CType(ctl("dgHeader"), DataGridView)
                ctl("PVendaNr").Text = emp.ToString
                Dim marca = Sub(n As String, v As Boolean)
                                CType(ctl(n), Galdenix.Check).Checked = v
                                ' Sets the check box, then calls on the form the member named by
                                ' the check's OnClick, passing the check, as a click does.
                                Chama(f, CType(ctl(n), Galdenix.Check).OnClick, ctl(n))
                            End Sub
                ' Projected flow (open titles by due date), monthly, with the bank balance: search 0_13M.
                marca("cbProjetado", True)
                Assert.True(CType(ctl("Mes"), Galdenix.Check).Checked)
                CType(ctl("cbPTitulo"), Galdenix.Check).Checked = False
                ' The end date is the last day of the third month: three months ahead, minus one
                ' day.
                ctl("Ate").Text = mes.AddMonths(3).AddDays(-1).ToString("dd/MM/yyyy")
                Assert.True(Chama(f, "GetFinanceiro", ctl("cmdFinanceiro")))
                Assert.Equal("0_13M", ctl("PesquisaNr").Text)
                Dim linha = Function(c As String) grade.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells("ContaContabil").Value.ToString = c)
                ' Period column names are month-year with the month not padded, for example
                ' "3-2030".
                Dim periodos = Enumerable.Range(0, 3).Select(Function(i) mes.AddMonths(i).Month & "-" & mes.AddMonths(i).Year).ToArray
                ' Values are written with two decimals in the current culture, and an empty cell
                ' becomes an empty string. This is why the receivable expectation replaces dots
                ' with commas.
                Dim valores = Function(r As DataGridViewRow) String.Join("|", periodos.Concat({"Total"}).Select(Function(p) If(IsDBNull(r.Cells(p).Value), "", CDec(r.Cells(p).Value).ToString("0.00"))))
                ' Each level of the chain shows the same amounts, so the titles roll up unchanged
                ' to the synthetic accounts.
                For Each c In {rc, rc & ".01", rc & ".01.001"}
                    Assert.Equal("300.00|300.00|400.00|1000.00".Replace(".", ","), valores(linha(c)))
                Next
                For Each c In {pg, pg & ".01", pg & ".01.001"}
                    ' Payables show as negative, and the third month is blank because no payable
                    ' falls due in it.
                    Assert.Equal("-250,00|-250,00||-500,00", valores(linha(c)))
                Next
                ' Header: opening balance, movement, closing balance; each opening is the previous closing.
                Assert.Equal({"Saldo inicial", "Movimento do período", "Saldo final"}, cab.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Descricao").Value)).ToArray)
                ' Movement per month: 300 - 250 = 50, 300 - 250 = 50, then 400; the total is 500.
                Assert.Equal("50,00|50,00|400,00|500,00", valores(cab.Rows(1)))
                For i = 0 To 2
                    ' Closing balance = opening + movement. From the second month on, the opening
                    ' balance equals the previous month's closing balance.
                    Assert.Equal(CDec(cab.Rows(0).Cells(periodos(i)).Value) + CDec(cab.Rows(1).Cells(periodos(i)).Value), CDec(cab.Rows(2).Cells(periodos(i)).Value))
                    If i > 0 Then Assert.Equal(CDec(cab.Rows(2).Cells(periodos(i - 1)).Value), CDec(cab.Rows(0).Cells(periodos(i)).Value))
                Next
                ' The titles behind a cell.
                grade.CurrentCell = linha(pg & ".01.001").Cells.Item(periodos(1))
                Dim detalhe As DataTable = Nothing
                Using t As New Timer With {.Interval = 100}
                    ' Every 100 ms, closes any ETLBrowse window that DetCel opened, keeping its
                    ' grid's table, so that the call returns.
                    AddHandler t.Tick, Sub()
                                           For Each b In Application.OpenForms.OfType(Of ETL.ETLBrowse).ToList
                                               detalhe = CType(CType(b.Controls("fgBrowse"), DataGridView).DataSource, DataTable)
                                               b.Close()
                                           Next
                                       End Sub
                    t.Start()
                    Chama(f, "DetCel", ctl("cmdDetalhe"))
                End Using
                ' The second month's payable cell holds one title, instalment 2 of the payable, at
                ' -250.
                Assert.Equal("Pagar " & nrP & "/2", detalhe.Rows.Cast(Of DataRow).Single()("Documento"))
                Assert.Equal(-250D, CDec(detalhe.Rows(0)("Valor")))
                ' Receipts and payments by month in the chart; the search to a workbook.
                Assert.True(Chama(f, "IChart", ctl("cmdChart"), "CHGFFluxo"))
                ' The late-bound chart must have one receipt point per month, three in all.
                Assert.Equal(3, CType(ctl("ChartFluxo"), Object).Series("Entradas").Points.Count)
                Chama(f, "ChartClose", ctl("cmdVoltar"))
                ' The export must produce exactly one workbook.
                Assert.Single(Planilhas(Sub() Chama(f, "ExportExcel", ctl("cmdExcel"))))
                ' Realized flow: the company's compensated bank movements of the month (500 in, 120 out).
                Consulta("Insert Into BancoMV (OPBancariaNr, BancoContaNr, PVendaNr, DC, Valor, Lancamento, Compensacao, OPCompensacao, ContaContabilNr) Values (@p0, 0, @p1, 0, 500, @p2, @p2, @p0, @p3), (@p0+1, 0, @p1, 1, -120, @p2, @p2, @p0+1, @p4)", nrMV, emp, Today, conta(rc & ".01.001"), conta(pg & ".01.001"))
                marca("cbRealizado", True)
                ' Choosing the realized flow unchecks the projected flow.
                Assert.False(CType(ctl("cbProjetado"), Galdenix.Check).Checked)
                ctl("De").Text = New Date(Today.Year, Today.Month, 1).ToString("dd/MM/yyyy")
                Assert.True(Chama(f, "GetFinanceiro", ctl("cmdFinanceiro")))
                Assert.Equal("0_11M", ctl("PesquisaNr").Text)
                Dim atual = Today.Month & "-" & Today.Year
                Assert.Equal(500D, CDec(linha(rc).Cells.Item(atual).Value))
                Assert.Equal(-120D, CDec(linha(pg & ".01").Cells.Item(atual).Value))
                ' The movement is 500 - 120 = 380, and the closing balance is the opening balance
                ' plus 380.
                Assert.Equal(380D, CDec(cab.Rows(1).Cells(atual).Value))
                Assert.Equal(CDec(cab.Rows(0).Cells(atual).Value) + 380D, CDec(cab.Rows(2).Cells(atual).Value))
            End Using
        Finally
            ' Titles are deleted before their receivable and payable, and access rows before the
            ' company.
            Consulta("Delete From BancoMV Where PVendaNr=@p0; Delete From RCTitulos Where ReceberNr=@p1; Delete From Receber Where ReceberNr=@p1; Delete From PGTitulos Where PagarNr=@p2; Delete From Pagar Where PagarNr=@p2", emp, nrR, nrP)
            Consulta("Delete From PlanoConta Where Plano='0' And (ContaContabil Like @p0 Or ContaContabil Like @p1); Delete From Colaborador Where ColaboradorNr=@p2; Delete From UsuarioPVenda Where PVendaNr=@p3; Delete From PVenda Where PVendaNr=@p3", rc & "%", pg & "%", colab, emp)
        End Try
    End Sub

    ''' <summary>The annual budget of a company for two accounts: amounts typed in the monthly columns are
    ''' kept per account and month, each account's total follows them, a zero removes the month, and the
    ''' year opens again with the amounts and totals.</summary>
    <Fact>
    Sub BudgetDeDuasContasPorMesComTotais()
        Assert.True(Login("admin", "admin"))
        Dim emp = CInt(Consulta("Insert Into PVenda (PVenda, NomeCurto) Values (@p0, @p0); Select SCOPE_IDENTITY()", Unico("Emp")))
        Consulta("Insert Into UsuarioPVenda (UsuarioNr, PVendaNr) Values (1, @p0)", emp)
        Dim digitos = Livres("Select Count(*) From PlanoConta Where Plano='0' And ContaContabil Like @p0")
        ' Two level-3 accounts are inserted without their parents; the budget grid only needs them
        ' to exist in plan '0'.
        Dim contas = {digitos(0) & ".01.001", digitos(1) & ".01.001"}
        For Each c In contas
            Consulta("Insert Into PlanoConta (ContaContabil, Descricao, Plano) Values (@p0, @p1, '0')", c, "Conta " & c)
        Next
        Try
            Using f = Abre(New AGE.Budget)
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                Assert.True(Valida(f, "PVendaNr", emp.ToString))
                ' Typing the company number fills its name, which begins with the "Emp" prefix.
                Assert.StartsWith("Emp ", f.Controls("PVenda").Text)
                Valida(f, "Ano", "2027")
                ' The grid shows each account as its code followed by a space and the description,
                ' so the row is matched by that prefix.
                Dim linha = Function(c As String) g.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("ContaContabil").Value).StartsWith(c & " "))
                ' Typed as a user does: the cell is entered, edited and left (the column's callfunction keeps it).
                Dim digita = Sub(c As String, mes As Integer, texto As String)
                                 ' Columns are named month-year. Moving to Saldo afterwards leaves
                                 ' the cell, which is what stores the amount.
                                 g.CurrentCell = linha(c).Cells.Item(mes & "-2027")
                                 If Not g.IsCurrentCellInEditMode Then g.BeginEdit(True)
                                 g.EditingControl.Text = texto
                                 g.CurrentCell = linha(c).Cells.Item("Saldo")
                             End Sub
                digita(contas(0), 1, "1000")
                digita(contas(0), 2, "1500,50")
                digita(contas(1), 1, "800")
                digita(contas(1), 12, "200")
                ' The totals follow the typed months: 1000 + 1500.50 = 2500.50 and 800 + 200 =
                ' 1000.
                Assert.Equal(2500.5D, CDec(linha(contas(0)).Cells.Item("Total").Value))
                Assert.Equal(1000D, CDec(linha(contas(1)).Cells.Item("Total").Value))
                g.CurrentCell = linha(contas(0)).Cells.Item("Total")
                ' Total is computed, so its cell is read-only.
                Assert.True(g.CurrentCell.ReadOnly)
                ' Returns the count of stored months and their sum as text. SQL writes the decimal
                ' with a dot, for example "2|2500.50".
                Dim soma = Function(c As String) Consulta("Select Concat(Count(*),'|',Sum(Valor)) From Budget B Inner Join PlanoConta P On P.ContaContabilNr=B.ContaContabilNr Where B.PVendaNr=@p0 And B.Ano=2027 And P.ContaContabil=@p1", emp, c)
                Assert.Equal("2|2500.50", soma(contas(0)))
                Assert.Equal("2|1000.00", soma(contas(1)))
                ' A zero takes the month out.
                digita(contas(1), 12, "0")
                ' A zero removes the month's row rather than storing 0, leaving one month of 800.
                Assert.Equal("1|800.00", soma(contas(1)))
                Assert.Equal(800D, CDec(linha(contas(1)).Cells.Item("Total").Value))
                ' The year again: the amounts and totals as kept.
                Valida(f, "Ano", "2028")
                Valida(f, "Ano", "2027")
                Assert.Equal(1500.5D, CDec(linha(contas(0)).Cells.Item("2-2027").Value))
                Assert.Equal(2500.5D, CDec(linha(contas(0)).Cells.Item("Total").Value))
                Assert.Equal(800D, CDec(linha(contas(1)).Cells.Item("Total").Value))
            End Using
        Finally
            ' Budget rows are deleted before their accounts, and access rows before the company.
            Consulta("Delete From Budget Where PVendaNr=@p0; Delete From PlanoConta Where Plano='0' And ContaContabil In (@p1, @p2); Delete From UsuarioPVenda Where PVendaNr=@p0; Delete From PVenda Where PVendaNr=@p0", emp, contas(0), contas(1))
        End Try
    End Sub

    ''' <summary>A stoppage reason is deleted from its grid (Delete on its row, confirmed).</summary>
    <Fact>
    Sub ParalisacaoPJExclui()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("PP")
        Consulta("Insert Into ParalisacaoPJ (Paralisacao, ResponsabilidadeNr) Values (@p0, 1)", nome)
        Using f = Abre(New AGE.ParalisacaoPJ)
            ' With nothing using the reason, Exclui returns only the confirmation; the table must
            ' then no longer hold it.
            Assert.Equal({"Confirma exclusão do Motivo?"}, Exclui(f, Linha(f, "Paralisacao", nome)))
        End Using
        Assert.Null(Consulta("Select ParalisacaoNr From ParalisacaoPJ Where Paralisacao=@p0", nome))
    End Sub
End Class
