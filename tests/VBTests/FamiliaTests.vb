''' <summary>
''' The family screen through its own handlers (save button, grid double-click and delete), the
''' rights that open it, and the password change.
''' </summary>
Public Class FamiliaTests
    ''' <summary>
    ''' Shows a new Familia screen owned by the main window, so its Load runs before the test reads
    ''' its controls. The caller disposes it through Using.
    ''' </summary>
    Private Function AbreFamilia() As Form
        Dim f As New AGE.Familia
        f.Show(MainWindow())
        Return f
    End Function

    ''' <summary>
    ''' Types nome into the family field and runs the save handler InsertGrid with GradeIns as
    ''' sender. It returns the message texts Mensagens gathered during the save, which is empty when
    ''' the save showed none.
    ''' </summary>
    Private Function Grava(f As Form, nome As String) As List(Of String)
        f.Controls("Familia").Text = nome
        Return Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns")))
    End Function

    ''' <summary>
    ''' Searches the grid dgdados for the first row whose Familia cell equals nome. It returns
    ''' Nothing when no row shows the name, which is how the delete test proves the row left the
    ''' grid.
    ''' </summary>
    Private Function Linha(f As Form, nome As String) As DataGridViewRow
        Return CType(f.Controls("dgdados"), DataGridView).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells("Familia").Value = nome)
    End Function

    <Fact>
    Sub FamiliaIncluiRecusaDuplicadaEEdita()
        Assert.True(Login("admin", "admin"))
        ' Eight hex characters of a new Guid make the name unique to this run, so records left by
        ' earlier runs cannot collide with it. novo is the name the edit later gives to the same
        ' record.
        Dim nome = "Fam " & Guid.NewGuid.ToString("N").Substring(0, 8), novo = nome & " B"
        Using f = AbreFamilia()
            Assert.Empty(Grava(f, nome))
            Dim nr = Consulta("Select FamiliaNr From Familia Where Familia=@p0", nome)
            Assert.NotNull(Linha(f, nome))
            ' A successful save empties the field, ready for the next entry.
            Assert.Equal("", f.Controls("Familia").Text)
            ' Saving the same name again is refused with the number of the first record. The count
            ' below proves that no second row was inserted.
            Assert.Equal({"Família já cadastrada com o nº " & nr}, Grava(f, nome))
            Assert.Equal(1, CInt(Consulta("Select Count(*) From Familia Where Familia=@p0", nome)))
            ' Double-clicking the row loads it for editing, and its number fills FamiliaNr. The
            ' next save therefore updates that record instead of inserting a new one.
            Chama(f, "DG_DblClick", Linha(f, nome))
            Assert.Equal(nr.ToString, f.Controls("FamiliaNr").Text)
            Assert.Empty(Grava(f, novo))
            Assert.Equal(novo, Consulta("Select Familia From Familia Where FamiliaNr=@p0", nr))
            ' The update stamps UserAlt with the current user, 1 here, the number the rights test
            ' sets EPC.UserNr back to.
            Assert.Equal(1, CInt(Consulta("Select UserAlt From Familia Where FamiliaNr=@p0", nr)))
            Assert.NotNull(Linha(f, novo))
            Consulta("Delete From Familia Where FamiliaNr=@p0", nr)
        End Using
    End Sub

    <Fact>
    Sub FamiliaEmUsoNaoExcluiELivreExclui()
        Assert.True(Login("admin", "admin"))
        Dim nome = "Fam " & Guid.NewGuid.ToString("N").Substring(0, 8)
        Using f = AbreFamilia()
            Grava(f, nome)
            Dim nr = Consulta("Select FamiliaNr From Familia Where Familia=@p0", nome)
            ' A product pointing at the family puts the family in use. The product's code reuses
            ' nome, so the refusal message can be matched exactly.
            Consulta("Insert Into Produto (Codigo, FamiliaNr) Values (@p0, @p1)", nome, nr)
            f.ActiveControl = f.Controls("dgdados")
            ' Both message boxes get Yes. The confirmation is accepted, and the refusal that
            ' follows names the product code holding the family, so the record must still exist
            ' afterwards.
            Assert.Equal({"Confirma exclusão da Família?", "Codigo " & nome & ", contém esta Linha"},
                         Mensagens(Sub() Chama(f, "RemoveRow", Linha(f, nome)), DialogResult.Yes))
            Assert.NotNull(Consulta("Select FamiliaNr From Familia Where FamiliaNr=@p0", nr))
            Consulta("Delete From Produto Where Codigo=@p0", nome)
            ' With the product deleted, the same confirmed delete goes through and the row leaves
            ' both the table and the grid.
            Mensagens(Sub() Chama(f, "RemoveRow", Linha(f, nome)), DialogResult.Yes)
            Assert.Null(Consulta("Select FamiliaNr From Familia Where FamiliaNr=@p0", nr))
            Assert.Null(Linha(f, nome))
        End Using
    End Sub

    <Fact>
    Sub FamiliaSemLeituraNaoAbreESemGravacaoNaoGrava()
        Assert.True(Login("admin", "admin"))
        ' Inserts a user with no AplUser rows, so it has no rights at all. SCOPE_IDENTITY returns
        ' its new UsuarioNr.
        Dim nr = Consulta("Insert Into Usuarios (Usuario, Nome) Values (@p0, @p0); Select SCOPE_IDENTITY()", "u" & Guid.NewGuid.ToString("N").Substring(0, 8))
        ' Switches the session's user number to the new user without a login, so the rights check
        ' reads that user's rows.
        AGE.AGEDeclares.EPC.UserNr = nr
        Try
            Dim abre = Sub() Chama(MainWindow(), "ShowMenuItem", New ToolStripMenuItem With {.Tag = "Familia"}, EventArgs.Empty)
            ' The refusal is checked twice, so a second attempt from the menu is refused as well.
            Assert.Equal({"Acesso não autorizado"}, Mensagens(abre))
            Assert.Equal({"Acesso não autorizado"}, Mensagens(abre))
            ' Grants only reading of the Familia form of application AGE (Le 1, Inclui 0, Exclui
            ' 0). The screen then opens, but saving must stay off.
            Consulta("Insert Into AplUser (UserNr, APLNr, Le, Inclui, Exclui) Select @p0, APLNr, 1, 0, 0 From Aplicacao Where Form='Familia' And APL='AGE'", nr)
            abre()
            ' The screen must be open and not disposed exactly once; Single fails on zero or
            ' several.
            Using f = Application.OpenForms.Cast(Of Form).Single(Function(x) x.Name = "Familia" And Not x.IsDisposed)
                Assert.False(f.Controls("GradeIns").Enabled)
                ' Cancelling the input must not turn the save grid back on for a user without
                ' insert rights.
                Chama(f, "CancelInput")
                Assert.False(f.Controls("GradeIns").Enabled)
            End Using
        Finally
            ' Under Mono a form closed in its Load stays in OpenForms, hidden, until disposed.
            For Each x In Application.OpenForms.Cast(Of Form).Where(Function(y) y.Name = "Familia").ToList() : x.Dispose() : Next
            ' Puts the session back on user 1 before the new user's rights and record are deleted.
            AGE.AGEDeclares.EPC.UserNr = 1
            Consulta("Delete From AplUser Where UserNr=@p0; Delete From Usuarios Where UsuarioNr=@p0", nr)
        End Try
    End Sub

    <Fact>
    Sub TrocaSenhaTrocaERecusaSenhaErrada()
        Assert.True(Login("admin", "admin"))
        Dim usuario = "u" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' Copies user 1's stored password into the new user, so the new user logs in with the same
        ' password "admin".
        Dim nr = Consulta("Insert Into Usuarios (Usuario, Nome, Senha) Select @p0, @p0, Senha From Usuarios Where UsuarioNr=1; Select SCOPE_IDENTITY()", usuario)
        Try
            Assert.True(Login(usuario, "admin"))
            Using t As New AGE.TrocaSenha
                t.Show(MainWindow())
                ' Fills the current, new and repeated new password, then presses Gravar. Every
                ' message box is answered Yes and the texts are returned.
                Dim troca = Function(atual As String, nova As String)
                                t.pwd.Text = atual : t.newpwd.Text = nova : t.newpwdx.Text = nova
                                Return Mensagens(Sub() Chama(t, "cmdGravar_ClickButtonArea", t.cmdGravar, Nothing), DialogResult.Yes)
                            End Function
                Assert.Contains("Senha não confere", troca("errada", "nova1"))
                Assert.Contains("Necessário informar a nova senha.", troca("admin", ""))
                Assert.Contains("Senha alterada com sucesso", troca("admin", "nova1"))
            End Using
            Assert.True(Login(usuario, "nova1"))
            ' Runs inside Mensagens so the message box of the failed login is answered and not
            ' left waiting.
            Mensagens(Sub() Assert.False(Login(usuario, "admin")))
        Finally
            Consulta("Delete From Usuarios Where UsuarioNr=@p0", nr)
        End Try
    End Sub
End Class
