''' <summary>
''' The system screens through their own handlers: report catalogue and viewer, dashboards, users,
''' rights, connected users, companies, parameters, decimals, database update, about and the logs.
''' </summary>
Public Class SistemaTests
    ''' <summary>
    ''' Creates the screen through its parameterless constructor and shows it owned by the main
    ''' window, so each test can wrap it in a Using block that disposes it when the test ends.
    ''' </summary>
    Private Function Abre(Of T As {Form, New})() As T
        Dim f As New T
        f.Show(MainWindow())
        Return f
    End Function

    ''' <summary>
    ''' Looks in the screen's grid named dgdados for the first row whose cell in the given column
    ''' matches the value, comparing both as strings, so a key read back from the database matches
    ''' the grid cell even when the two hold different numeric types. Returns Nothing when no row
    ''' matches, which the Null and NotNull assertions rely on.
    ''' </summary>
    Private Function Linha(f As Form, coluna As String, valor As Object) As DataGridViewRow
        Return CType(f.Controls("dgdados"), DataGridView).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells(coluna).Value.ToString = valor.ToString)
    End Function

    ''' <summary>
    ''' Each key must be the name of a control on the screen, because the control found by that name
    ''' has its Text set. InsertGrid is then invoked with the GradeIns control, and the messages
    ''' gathered during that call are returned so tests can assert on an empty list or on a refusal.
    ''' </summary>
    Private Function Grava(f As Form, valores As Dictionary(Of String, String)) As List(Of String)
        For Each v In valores : f.Controls(v.Key).Text = v.Value : Next
        Return Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns")))
    End Function

    ''' <summary>
    ''' The "N" format gives 32 hex digits with no hyphens, and the first eight are kept. For
    ''' example, Unico("T") yields "T" followed by eight hex digits, so each run writes names that
    ''' are unlikely to match rows left by earlier runs.
    ''' </summary>
    Private Shared Function Unico(prefixo As String) As String
        Return prefixo & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Sub RelatoriosCadastraRecusaDuplicadoEExclui()
        Assert.True(Login("admin", "admin"))
        ' The Form column gets a value unique to this run, so the Select on Form below finds only
        ' the row this test inserts.
        Dim tela = Unico("T")
        Using f = Abre(Of AGE.Relatorios)()
            Dim dados As New Dictionary(Of String, String) From {{"Form", tela}, {"Descricao", "Lista"}, {"Report", "Lista.rdlc"}, {"Params", "Relatorios;1"}}
            Assert.Empty(Grava(f, dados))
            ' Inserting through the grid does not hand back the new key, so it is read from the
            ' table by the unique Form value.
            Dim nr = Consulta("Select ReportNr From Relatorio Where Form=@p0", tela)
            Assert.NotNull(Linha(f, "ReportNr", nr))
            ' The same values are written again; the screen must refuse them with exactly one
            ' message and insert nothing.
            Assert.Equal({"Relatório já cadastrado."}, Grava(f, dados))
            ' Double-clicking the row loads it into the editing fields, so the next Grava call
            ' changes the existing row instead of adding a new one, as the Descricao check below
            ' shows.
            Chama(f, "DG_DblClick", Linha(f, "ReportNr", nr))
            Assert.Empty(Grava(f, New Dictionary(Of String, String) From {{"Descricao", "Lista B"}}))
            Assert.Equal("Lista B", Consulta("Select Descricao From Relatorio Where ReportNr=@p0", nr))
            ' RemoveRow is invoked with the grid as the active control, as it is when the user
            ' deletes from the grid.
            f.ActiveControl = f.Controls("dgdados")
            ' DialogResult.Yes answers the confirmation, and the Null check then proves the row is
            ' gone from the table.
            Mensagens(Sub() Chama(f, "RemoveRow", Linha(f, "ReportNr", nr)), DialogResult.Yes)
            Assert.Null(Consulta("Select ReportNr From Relatorio Where ReportNr=@p0", nr))
        End Using
    End Sub

    <Fact>
    Sub DashboardsCadastraRecusaDuplicadoEExclui()
        Assert.True(Login("admin", "admin"))
        Dim painel = Unico("P")
        Using f = Abre(Of AGE.Dashboards)()
            ' dPassado and dFuturo are typed as text into the fields, and the check below confirms
            ' that dPassado is stored as the number 30.
            Dim dados As New Dictionary(Of String, String) From {{"Dashboard", painel}, {"dPassado", "30"}, {"dFuturo", "5"}}
            Assert.Empty(Grava(f, dados))
            Dim nr = Consulta("Select DashboardNr From Dashboard Where Dashboard=@p0", painel)
            Assert.Equal(30, CInt(Consulta("Select dPassado From Dashboard Where DashboardNr=@p0", nr)))
            Assert.NotNull(Linha(f, "DashboardNr", nr))
            ' A second insert with the same Dashboard name must be refused with the duplicate
            ' message.
            Assert.Equal({"Dashboard já cadastrado."}, Grava(f, dados))
            f.ActiveControl = f.Controls("dgdados")
            Mensagens(Sub() Chama(f, "RemoveRow", Linha(f, "DashboardNr", nr)), DialogResult.Yes)
            Assert.Null(Consulta("Select DashboardNr From Dashboard Where DashboardNr=@p0", nr))
        End Using
    End Sub
    <Fact>
    Sub RelatorioDoCatalogoMostraAsLinhasEGravaPDF()
        Assert.True(Login("admin", "admin"))
        ' numero serves both as the FormQuery number that the report's Params point to and as the
        ' name of the PDF file the report writes.
        Dim numero = Unico("R"), arquivo = Unico("Rel") & ".rdlc"
        Dim pasta = Path.Combine(Application.StartupPath, "Relatorios")
        Directory.CreateDirectory(pasta)
        ' A minimal .rdlc file is placed in the Relatorios folder beside the program so the
        ' catalogue entry points at a file that exists.
        File.WriteAllText(Path.Combine(pasta, arquivo), "<Report/>")
        ' The query is stored under Consulta 'Relatorios' with this run's number, matching the
        ' "Relatorios;" & numero value written to Params in the next line.
        Consulta("Insert Into FormQuery (Consulta, Numero, Query) Values ('Relatorios', @p0, 'Select Usuario, Nome From Usuarios Order By UsuarioNr')", numero)
        ' SCOPE_IDENTITY in the same batch returns the ReportNr just inserted.
        Dim nr = Consulta("Insert Into Relatorio (Form, Descricao, Report, Params) Values ('Relatorios', 'Usuários', @p0, @p1); Select SCOPE_IDENTITY()", arquivo, "Relatorios;" & numero)
        Try
            Using f = Abre(Of AGE.Relatorios)()
                Dim dr = Linha(f, "ReportNr", nr)
                ' argReport is assembled as Report, Params and title separated by tabs, taken from
                ' the catalogue row, and then MontarReport builds the report for that row with the
                ' given PDF name.
                Dim relatorio = Sub(pdf As String)
                               AGE.AGEDeclares.Mula.argReport = dr.Cells("Report").Value & vbTab & dr.Cells("Params").Value & vbTab & "Usuários"
                               AGE.My.MyProject.Forms.FReport.MontarReport(f.Controls, dr, "", 1, pdf)
                           End Sub
                relatorio(numero)
                ' Code page 28591 maps every byte to exactly one character, so the binary PDF
                ' reads back without decoding errors and its header and text can be matched as
                ' strings.
                Dim texto = File.ReadAllText(Path.Combine(Application.StartupPath, "Temp", numero & ".pdf"), Text.Encoding.GetEncoding(28591))
                Assert.StartsWith("%PDF", texto)
                Assert.Contains("(admin | Administrador)", texto)
                ' The Cabecalho grid on the report form holds the query's result table, and its
                ' row count must equal the count of Usuarios because the stored query has no
                ' filter.
                Dim g = AGE.My.MyProject.Forms.FReport.Controls.Find("Cabecalho", True).OfType(Of DataGridView).Single
                Dim linhas = CType(g.DataSource, DataTable).Rows.Count
                ' The report form is disposed before the count is asserted, so a failed assertion
                ' does not leave it open.
                AGE.My.MyProject.Forms.FReport.Dispose()
                Assert.Equal(CInt(Consulta("Select Count(*) From Usuarios")), linhas)
            End Using
        Finally
            ' The Finally block removes both rows and both files even when an assertion fails.
            Consulta("Delete From Relatorio Where ReportNr=@p0; Delete From FormQuery Where Consulta='Relatorios' And Numero=@p1", nr, numero)
            File.Delete(Path.Combine(pasta, arquivo))
            File.Delete(Path.Combine(Application.StartupPath, "Temp", numero & ".pdf"))
        End Try
    End Sub
    <Fact>
    Sub DecimaisGravaERecusaCampoVazio()
        Assert.True(Login("admin", "admin"))
        ' The stored value is kept so the Finally block can put it back.
        Dim antes = CInt(Consulta("Select Qtde From Decimais"))
        ' Every open form except the main window is closed before Decimais opens.
        Application.OpenForms.Cast(Of Form).Where(Function(x) x IsNot MainWindow()).ToList.ForEach(Sub(x) x.Close())
        Using f = Abre(Of AGE.Decimais)()
            Assert.Equal(antes.ToString, f.Controls("Qtde").Text)
            ' (antes + 1) Mod 6 always differs from antes while antes is between 0 and 5. For
            ' example, 2 becomes 3 and 5 wraps to 0.
            f.Controls("Qtde").Text = ((antes + 1) Mod 6).ToString
            Try
                ' The success message is compared whole, including the two vbCr line breaks.
                Assert.Equal({"Decimais gravadas com sucesso." & vbCr & vbCr & "Feche o sistema e abra novamente para que as configurações sejam aplicadas!"}, Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal((antes + 1) Mod 6, CInt(Consulta("Select Qtde From Decimais")))
                ' A single row after the save shows that Decimais is updated in place rather than
                ' given a second row.
                Assert.Equal(1, CInt(Consulta("Select Count(*) From Decimais")))
                f.Controls("Peso").Text = ""
                ' With Peso empty the save is refused with one message.
                Assert.Equal({"Necessário informar."}, Mensagens(Sub() Chama(f, "UPDateForm")))
            Finally
                Consulta("Update Decimais Set Qtde=@p0", antes)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Single requires exactly one row with that PersonalNr and throws when there is none or more
    ''' than one. The method returns that row's Personalizacao cell.
    ''' </summary>
    Private Function Parametro(f As Form, nr As Integer) As DataGridViewCell
        Dim dg = CType(f.Controls("dgdados"), DataGridView)
        Return dg.Rows.Cast(Of DataGridViewRow).Single(Function(r) CInt(r.Cells("PersonalNr").Value) = nr).Cells("Personalizacao")
    End Function

    ''' <summary>
    ''' The cell is made current before editing, and EditingControl exists only after BeginEdit.
    ''' Typing and EndEdit run inside Mensagens, so any message raised while the value is committed
    ''' is returned.
    ''' </summary>
    Private Function Muda(cell As DataGridViewCell, valor As Object) As List(Of String)
        Dim dg = cell.DataGridView
        dg.CurrentCell = cell
        Return Mensagens(Sub()
                             dg.BeginEdit(True)
                             dg.EditingControl.Text = valor
                             dg.EndEdit()
                         End Sub)
    End Function

    <Fact>
    Sub ParametrosGravaMascaraEConfereLancamentosAntes()
        Assert.True(Login("admin", "admin"))
        Dim mascara = Consulta("Select Personalizacao From Personal Where PersonalNr=2000")
        ' -1 - Count(*) is always negative. For example, with 5 orders it gives -6, which serves
        ' as this test's PedidoNr.
        Dim pedido = CInt(Consulta("Select -1 - Count(*) From PedidoVenda"))
        Using f = Abre(Of AGE.Parametros)()
            Try
                ' "#..##" is rejected without any message, and the stored mask stays as it was.
                Assert.Empty(Muda(Parametro(f, 2000), "#..##"))
                Assert.Equal(mascara, Consulta("Select Personalizacao From Personal Where PersonalNr=2000"))
                Consulta("Insert Into PedidoVenda (Serie, PedidoNr, PVendaNr, MovimentoNr, CDCNr) Values (1, @p0, 1, 1, 1)", pedido)
                ' While an order exists, the change is refused with a message that names that
                ' order's number, and the mask is not stored.
                Assert.Equal({"Pedido de Venda " & pedido & ", contém centro de custo"}, Muda(Parametro(f, 2000), "#.##"))
                Assert.Equal(mascara, Consulta("Select Personalizacao From Personal Where PersonalNr=2000"))
                Consulta("Delete From PedidoVenda Where PedidoNr=@p0", pedido)
                ' Once the order is deleted, the same kind of change is accepted and stored.
                Assert.Empty(Muda(Parametro(f, 2000), "##.##"))
                Assert.Equal("##.##", Consulta("Select Personalizacao From Personal Where PersonalNr=2000"))
                ' For PersonalNr 1500, typing "x" raises no message and leaves "1" stored.
                Assert.Empty(Muda(Parametro(f, 1500), "x"))
                Assert.Equal("1", Consulta("Select Personalizacao From Personal Where PersonalNr=1500"))
            Finally
                ' Both the inserted order and the original mask are restored even when an
                ' assertion fails.
                Consulta("Delete From PedidoVenda Where PedidoNr=@p0; Update Personal Set Personalizacao=@p1 Where PersonalNr=2000", pedido, mascara)
            End Try
        End Using
    End Sub
    <Fact>
    Sub ParametrosGravaAoSairDaCelulaComReturnOuTab()
        Assert.True(Login("admin", "admin"))
        Dim pasta = Consulta("Select Personalizacao From Personal Where PersonalNr=4000"), meses = Consulta("Select Personalizacao From Personal Where PersonalNr=4060")
        Using f = Abre(Of AGE.Parametros)()
            Try
                ' Each tuple holds the PersonalNr, the value to type and the key that leaves the
                ' cell, so both Return and Tab are checked as ways to commit the edit.
                For Each c In {(4000, "Boletos", Keys.Return), (4060, "13", Keys.Tab)}
                    Dim cell = Parametro(f, c.Item1), dg = cell.DataGridView
                    ' The grid gets focus first so the key sent next is handled by its editing
                    ' control.
                    dg.Focus() : dg.CurrentCell = cell : dg.BeginEdit(True)
                    dg.EditingControl.Text = c.Item2
                    Assert.Empty(Mensagens(Sub() Tecla(dg.EditingControl, c.Item3)))
                    Assert.Equal(c.Item2, Consulta("Select Personalizacao From Personal Where PersonalNr=@p0", c.Item1))
                Next
            Finally
                Consulta("Update Personal Set Personalizacao=@p0 Where PersonalNr=4000; Update Personal Set Personalizacao=@p1 Where PersonalNr=4060", pasta, meses)
            End Try
        End Using
    End Sub

    <Fact>
    Sub ParametrosValorRecusadoVoltaAoGravado()
        Assert.True(Login("admin", "admin"))
        Using f = Abre(Of AGE.Parametros)()
            For Each c In {(4062, "abc"), (2002, "#..##")}
                ' The stored value is read before editing so it can be compared after the refused
                ' edit.
                Dim cell = Parametro(f, c.Item1), dg = cell.DataGridView, gravado = Consulta("Select Personalizacao From Personal Where PersonalNr=@p0", c.Item1)
                dg.Focus() : dg.CurrentCell = cell : dg.BeginEdit(True)
                dg.EditingControl.Text = c.Item2
                ' A refused value raises no message at all.
                Assert.Empty(Mensagens(Sub() Tecla(dg.EditingControl, Keys.Tab)))
                Assert.Equal(gravado, Consulta("Select Personalizacao From Personal Where PersonalNr=@p0", c.Item1))
                ' The cell's displayed value also returns to the stored one, not only the database
                ' row.
                Assert.Equal(gravado, cell.FormattedValue)
            Next
        End Using
    End Sub

    ''' <summary>Types a value into an old-style field and validates it with the handler the screen attached.</summary>
    Private Function Valida(f As Form, campo As String, valor As String) As List(Of String)
        Dim ctrl = f.Controls(campo)
        ctrl.Text = valor
        ' clsCtrls is a private field, so it is read by reflection. GetValue returns Object, which
        ' makes the TextValidating call on the next line late-bound.
        Dim cls = f.GetType().GetField("clsCtrls", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
        Return Mensagens(Sub() cls.TextValidating(ctrl, New ComponentModel.CancelEventArgs))
    End Function

    <Fact>
    Sub UsuariosCriaEditaExcluiERecusaDuplicado()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("u")
        ' nr is declared outside the Try so the Finally block can still run when the user was
        ' never created.
        Dim nr As Object = Nothing
        Try
            Using f = Abre(Of AGE.Usuarios)()
                Assert.Empty(Valida(f, "Usuario", nome))
                Assert.Equal(nome, f.Controls("Usuario").Text)
                f.Controls("Nome").Text = "Usuário de teste"
                f.Controls("email").Text = nome & "@empresa.example"
                ' Senha is validated first, so Senhax is checked against it: a different value
                ' gives the mismatch message and the same value gives none.
                Valida(f, "Senha", "abc1")
                Assert.Equal({"As senhas devem ser iguais!"}, Valida(f, "Senhax", "abc2"))
                Assert.Empty(Valida(f, "Senhax", "abc1"))
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                nr = Consulta("Select UsuarioNr From Usuarios Where Usuario=@p0", nome)
                Assert.NotNull(nr)
                ' After a successful save the screen clears its fields.
                Assert.Equal("", f.Controls("Usuario").Text)
                ' Validating UsuarioNr loads the saved user back into the fields, which is what
                ' the following edit relies on.
                Assert.Empty(Valida(f, "UsuarioNr", nr.ToString))
                Assert.Equal(nome, f.Controls("Usuario").Text)
                f.Controls("Nome").Text = "Outro nome"
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal("Outro nome", Consulta("Select Nome From Usuarios Where UsuarioNr=@p0", nr))
            End Using
            ' Logging in with the new password proves it was saved. The admin login afterwards
            ' restores the session the rest of the test needs.
            Assert.True(Login(nome, "abc1"))
            Assert.True(Login("admin", "admin"))
            Using f = Abre(Of AGE.Usuarios)()
                Valida(f, "UsuarioNr", nr.ToString)
                ' After DeleteForm with Yes, the row stays in the table with Excluido set to 1.
                Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes)
                Assert.Equal(1, CInt(Consulta("Select Excluido From Usuarios Where UsuarioNr=@p0", nr)))
                Assert.Empty(Valida(f, "Usuario", nome))
                f.Controls("Nome").Text = "Repetido"
                Valida(f, "Senha", "x") : Valida(f, "Senhax", "x")
                ' A new user with the name of the excluded one is refused, and the count check
                ' shows no second row was inserted.
                Assert.Equal({"Não foi possível inserir Usuário"}, Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal(1, CInt(Consulta("Select Count(*) From Usuarios Where Usuario=@p0", nome)))
            End Using
        Finally
            ' admin logs in again here because the test may have stopped while the test user was
            ' logged in.
            Assert.True(Login("admin", "admin"))
            Consulta("Delete From Usuarios Where Usuario=@p0", nome)
        End Try
    End Sub
    <Fact>
    Sub UsersOnDesconectaOutroUsuarioENaoASiProprio()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("u")
        ' The user is inserted as active, with Device set to this machine's host name.
        Dim nr = Consulta("Insert Into Usuarios (Usuario, Nome, Ativo, Device) Values (@p0, @p0, 1, @p1); Select SCOPE_IDENTITY()", nome, Net.Dns.GetHostName)
        Try
            Using f = Abre(Of AGE.UsersOn)()
                Dim dg = CType(f.Controls("FGrade"), DataGridView)
                ' Rows are matched on the formatted UsuarioNr text, so either an Integer or a key
                ' returned from the database can be passed.
                Dim linha = Function(n As Object) dg.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells("UsuarioNr").FormattedValue.ToString = n.ToString)
                ' Row 1 is the logged-in admin, and disconnecting it must be refused.
                dg.CurrentCell = linha(1).Cells("Usuario")
                Assert.Equal({"Não é possivel desconectar a si próprio."}, Mensagens(Sub() Chama(f, "UserLogoff", f.Controls("cmdLogoff"), Nothing)))
                dg.CurrentCell = linha(nr).Cells("Usuario")
                Assert.Equal({"Usuário desconectado."}, Mensagens(Sub() Chama(f, "UserLogoff", f.Controls("cmdLogoff"), Nothing)))
                ' Disconnecting the other user sets Ativo to 0, and that user's row leaves the
                ' list.
                Assert.Equal(0, CInt(Consulta("Select Ativo From Usuarios Where UsuarioNr=@p0", nr)))
                Assert.Null(linha(nr))
            End Using
            ' More users on than the list's 17 first rows: each one is listed.
            For i = 1 To 17 : Consulta("Insert Into Usuarios (Usuario, Nome, Ativo, Device) Values (@p0, @p0, 1, @p1)", nome & "x" & i, Net.Dns.GetHostName) : Next
            Using f = Abre(Of AGE.UsersOn)()
                Assert.Equal(17, CType(f.Controls("FGrade"), DataGridView).Rows.Cast(Of DataGridViewRow).Count(Function(r) r.Cells("Usuario").FormattedValue.ToString.StartsWith(nome & "x")))
            End Using
            ' The 17 extra users are removed before the next check so they do not count as
            ' connected.
            Consulta("Delete From Usuarios Where Usuario Like @p0", nome & "x%")
            ' keyUserNr is pointed at the user that was just disconnected. CheckUserOn must then
            ' return False and show a single message.
            ETL.Global.keyUserNr = nr
            Assert.Single(Mensagens(Sub() Assert.False(Chama(MainWindow(), "CheckUserOn"))))
        Finally
            Consulta("Delete From Usuarios Where UsuarioNr=@p0 Or Usuario Like @p1", nr, nome & "x%")
            Assert.True(Login("admin", "admin"))
        End Try
    End Sub
    Private Function AbreUPDDB() As Form
        ' The settings are written before the screen is created so it opens with the local FTP
        ' address, taken from AGE_FTP_PORT, and these credentials.
        AGE.My.Settings("FTPScripts") = "ftp://127.0.0.1:" & Environment.GetEnvironmentVariable("AGE_FTP_PORT") & "/sqlexec3"
        AGE.My.Settings("FTPUsuario") = "update"
        AGE.My.Settings("FTPSenha") = "update"
        Return Abre(Of AGE.UPDDB)()
    End Function

    Private Sub Marca(f As Form, ParamArray caixas() As String)
        ' Each of the four boxes is set on or off, so a box not named in caixas is always
        ' unchecked.
        For Each c In {"upEstrutura", "UpConsultas", "upListas", "upMenu"}
            CType(f.Controls(c), CheckBox).Checked = caixas.Contains(c)
        Next
    End Sub

    <Fact>
    Sub UPDDBExecutaOsScriptsNumeradosEmOrdemEParaNoQueFalha()
        Assert.True(Login("admin", "admin"))
        ' The database's current script number, stored in PersonalNr -2000, is where numbering
        ' starts.
        Dim atual = CInt(Consulta("Select Personalizacao From Personal Where PersonalNr=-2000"))
        Dim pasta = Path.Combine(Environment.GetEnvironmentVariable("AGE_DATA"), "ftp", "sqlexec3")
        Dim tabela = Unico("UPD")
        ' The third script inserts into a table with an extra X in its name, so it fails, and the
        ' fourth comes after that failure.
        Dim scripts = {"CREATE TABLE " & tabela & " (Nr int)", "INSERT INTO " & tabela & " (Nr) VALUES (2)", "INSERT INTO " & tabela & "X (Nr) VALUES (3)", "INSERT INTO " & tabela & " (Nr) VALUES (4)"}
        ' Script i is named with number atual + i + 1 padded to five digits. For example, with
        ' atual 120 the files are 00121 to 00124.
        Dim arquivo = Function(i As Integer) Path.Combine(pasta, (atual + i + 1).ToString("00000") & ".txt")
        Try
            For i = 0 To scripts.Length - 1 : File.WriteAllText(arquivo(i), scripts(i)) : Next
            Using f = AbreUPDDB()
                Assert.Equal(atual.ToString("00000"), f.Controls("vAtual").Text)
                Marca(f, "upEstrutura")
                ' Only the structure box is checked, and running the update shows exactly one
                ' message.
                Dim vistas = Mensagens(Sub() Chama(f, "cmdAtualizar_Click", f.Controls("cmdAtualizar"), EventArgs.Empty))
                Assert.Single(vistas)
                ' The number advances by 2, one for each script that succeeded before the failing
                ' one.
                Assert.Equal((atual + 2).ToString("00000"), f.Controls("vAtual").Text)
            End Using
            Assert.Equal((atual + 2).ToString("00000"), Consulta("Select Personalizacao From Personal Where PersonalNr=-2000"))
            ' A sum of 2 proves that only the first insert ran and the fourth script did not.
            Assert.Equal(2, CInt(Consulta("Select Sum(Nr) From " & tabela)))
            Assert.False(File.Exists(Path.Combine(Application.StartupPath, "Temp", Path.GetFileName(arquivo(2)))))
        Finally
            For i = 0 To scripts.Length - 1 : File.Delete(arquivo(i)) : Next
            Consulta("Update Personal Set Personalizacao=@p0 Where PersonalNr=-2000", atual.ToString("00000"))
            ' The DROP sits in its own Try/Catch because the table may not exist if the create
            ' script never ran.
            Try : Consulta("DROP TABLE " & tabela) : Catch : End Try
        End Try
    End Sub

    <Fact>
    Sub UPDDBRecusaOutroUsuarioConectadoEQuemNaoEAdministrador()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("u")
        Dim nr = Consulta("Insert Into Usuarios (Usuario, Nome, Ativo, Device) Values (@p0, @p0, 1, @p1); Select SCOPE_IDENTITY()", nome, Net.Dns.GetHostName)
        Try
            Using f = AbreUPDDB()
                Marca(f, "UpConsultas")
                ' The inserted active user plus admin make two connected users, and the update is
                ' refused with this message.
                Assert.Equal({"Existem 2 usuários conectados." & vbCr & vbCr & "Para efetuar essa operação, somente o administrador deve estar conectado."},
                             Mensagens(Sub() Chama(f, "cmdAtualizar_Click", f.Controls("cmdAtualizar"), EventArgs.Empty)))
            End Using
            ' Setting UserNr to the new user makes the session non-administrator, so opening the
            ' screen is refused and the form is disposed.
            AGE.AGEDeclares.EPC.UserNr = nr
            Dim outro As Form = Nothing
            Assert.Equal({"Operação permitida apenas para usuário Administrador."}, Mensagens(Sub() outro = AbreUPDDB()))
            Assert.True(outro.IsDisposed)
        Finally
            ' UserNr is set back to 1 so later tests run as admin.
            AGE.AGEDeclares.EPC.UserNr = 1
            Consulta("Delete From Usuarios Where UsuarioNr=@p0", nr)
        End Try
    End Sub
    <Fact>
    Sub SobreMostraVersoesEPrimeiraEmpresa()
        Assert.True(Login("admin", "admin"))
        Using f = Abre(Of AGE.Sobre)()
            ' The application date shown is the last write time of the entry assembly, in short
            ' date format.
            Assert.Equal(File.GetLastWriteTime(Reflection.Assembly.GetEntryAssembly().Location).ToShortDateString, f.Controls("UPAPP").Text)
            Assert.Equal(Consulta("Select Personalizacao From Personal Where PersonalNr=-1000"), f.Controls("UPDB").Text)
            Assert.Equal(Consulta("Select Personalizacao From Personal Where PersonalNr=-2000"), f.Controls("UPEstru").Text)
            ' The company shown is the one with the lowest PVendaNr.
            Assert.Equal(Consulta("Select Top 1 PVenda From PVenda Order By PVendaNr"), f.Controls("Pvenda").Text)
        End Using
    End Sub
    Private Function Direitos(usuario As Object, tela As String) As DataRow
        Dim c As AGE.AGEClass.Acessocls = Nothing
        ' GetAcesso returns a row whose columns are read by the tests: Le, Inclui, Exclui, and one
        ' column for each button of the screen.
        Return New AGE.QSQL.UserApl().GetAcesso(0, tela, CInt(usuario), c)
    End Function

    Private Function Apl(tela As String, Optional botao As String = Nothing) As Integer
        ' Without a button the row selected is the screen's own (Button Is Null); with a button it
        ' is that button's row. When unused, @p1 is passed as Nothing.
        Return CInt(Consulta("Select APLNr From Aplicacao Where APL='AGE' And Form=@p0 And " & If(botao Is Nothing, "Button Is Null", "Button=@p1"), tela, botao))
    End Function

    <Fact>
    Sub AcessosLiberaTelasEmpresaEBloqueiaBotao()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("u")
        ' The admin's stored password is copied into the new user, so the login later succeeds
        ' with "admin".
        Dim nr = Consulta("Insert Into Usuarios (Usuario, Nome, Senha) Select @p0, @p0, Senha From Usuarios Where UsuarioNr=1; Select SCOPE_IDENTITY()", nome)
        Try
            Using f = Abre(Of AGE.Acessos)()
                f.Controls("UsuarioNr").Text = nr.ToString
                ' Validating UsuarioNr loads that user into the screen and fills its rights grids.
                OForm.Funcs.TextValidating(f.Controls("UsuarioNr"), New ComponentModel.CancelEventArgs)
                Assert.Equal(nome, f.Controls("Usuario").Text)
                Dim dg = CType(f.Controls("dgApl"), DataGridView)
                Dim linhaApl = Function(n As Integer) dg.Rows.Cast(Of DataGridViewRow).Single(Function(r) CInt(r.Cells("AplNr").Value) = n)
                For Each tela In {"Familia", "Relatorios", "PedidoVenda"}
                    linhaApl(Apl(tela)).Cells("Le").Value = True
                Next
                linhaApl(Apl("Familia")).Cells("Inclui").Value = True
                linhaApl(Apl("PedidoVenda", "cmdRetorno")).Cells("Le").Value = True
                ' A button's row offers no Inclui checkbox, only a text cell, so a button right is
                ' granted only through Le.
                Assert.Equal(GetType(DataGridViewTextBoxCell), linhaApl(Apl("PedidoVenda", "cmdSaldo")).Cells("Inclui").GetType)
                ' The Acessa box in the first company row grants that company, and the check after
                ' saving expects it to be PVendaNr 1.
                CType(f.Controls("dgDados"), DataGridView).Rows(0).Cells("Acessa").Value = True
                Chama(f, "UPDateForm")
                Assert.Equal("", f.Controls("UsuarioNr").Text)
            End Using
            Assert.Equal(1, CInt(Consulta("Select Count(*) From UsuarioPVenda Where UsuarioNr=@p0 And PVendaNr=1", nr)))
            Dim familia = Direitos(nr, "Familia")
            ' Familia got Le and Inclui but not Exclui.
            Assert.Equal({1, 1, 0}, {CInt(familia("Le")), CInt(familia("Inclui")), CInt(familia("Exclui"))})
            Assert.Equal(1, CInt(Direitos(nr, "Relatorios")("Le")))
            ' Parametros was never granted, so its Le is 0.
            Assert.Equal(0, CInt(Direitos(nr, "Parametros")("Le")))
            Dim pedido = Direitos(nr, "PedidoVenda")
            ' cmdRetorno was granted and cmdSaldo was not.
            Assert.Equal({1, 1, 0}, {CInt(pedido("Le")), CInt(pedido("cmdRetorno")), CInt(pedido("cmdSaldo"))})
            Assert.True(Login(nome, "admin"))
            ' Opening a screen goes through the main window's menu handler, with the screen's name
            ' in the item's Tag.
            Dim abreTela = Sub(tela As String) Chama(MainWindow(), "ShowMenuItem", New ToolStripMenuItem With {.Tag = tela}, EventArgs.Empty)
            Assert.Empty(Mensagens(Sub() abreTela("Relatorios")))
            Assert.Equal({"Acesso não autorizado"}, Mensagens(Sub() abreTela("Parametros")))
            ' The Relatorios screen opened by the allowed menu call is closed so it does not stay
            ' open for later tests.
            Application.OpenForms.Cast(Of Form).Where(Function(x) x.Name = "Relatorios").ToList.ForEach(Sub(x) x.Close())
        Finally
            Assert.True(Login("admin", "admin"))
            Consulta("Delete From AplUser Where UserNr=@p0; Delete From UsuarioPVenda Where UsuarioNr=@p0; Delete From Usuarios Where UsuarioNr=@p0", nr)
        End Try
    End Sub

    <Fact>
    Sub DireitosDaTelaEDeCadaBotaoSaemDoPivoDeAplUser()
        Assert.True(Login("admin", "admin"))
        Dim nr = Consulta("Insert Into Usuarios (Usuario, Nome) Values (@p0, @p0); Select SCOPE_IDENTITY()", Unico("u"))
        Dim grava = Sub(tela As String, botao As String, le As Integer, inclui As Integer)
                        ' Deleting first and then inserting keeps one AplUser row per user and
                        ' APLNr, so a later call replaces the earlier rights.
                        Consulta("Delete From AplUser Where UserNr=@p0 And APLNr=@p1; Insert Into AplUser (UserNr, APLNr, Le, Inclui, Exclui) Values (@p0, @p1, @p2, @p3, 0)", nr, Apl(tela, botao), le, inclui)
                    End Sub
        Try
            Dim semLinha = Direitos(nr, "PedidoVenda")
            ' Without any AplUser rows, every right reads as 0.
            Assert.Equal({0, 0, 0}, {CInt(semLinha("Le")), CInt(semLinha("Inclui")), CInt(semLinha("Exclui"))})
            grava("PedidoVenda", Nothing, -1, -1)
            grava("PedidoVenda", "cmdRetorno", -1, -1)
            grava("PedidoVenda", "cmdSaldo", -1, -1)
            Dim todos = Direitos(nr, "PedidoVenda")
            ' A stored -1 is read back as 1.
            Assert.Equal({1, 1, 1, 1}, {CInt(todos("Le")), CInt(todos("Inclui")), CInt(todos("cmdRetorno")), CInt(todos("cmdSaldo"))})
            grava("PedidoVenda", "cmdSaldo", 0, -1)
            Dim bloqueado = Direitos(nr, "PedidoVenda")
            ' Clearing Le on cmdSaldo blocks only that button and leaves the screen's other rights
            ' in place.
            Assert.Equal({1, 1, 1, 0}, {CInt(bloqueado("Le")), CInt(bloqueado("Inclui")), CInt(bloqueado("cmdRetorno")), CInt(bloqueado("cmdSaldo"))})
            grava("PedidoVenda", Nothing, 0, 0)
            grava("PedidoVenda", "cmdRetorno", 0, 0)
            grava("PedidoVenda", "cmdSaldo", 0, 0)
            Assert.Equal(0, CInt(Direitos(nr, "PedidoVenda")("Le")))
            ' Familia has no AplUser row for this user, so its Le is 0.
            Assert.Equal(0, CInt(Direitos(nr, "Familia")("Le")))
        Finally
            Consulta("Delete From AplUser Where UserNr=@p0; Delete From Usuarios Where UsuarioNr=@p0", nr)
        End Try
    End Sub
    ''' <summary>A self-signed certificate (PFX, PIN 1234) for the company's digital certificate.</summary>
    Private Const CertificadoTeste As String = "MIIGMQIBAzCCBfcGCSqGSIb3DQEHAaCCBegEggXkMIIF4DCCAt8GCSqGSIb3DQEHBqCCAtAwggLMAgEAMIICxQYJKoZIhvcNAQcBMBwGCiqGSIb3DQEMAQMwDgQIYBtZdiy/NhUCAggAgIICmHt2zbVczMa99lXXXD8psHAlfDFGoBm0hejd/+Vk1q92pYrsU3tyvtXcxp5Djsu9WaYXF5U9S0A6QQ3inJEiiKtWzitC+bDBKPhhU3pX3A05xdaWJktgaDmYWEbZNjbvEt0yvDETPLnbZi/9FOsu/duORmRXODE9X7xO2NJJ3JJbHhAlVb+uxGjZSEjrYXVZ9+JcO9b+tl/UA96yYC01I/Klg1nL9NO52sc6sjjiB6dQck2B7L3UZ4XaG1ORm2bPKdKh/yQUHEYkKxALbc1gi7l2iAX73qloRDrevqHNJUVfnJ/lfyW1Q5ZQMpuYclnQL8/H5mxdZ79PcycAlPVqJ4qUXVdBZXgM2+HH1KV1yv8Cfu14GUl13EkkxGDygpz3NuIBTf8N0UpT0E9+vDb6Htnh9PclYBXxKKongZrLc9B0q91IrfHlOjPv05WECRVF6Z3YvyZTJf3rEwnGZEqOGdWxx50u1vK7XsXgfrhdOkes8o+yZl6EKuPY7ykuX+k0GhRFiymme0njy8ALLfLt1+zlVYSUgKcQlX6mG5M+0jsJST6mOQXJKD+R748oCObTdUCp8mBFdiJvR9SUUi2JyND/3ZcyxWPU0rkwY++Rjh1dpdSUnVY9BsiEg7YiVWs9+ZqgCBaMpzePGNK6YdTiZDz9DQdVh8MSh60VJMTxgZ8d3cv0S6JF1juV9ZEfD6ZQgdx3yTdTCpaLww2qfXOEL92B4sVYdRqIU9KJOZuk5WPm8heTn/gftCP25hF+cENS3Y/vufT6HRxAlX0wyxzy1uuGtcYj6aSwDa0DW+CuFyc6CklPETAii0M2vmXIMcMigcIoCjgJD9PViyBeL7PHehzRKYdPuP6Z3h3/yId95yq+eh+b5gGh+s8wggL5BgkqhkiG9w0BBwGgggLqBIIC5jCCAuIwggLeBgsqhkiG9w0BDAoBAqCCAqYwggKiMBwGCiqGSIb3DQEMAQMwDgQI6WWvke/K2goCAggABIICgEQK/wUzOk7b+0sag22yBR9uMo6FLN+RAwayU/5SEB50MXtpG5T8z4lYcx3eRkxyGSNWbDgC3biHh9pUaU8KOn6NYrLeE12SNeX8nUzg9AGgB76F+fmRi2zPgzv8WAcU8FRvhdm/Frxfns8B+WqWvaO0vpDYDdNIG8oXoh28EdXMyZZn09yZwqJEYR6RliqArOztD4VLoF7f4OFD7iKqWcfWsSz6eNYBltN/0Mx+hwuh4NneyeH80/7nFuFekgIZ30MDUAR56Z4GQDr1Sszbu4H05GMYZqXz/qzG8Gdl9AwWKK07Kk5NiChPvZ70n1XNjMewUACpI2VilqMiM6xniaNMyB8FogfJIHR5FoIWldj82twcuURCDa2FNenKQh87fCyaNMeufsL9/IWkm5qXKX5BRthljPQcDqMA0h5IgsQamXoi4STpvQShWVF6R3ZcvknbswtN5B4k816TEkLrOIGTehr4Cn6X5ODc+DIOcpKIrXznR2Ot4NiA8erqaJ7fRk5i4vvGzBy9Ixama3ZeQJzJUWZXl+azxmG4ExcMOnnfG3g7KHlZDj4QVEdN/W6geEC3aVzzpUvg+Oh2plYJQqWi9XnKyNJx2uUozwwtVv/Z4uZy9mB99UDofyme95SaG7PmrE8GglWWYcadpczffQTxRtBiDCXWN/2/ckt8XpMWVXOXvXPGgyX01AvlJlGgFsQr8CzvWdyUNZJ6CXDITtmEKCrtPSjqUWjgdXPO4/hiH6lCXFmglh1reJirtqZyF8Rjlk3chp9cuhVc8IHK03KTn4vTAge5oALA2C+9QG2GPjzVSMX/XXBAV76crGEFd1i9fYcnAI5Eu/BnvBCp5T4xJTAjBgkqhkiG9w0BCRUxFgQUwYhM86WhFrBbVJS/R7+a3ur0iCQwMTAhMAkGBSsOAwIaBQAEFBOdpWDwrsDC7J56Cu3lwzPBPEveBAg4JrLZ9Z1EwwICCAA="

    ''' <summary>
    ''' This overload takes the control itself and validates it through OForm.Funcs instead of a
    ''' private field of the screen.
    ''' </summary>
    Private Function Valida(f As Form, campo As Control, valor As String) As List(Of String)
        campo.Text = valor
        Return Mensagens(Sub() OForm.Funcs.TextValidating(campo, New ComponentModel.CancelEventArgs))
    End Function

    <Fact>
    Sub EmpresaCadastraEnviaEmailDeTesteGuardaCertificadoERecusaDocumentoRepetido()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("E")
        Dim cert = Path.Combine(Path.GetTempPath, nome & ".pfx")
        ' The Base64 text is decoded into a .pfx file in the temp folder for the screen to load.
        File.WriteAllBytes(cert, Convert.FromBase64String(CertificadoTeste))
        Dim nr As Object = Nothing
        Try
            Using f = Abre(Of AGE.Empresa)()
                ' The SMTP server is the local address, with the port taken from AGE_SMTP_PORT, so
                ' the test e-mail lands in the local mailbox checked below.
                For Each c In {("PVenda", nome & " Ltda"), ("NomeCurto", nome), ("Email", nome & "@empresa.example"), ("PWDEmail", "segredo"), ("SMTP", "127.0.0.1"), ("PortaSMTP", Environment.GetEnvironmentVariable("AGE_SMTP_PORT"))}
                    f.Controls(c.Item1).Text = c.Item2
                Next
                Assert.Empty(Valida(f, f.Controls("CNPJCPF"), "11222333000181"))
                Dim vistas = Mensagens(Sub() Chama(f, "UPDateForm"))
                nr = Consulta("Select PVendaNr From PVenda Where NomeCurto=@p0", nome)
                ' The confirmation message carries the new company's number.
                Assert.Equal({"Empresa inserida com o nº " & nr.ToString}, vistas)
                ' The new company is linked to user 1 right away.
                Assert.Equal(1, CInt(Consulta("Select Count(*) From UsuarioPVenda Where UsuarioNr=1 And PVendaNr=@p0", nr)))
                ' The e-mail password is not stored as typed, yet it shows as typed once the
                ' company is loaded back.
                Assert.NotEqual("segredo", Consulta("Select PWDEmail From PVenda Where PVendaNr=@p0", nr))
                Valida(f, f.Controls("PVendaNr"), nr.ToString)
                Assert.Equal("segredo", f.Controls("PWDEmail").Text)
                Dim caixa = Path.Combine(Environment.GetEnvironmentVariable("AGE_DATA"), "mail", "new")
                Dim antes = Directory.GetFiles(caixa).Length
                Assert.Equal({"E-mail enviado com sucesso, verifique a caixa de entrada da conta " & nome & "@empresa.example"}, Mensagens(Sub() Chama(f, "EmailTest", f.Controls("lbEmailTest"))))
                ' Exactly one new file in mail/new proves the test e-mail was delivered.
                Assert.Equal(antes + 1, Directory.GetFiles(caixa).Length)
                f.Controls("NFeTCertificado").Text = "0"
                f.Controls("NFePIN").Text = "1234"
                ' The private pathcert field is set to the .pfx path by reflection, so the save
                ' reads the certificate from that file.
                f.GetType().GetField("pathcert", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(f, cert)
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                Valida(f, f.Controls("PVendaNr"), nr.ToString)
                ' After reloading, the certificate field shows the certificate's subject name.
                Assert.Equal("CN=EMPRESA TESTE LTDA:11222333000181", f.Controls("NFeCertificado").Text)
                Assert.Equal("1234", f.Controls("NFePIN").Text)
                ' Canceling clears the screen, so the next save is an insert of a second company.
                Chama(f, "CancelInput", True)
                For Each c In {("PVenda", nome & " B"), ("NomeCurto", nome & "B")}
                    f.Controls(c.Item1).Text = c.Item2
                Next
                Valida(f, f.Controls("CNPJCPF"), "11222333000181")
                ' Reusing the same CNPJ is refused with a message that names the company already
                ' holding it.
                Assert.Equal({"CNPJ/CPF e IE/RG pertence a Empresa nº " & nr.ToString}, Mensagens(Sub() Chama(f, "UPDateForm")))
            End Using
        Finally
            File.Delete(cert)
            ' Rows are deleted only when the company was created.
            If nr IsNot Nothing Then Consulta("Delete From UsuarioPVenda Where PVendaNr=@p0; Delete From PVenda Where PVendaNr=@p0", nr)
        End Try
    End Sub
    <Fact>
    Sub LogsGuardamErrosEPesquisasAoLadoDoPrograma()
        Assert.True(Login("admin", "admin"))
        Dim marca = Unico("log")
        ' Both log calls append a row element to XML files beside the program, and Last takes the
        ' row just written.
        AGE.DGCodes.AGESaveLog(marca, "Mensagem", "Select 1")
        AGE.DGCodes.AGESavePesquisas(marca, "Pesquisa 1", "Cliente,Data")
        Dim erro = XElement.Load(Path.Combine(Application.StartupPath, "AGELog.xml")).Elements("row").Last
        ' The logged-in user's name is written with each row, alongside the three values passed to
        ' the call.
        Assert.Equal({"admin", marca, "Mensagem", "Select 1"}, {erro.@usuario, erro.@form, erro.@erro, erro.@extensao})
        Dim pesquisa = XElement.Load(Path.Combine(Application.StartupPath, "AGEPesquisa.xml")).Elements("row").Last
        Assert.Equal({"admin", marca, "Pesquisa 1", "Cliente,Data"}, {pesquisa.@usuario, pesquisa.@form, pesquisa.@pesquisa, pesquisa.@campos})
    End Sub
    <Fact>
    Sub PainelDoUsuarioMostraOGraficoDoPeriodo()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("u")
        ' The panel covers 30 days back and none ahead.
        Dim painel = Consulta("Insert Into Dashboard (Dashboard, dPassado, dFuturo) Values ('Painel', 30, 0); Select SCOPE_IDENTITY()")
        Dim nr = Consulta("Insert Into Usuarios (Usuario, Nome, Cadastrado) Values (@p0, @p0, GETDATE()); Select SCOPE_IDENTITY()", nome)
        ' DashboardNr selects which panel the Dashboard screen opens, and it is reset to 0 in the
        ' Finally block.
        AGE.AGEDeclares.EPC.DashboardNr = CInt(painel)
        Try
            Using f = Abre(Of AGE.Dashboard)()
                ' The start date is today minus the panel's 30 days.
                Assert.Equal(Today.AddDays(-30).ToShortDateString, f.Controls("de").Text)
                Dim grafico = CType(f.Controls.Find("Grafico1", True)(0), Windows.Forms.DataVisualization.Charting.Chart)
                Assert.Equal("Usuários cadastrados por dia", grafico.Titles(0).Text)
                ' The point for today is matched by its dd/MM label. Because other users may have
                ' been registered today too, at least 1 is expected.
                Dim hoje = grafico.Series("Usuarios").Points.Single(Function(p) p.XValue.ToString = Today.ToString("dd/MM"))
                Assert.True(hoje.YValues(0) >= 1)
            End Using
        Finally
            AGE.AGEDeclares.EPC.DashboardNr = 0
            Consulta("Delete From Dashboard Where DashboardNr=@p0; Delete From Usuarios Where UsuarioNr=@p1", painel, nr)
        End Try
    End Sub
    ''' <summary>A screen that opens the helper dialogs, with the handlers they call back.</summary>
    Public Class Chamador
        Inherits Form
        ''' <summary>
        ''' Set by whichever callback the helper dialog invokes, so the test can read what was
        ''' confirmed.
        ''' </summary>
        Friend Valor As String
        ''' <summary>
        ''' Returns False for "x", which the test uses to check that a refused callback keeps the
        ''' dialog open.
        ''' </summary>
        Private Function Grava(sender As Galdenix.Button) As Boolean
            Valor = sender.FindForm.Controls("Valor").Text
            Return Valor <> "x"
        End Function
        ''' <summary>
        ''' Reads the value from the first open FApoio dialog, since that dialog calls this method
        ''' back.
        ''' </summary>
        Private Function Confirma() As Boolean
            Valor = Application.OpenForms.OfType(Of AGE.FApoio).First.Controls("Valor").Text
            Return True
        End Function
    End Class

    ''' <summary>
    ''' ShowForm and BackDoor do not return while their dialog is open, so the action is scheduled
    ''' ahead of time. The Windows Forms timer ticks on the UI thread while the dialog's message
    ''' loop runs, polling every 150 ms until a visible form of type T appears; it then stops and
    ''' runs the action once.
    ''' </summary>
    Private Sub Dialogo(Of T As Form)(acao As Action(Of T))
        Dim tm As New Timer With {.Interval = 150}
        AddHandler tm.Tick, Sub()
                               Dim d = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(x) x.Visible)
                               If d Is Nothing Then Return
                               tm.Stop()
                               acao(d)
                           End Sub
        tm.Start()
    End Sub

    <Fact>
    Sub EditControlMontaOModeloDoChamadorERetornaPeloCallback()
        Assert.True(Login("admin", "admin"))
        Dim modelo = Path.Combine(ETL.Global.PathXML, "EditTeste.xml")
        ' The model gives the edit dialog a Valor textbox and a Gravar button whose callback is
        ' Grava on the calling form. The caller attribute names the button that opens the dialog.
        File.WriteAllText(modelo, "<EditTeste ClientSize=""220, 80""><Controller type=""label"" Name=""Controller"" Visible=""false"" caller=""cmdEdit"" dy=""2"" nullvalue=""1"" />" &
                          "<Valor type=""textbox"" Name=""Valor"" Location=""10, 10"" Size=""120, 22"" kbtype=""String"" nullvalue=""0"" caption=""Valor"" />" &
                          "<Gravar type=""fragbutton"" Name=""Gravar"" Text=""Gravar"" OnClick=""ExecuteCall"" callback=""Grava"" Location=""10, 40"" Size=""80, 24"" />" &
                          "<MeClose type=""fragbutton"" Name=""MeClose"" Text=""X"" OnClick=""MeClose"" Location=""190, 0"" Size=""30, 24"" /></EditTeste>")
        Try
            Using c As New Chamador
                ' The button's Tag names the model file written above.
                Dim botao As New Galdenix.Button With {.Name = "cmdEdit", .Tag = "<cmdEdit model=""EditTeste"" />"}
                c.Controls.Add(botao)
                c.Show(MainWindow())
                Dim aberto As Boolean
                Dialogo(Of AGE.EditControl)(Sub(d)
                                                 ' Three tries in order: empty, which the field
                                                 ' refuses; "x", which Grava refuses; and "novo",
                                                 ' which is accepted. aberto records whether the
                                                 ' dialog was still visible before each try.
                                                 For Each v In {"", "x", "novo"}
                                                     aberto = d.Visible
                                                     d.Controls("Valor").Text = v
                                                     Chama(d, "ExecuteCall", d.Controls("Gravar"))
                                                 Next
                                             End Sub)
                ' ShowForm returns once the dialog closes, and the only message expected is the
                ' one for the empty value.
                Dim vistas = Mensagens(Sub() Call New AGE.EditControl().ShowForm(botao))
                Assert.Equal({"Necessário informar."}, vistas)
                ' aberto comes from the last try, so True shows the dialog stayed open after Grava
                ' refused "x".
                Assert.True(aberto)
                Assert.Equal("novo", c.Valor)
                ' After the accepted value, the button's Tag carries return="true".
                Assert.Equal("true", OForm.XETag.Attribute(botao, "return"))
            End Using
        Finally
            File.Delete(modelo)
        End Try
    End Sub

    <Fact>
    Sub FApoioMontaOXMLDoChamadorEConfirmaNele()
        Assert.True(Login("admin", "admin"))
        ' Builds one row element with the attributes the dialog reads, all empty or fixed except
        ' those added through extra.
        Dim linha = Function(campo As String, tipo As String, extra As String) "<row datafield=""" & campo & """ vbtype=""" & tipo & """ datatype=""" & tipo & """ left=""10"" top=""40"" width=""120"" height=""20"" caption=""" & campo & """ tamanho=""0"" decimal=""0"" formato="""" unformat="""" lock=""0"" alinha=""0"" ucase=""normal"" nborder="""" defaultvalue="""" insert="""" aliasins="""" notify="""" relation="""" getcodigo="""" callfunction="""" prevalidated="""" focusfound="""" focusnfound="""" browse="""" brwcodigo="""" xmlbrowse="""" brwtop="""" brwleft="""" notifybw="""" focusfoundbw="""" focusnfoundbw="""" sigaction="""" " & extra & " />"
        Dim xml = "<apoio>" & linha("Valor", "string", "nullvalue=""0"" get="""" callfunctionx=""""") &
                  linha("cmdOk", "agebutton", "nullvalue=""1"" get=""form"" callfunctionx=""Confirma""").Replace("callfunction=""""", "callfunction=""VDClick""").Replace("top=""40""", "top=""70""") & "</apoio>"
        Using c As New Chamador
            c.Show(MainWindow())
            Dialogo(Of AGE.FApoio)(Sub(d)
                                        Dim cls = d.GetType().GetField("clsCtrls", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(d)
                                        ' Validating the empty value gives the message that names
                                        ' the field. Clicking cmdOk with "abc" then reaches
                                        ' Confirma, which stores the value on the caller.
                                        For Each v In {"", "abc"}
                                            d.Controls("Valor").Text = v
                                            cls.TextValidating(d.Controls("Valor"), New ComponentModel.CancelEventArgs)
                                            cls.ClickControl(d.Controls("cmdOk"), EventArgs.Empty)
                                        Next
                                        ' The dialog is closed here if still visible, so BackDoor
                                        ' can return.
                                        If d.Visible Then d.Close()
                                    End Sub)
            ' BackDoor receives the caller's window handle, the XML and a bitmap. The dialog's
            ' default instance is disposed right after so later tests get a fresh one.
            Dim vistas = Mensagens(Sub() AGE.My.MyProject.Forms.FApoio.BackDoor(c.Handle, xml, New Drawing.Bitmap(260, 120)))
            AGE.My.MyProject.Forms.FApoio.Dispose()
            Assert.Equal({"Necessário informar.: Valor"}, vistas)
            Assert.Equal("abc", c.Valor)
        End Using
    End Sub
End Class
