''' <summary>
''' Checks the program's start-up path. A login opens a session tied to this host, and the main
''' window's menu and header buttons open forms by name. The bar's clear command reaches the active
''' screen, and the session check closes the program once the user is marked off. Every test that
''' needs a session logs in as admin first, and Mensagens gathers the messages an action shows,
''' answering them with a given result where one is passed.
''' </summary>
Public Class StartTests
    <Fact>
    Sub LoginDoAdministradorAbreSessao()
        Assert.True(Login("admin", "admin"))
        ' A successful login must leave user number 1, the administrator's row, in both modules'
        ' session state.
        Assert.Equal(1, AGE.AGEDeclares.EPC.UserNr)
        Assert.Equal(1, ETL.Global.keyUserNr)
        ' The active session row records this machine's host name as its device.
        Assert.Equal(Net.Dns.GetHostName, Consulta("Select Device From Usuarios Where UsuarioNr=1 And Ativo=1"))
    End Sub

    <Fact>
    Sub LoginRecusaSenhaErradaEUsuarioDesconhecido()
        Dim ok As Boolean = True
        ' A wrong password and an unknown user get the same text, so the message does not tell
        ' which one failed.
        Assert.Contains("Usuário ou senha inválidos.", Mensagens(Sub() ok = Login("admin", "errada")))
        Assert.False(ok)
        Assert.Contains("Usuário ou senha inválidos.", Mensagens(Sub() ok = Login("ninguem", "admin")))
        Assert.False(ok)
    End Sub

    <Fact>
    Sub MenuAbreFormularioPeloNome()
        Assert.True(Login("admin", "admin"))
        Dim mdi = MainWindow()
        Dim item As New ToolStripMenuItem With {.Tag = "TrocaSenha"}
        Chama(mdi, "ShowMenuItem", item, EventArgs.Empty)
        ' The form is found by Name in Application.OpenForms, because ShowMenuItem opens it itself
        ' and returns nothing.
        Dim f As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = "TrocaSenha")
        Assert.NotNull(f)
        f.Close()
        item.Tag = "NaoExiste"
        Assert.Contains("Formulário não encontrado.", Mensagens(Sub() Chama(mdi, "ShowMenuItem", item, EventArgs.Empty)))
        ' A header button whose form is "me" runs the main window's method named after the button.
        Dim botao As New Galdenix.Button With {.Name = "UpdateAGE", .OnClick = "ShowForm", .Tag = "<row form='me'/>"}
        mdi.Controls("Header").Controls.Add(botao)
        Try
            ' The click goes to the button's inner BoxLabel. The only message shown is the update
            ' confirmation, answered No.
            Assert.Equal({"O sistema será encerrado automaticamente." & vbCr & vbCr & "Confirma a atualização?"}, Mensagens(Sub() Chama(botao.Controls("BoxLabel"), "OnClick", EventArgs.Empty), DialogResult.No))
        Finally
            ' Disposing the button in Finally takes it out of the header even when the assertion
            ' fails.
            botao.Dispose()
        End Try
    End Sub

    <Fact>
    Sub TelaDoMenuFechaDepoisDeEntrarNaGrade()
        Assert.True(Login("admin", "admin"))
        Chama(MainWindow(), "ShowMenuItem", New ToolStripMenuItem With {.Tag = "UFICMS"}, EventArgs.Empty)
        Dim f = Application.OpenForms.Cast(Of Form).Single(Function(x) x.Name = "UFICMS" And Not x.IsDisposed)
        Dim g = CType(f.Controls("FGrade"), DataGridView)
        ' Entering the grid at row 3's AICMSC cell before closing is the case checked: Close must
        ' still dispose the form.
        g.CurrentCell = g.Rows(3).Cells("AICMSC")
        f.Close()
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Sub LimparDaBarraChegaATelaAtivaPelaJanelaDDE()
        Assert.True(Login("admin", "admin"))
        Dim mdi = MainWindow()
        Using f As New AGE.TrocaSenha
            f.Show(mdi)
            Dim pwd = f.Controls.Find("pwd", True)(0)
            pwd.Text = "x"
            ' Activated is raised by hand before ClearEntry is sent from the bar's Limpar button,
            ' which must then reach this form and empty pwd.
            Chama(f, "TrocaSenha_Activated", f, EventArgs.Empty)
            Chama(mdi, "ClearEntry", mdi.Controls("Menu").Controls("Tools").Controls("Limpar"))
            Assert.Equal("", pwd.Text)
        End Using
    End Sub

    <Fact>
    Sub SessaoEncerradaFechaOPrograma()
        Assert.True(Login("admin", "admin"))
        ' Marking the session inactive in the table is what CheckUserOn must notice.
        Consulta("Update Usuarios Set Ativo=0 Where UsuarioNr=1")
        Dim ativa As Boolean = True
        ' CheckUserOn shows a single message and returns False.
        Assert.Single(Mensagens(Sub() ativa = Chama(MainWindow(), "CheckUserOn")))
        Assert.False(ativa)
    End Sub
End Class
