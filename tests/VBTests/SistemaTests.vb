''' <summary>
''' The system screens through their own handlers: report catalogue and viewer, dashboards, users,
''' rights, connected users, companies, parameters, decimals, database update, about and the logs.
''' </summary>
Public Class SistemaTests
    Private Function Abre(Of T As {Form, New})() As T
        Dim f As New T
        f.Show(MainWindow())
        Return f
    End Function

    Private Function Linha(f As Form, coluna As String, valor As Object) As DataGridViewRow
        Return CType(f.Controls("dgdados"), DataGridView).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells(coluna).Value.ToString = valor.ToString)
    End Function

    Private Function Grava(f As Form, valores As Dictionary(Of String, String)) As List(Of String)
        For Each v In valores : f.Controls(v.Key).Text = v.Value : Next
        Return Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns")))
    End Function

    Private Shared Function Unico(prefixo As String) As String
        Return prefixo & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Sub RelatoriosCadastraRecusaDuplicadoEExclui()
        Assert.True(Login("admin", "admin"))
        Dim tela = Unico("T")
        Using f = Abre(Of AGE.Relatorios)()
            Dim dados As New Dictionary(Of String, String) From {{"Form", tela}, {"Descricao", "Lista"}, {"Report", "Lista.rdlc"}, {"Params", "Relatorios;1"}}
            Assert.Empty(Grava(f, dados))
            Dim nr = Consulta("Select ReportNr From Relatorio Where Form=@p0", tela)
            Assert.NotNull(Linha(f, "ReportNr", nr))
            Assert.Equal({"Relatório já cadastrado."}, Grava(f, dados))
            Chama(f, "DG_DblClick", Linha(f, "ReportNr", nr))
            Assert.Empty(Grava(f, New Dictionary(Of String, String) From {{"Descricao", "Lista B"}}))
            Assert.Equal("Lista B", Consulta("Select Descricao From Relatorio Where ReportNr=@p0", nr))
            f.ActiveControl = f.Controls("dgdados")
            Mensagens(Sub() Chama(f, "RemoveRow", Linha(f, "ReportNr", nr)), DialogResult.Yes)
            Assert.Null(Consulta("Select ReportNr From Relatorio Where ReportNr=@p0", nr))
        End Using
    End Sub

    <Fact>
    Sub DashboardsCadastraRecusaDuplicadoEExclui()
        Assert.True(Login("admin", "admin"))
        Dim painel = Unico("P")
        Using f = Abre(Of AGE.Dashboards)()
            Dim dados As New Dictionary(Of String, String) From {{"Dashboard", painel}, {"dPassado", "30"}, {"dFuturo", "5"}}
            Assert.Empty(Grava(f, dados))
            Dim nr = Consulta("Select DashboardNr From Dashboard Where Dashboard=@p0", painel)
            Assert.Equal(30, CInt(Consulta("Select dPassado From Dashboard Where DashboardNr=@p0", nr)))
            Assert.NotNull(Linha(f, "DashboardNr", nr))
            Assert.Equal({"Dashboard já cadastrado."}, Grava(f, dados))
            f.ActiveControl = f.Controls("dgdados")
            Mensagens(Sub() Chama(f, "RemoveRow", Linha(f, "DashboardNr", nr)), DialogResult.Yes)
            Assert.Null(Consulta("Select DashboardNr From Dashboard Where DashboardNr=@p0", nr))
        End Using
    End Sub
    <Fact>
    Sub RelatorioDoCatalogoMostraAsLinhasEGravaPDF()
        Assert.True(Login("admin", "admin"))
        Dim numero = Unico("R"), arquivo = Unico("Rel") & ".rdlc"
        Dim pasta = Path.Combine(Application.StartupPath, "Relatorios")
        Directory.CreateDirectory(pasta)
        File.WriteAllText(Path.Combine(pasta, arquivo), "<Report/>")
        Consulta("Insert Into FormQuery (Consulta, Numero, Query) Values ('Relatorios', @p0, 'Select Usuario, Nome From Usuarios Order By UsuarioNr')", numero)
        Dim nr = Consulta("Insert Into Relatorio (Form, Descricao, Report, Params) Values ('Relatorios', 'Usuários', @p0, @p1); Select SCOPE_IDENTITY()", arquivo, "Relatorios;" & numero)
        Try
            Using f = Abre(Of AGE.Relatorios)()
                Dim dr = Linha(f, "ReportNr", nr)
                Dim abre = Sub(pdf As String)
                               AGE.AGEDeclares.Mula.argReport = dr.Cells("Report").Value & vbTab & dr.Cells("Params").Value & vbTab & "Usuários"
                               AGE.My.MyProject.Forms.FReport.MontarReport(f.Controls, dr, "", 1, pdf)
                           End Sub
                abre(numero)
                Dim texto = File.ReadAllText(Path.Combine(Application.StartupPath, "Temp", numero & ".pdf"), Text.Encoding.GetEncoding(28591))
                Assert.StartsWith("%PDF", texto)
                Assert.Contains("(admin | Administrador)", texto)
                Dim linhas As Integer = -1
                Using t As New Timer With {.Interval = 200}
                    AddHandler t.Tick, Sub()
                                           Dim g = AGE.My.MyProject.Forms.FReport.Controls.Find("Cabecalho", True).OfType(Of DataGridView).FirstOrDefault
                                           If g Is Nothing Then Return
                                           linhas = g.Rows.Count
                                           AGE.My.MyProject.Forms.FReport.Close()
                                       End Sub
                    t.Start()
                    abre("")
                End Using
                AGE.My.MyProject.Forms.FReport.Dispose()
                Assert.Equal(CInt(Consulta("Select Count(*) From Usuarios")), linhas)
            End Using
        Finally
            Consulta("Delete From Relatorio Where ReportNr=@p0; Delete From FormQuery Where Consulta='Relatorios' And Numero=@p1", nr, numero)
            File.Delete(Path.Combine(pasta, arquivo))
            File.Delete(Path.Combine(Application.StartupPath, "Temp", numero & ".pdf"))
        End Try
    End Sub
    <Fact>
    Sub DecimaisGravaERecusaCampoVazio()
        Assert.True(Login("admin", "admin"))
        Dim antes = CInt(Consulta("Select Qtde From Decimais"))
        Using f = Abre(Of AGE.Decimais)()
            Assert.Equal(antes.ToString, f.Controls("Qtde").Text)
            f.Controls("Qtde").Text = ((antes + 1) Mod 6).ToString
            Try
                Assert.Equal({"Decimais gravadas com sucesso." & vbCr & vbCr & "Feche o sistema e abra novamente para que as configurações sejam aplicadas!"}, Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal((antes + 1) Mod 6, CInt(Consulta("Select Qtde From Decimais")))
                Assert.Equal(1, CInt(Consulta("Select Count(*) From Decimais")))
                f.Controls("Peso").Text = ""
                Assert.Equal({"Necessário informar."}, Mensagens(Sub() Chama(f, "UPDateForm")))
            Finally
                Consulta("Update Decimais Set Qtde=@p0", antes)
            End Try
        End Using
    End Sub

    Private Function Parametro(f As Form, nr As Integer) As DataGridViewCell
        Dim dg = CType(f.Controls("dgdados"), DataGridView)
        Return dg.Rows.Cast(Of DataGridViewRow).Single(Function(r) CInt(r.Cells("PersonalNr").Value) = nr).Cells("Personalizacao")
    End Function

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
        Dim pedido = CInt(Consulta("Select -1 - Count(*) From PedidoVenda"))
        Using f = Abre(Of AGE.Parametros)()
            Try
                Assert.Empty(Muda(Parametro(f, 2000), "#..##"))
                Assert.Equal(mascara, Consulta("Select Personalizacao From Personal Where PersonalNr=2000"))
                Consulta("Insert Into PedidoVenda (Serie, PedidoNr, CDCNr) Values (1, @p0, 1)", pedido)
                Assert.Equal({"Pedido de Venda " & pedido & ", contém centro de custo"}, Muda(Parametro(f, 2000), "#.##"))
                Assert.Equal(mascara, Consulta("Select Personalizacao From Personal Where PersonalNr=2000"))
                Consulta("Delete From PedidoVenda Where PedidoNr=@p0", pedido)
                Assert.Empty(Muda(Parametro(f, 2000), "##.##"))
                Assert.Equal("##.##", Consulta("Select Personalizacao From Personal Where PersonalNr=2000"))
                Assert.Empty(Muda(Parametro(f, 1500), "x"))
                Assert.Equal("1", Consulta("Select Personalizacao From Personal Where PersonalNr=1500"))
            Finally
                Consulta("Delete From PedidoVenda Where PedidoNr=@p0; Update Personal Set Personalizacao=@p1 Where PersonalNr=2000", pedido, mascara)
            End Try
        End Using
    End Sub
    ''' <summary>Types a value into an old-style field and validates it with the handler the screen attached.</summary>
    Private Function Valida(f As Form, campo As String, valor As String) As List(Of String)
        Dim ctrl = f.Controls(campo)
        ctrl.Text = valor
        Dim cls = f.GetType().GetField("clsCtrls", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
        Return Mensagens(Sub() cls.TextValidating(ctrl, New ComponentModel.CancelEventArgs))
    End Function

    <Fact>
    Sub UsuariosCriaEditaExcluiERecusaDuplicado()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("u")
        Dim nr As Object = Nothing
        Try
            Using f = Abre(Of AGE.Usuarios)()
                Assert.Empty(Valida(f, "Usuario", nome))
                Assert.Equal(nome, f.Controls("Usuario").Text)
                f.Controls("Nome").Text = "Usuário de teste"
                f.Controls("email").Text = nome & "@empresa.example"
                Valida(f, "Senha", "abc1")
                Assert.Equal({"As senhas devem ser iguais!"}, Valida(f, "Senhax", "abc2"))
                Assert.Empty(Valida(f, "Senhax", "abc1"))
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                nr = Consulta("Select UsuarioNr From Usuarios Where Usuario=@p0", nome)
                Assert.NotNull(nr)
                Assert.Equal("", f.Controls("Usuario").Text)
                Assert.Empty(Valida(f, "UsuarioNr", nr.ToString))
                Assert.Equal(nome, f.Controls("Usuario").Text)
                f.Controls("Nome").Text = "Outro nome"
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal("Outro nome", Consulta("Select Nome From Usuarios Where UsuarioNr=@p0", nr))
            End Using
            Assert.True(Login(nome, "abc1"))
            Assert.True(Login("admin", "admin"))
            Using f = Abre(Of AGE.Usuarios)()
                Valida(f, "UsuarioNr", nr.ToString)
                Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes)
                Assert.Equal(1, CInt(Consulta("Select Excluido From Usuarios Where UsuarioNr=@p0", nr)))
                Assert.Empty(Valida(f, "Usuario", nome))
                f.Controls("Nome").Text = "Repetido"
                Valida(f, "Senha", "x") : Valida(f, "Senhax", "x")
                Assert.Equal({"Não foi possível inserir Usuário"}, Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal(1, CInt(Consulta("Select Count(*) From Usuarios Where Usuario=@p0", nome)))
            End Using
        Finally
            Assert.True(Login("admin", "admin"))
            Consulta("Delete From Usuarios Where Usuario=@p0", nome)
        End Try
    End Sub
End Class
