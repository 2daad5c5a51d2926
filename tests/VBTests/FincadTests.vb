''' <summary>
''' The finance registers through their own handlers: payment methods, cost centres and their mask,
''' project groups and stoppage reasons.
''' </summary>
Public Class FincadTests
    Private Function Abre(f As Form) As Form
        f.Show(MainWindow())
        Return f
    End Function

    Private Function Unico(prefixo As String) As String
        Return prefixo & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Fills the fields (name, text) and presses the grid screen's save button.</summary>
    Private Function Grava(f As Form, ParamArray campos() As String) As List(Of String)
        For i = 0 To campos.Length - 1 Step 2
            f.Controls(campos(i)).Text = campos(i + 1)
        Next
        Return Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns")))
    End Function

    Private Function Linha(f As Form, coluna As String, valor As String) As DataGridViewRow
        Return CType(f.Controls("dgdados"), DataGridView).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells(coluna).FormattedValue.ToString = valor)
    End Function

    Private Function Exclui(f As Form, linha As DataGridViewRow) As List(Of String)
        f.ActiveControl = f.Controls("dgdados")
        Return Mensagens(Sub() Chama(f, "RemoveRow", linha), DialogResult.Yes)
    End Function

    ''' <summary>Types text into the field and leaves it, as the screen validates it (VDActiveControl).</summary>
    Private Function Digita(f As Form, campo As String, texto As String) As Boolean
        f.ActiveControl = f.Controls(campo)
        f.Controls(campo).Text = texto
        Return Chama(f, "VDActiveControl")
    End Function

    Private Function Aviso(f As Form, campo As String) As String
        Dim n As ErrorProvider = f.GetType.GetField("Noticia", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
        Return n.GetError(f.Controls(campo))
    End Function

    <Fact>
    Sub FormaPagtoIncluiRecusaDuplicadaEmUsoNaoExclui()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("FP")
        Using f = Abre(New AGE.FormaPagto)
            Assert.Empty(Grava(f, "FormaPagto", nome))
            Dim nr = Consulta("Select FormaPagtoNr From FormaPagto Where FormaPagto=@p0", nome)
            Assert.Equal({"Forma de Pagamento já lançado com o nº " & nr}, Grava(f, "FormaPagto", nome))
            Consulta("Insert Into Receber (ReceberNr, PVendaNr, ColaboradorNr, FormaPagtoNr) Values (-@p0, 1, 0, @p0)", nr)
            Try
                Assert.Equal({"Confirma exclusão da Forma de Pagamento?", "Receber Nº -" & nr & ", contém esta Forma de Pagamento"}, Exclui(f, Linha(f, "FormaPagto", nome)))
            Finally
                Consulta("Delete From Receber Where ReceberNr=-@p0", nr)
            End Try
            Exclui(f, Linha(f, "FormaPagto", nome))
            Assert.Null(Consulta("Select FormaPagtoNr From FormaPagto Where FormaPagtoNr=@p0", nr))
            Assert.Null(Linha(f, "FormaPagto", nome))
        End Using
    End Sub

    <Fact>
    Sub CentroCustoDoisNiveisNaMascara()
        Assert.True(Login("admin", "admin"))
        Dim livres = "0123456789".Select(Function(c) c.ToString).Where(Function(c) CInt(Consulta("Select Count(*) From CDC Where CDC Like @p0", c & "%")) = 0).ToList
        Dim d = livres(0), semPai = livres(1)
        Using f = Abre(New AGE.CentroCusto)
            Assert.True(Digita(f, "CDC", d))
            Assert.Empty(Grava(f, "DSCDC", "Nível 1"))
            Assert.True(Digita(f, "CDC", d & ".01"))
            Assert.Empty(Grava(f, "DSCDC", "Nível 2"))
            Assert.Equal("Nível 2", Consulta("Select DSCDC From CDC Where CDC=@p0", d & ".01"))
            Assert.False(Digita(f, "CDC", d & ".1"))
            Assert.Equal("Centro de Custo " & d & ".1, não esta no formato correto." & vbCr & "Formato #.##, onde # deve ser um número de 0 a 9.", Aviso(f, "CDC"))
            Assert.False(Digita(f, "CDC", semPai & ".01"))
            Assert.Equal("Centro de Custo " & semPai & ".01, não possuí Conta Antecessora.", Aviso(f, "CDC"))
            Assert.False(Digita(f, "CDC", d & ".01.0001"))
            Chama(f, "CancelInput")
            Assert.Equal({"Confirma exclusão do Centro de Custo?", "CDC possuí Conta(s) sucessora."}, Exclui(f, Linha(f, "CDC", d)))
            Assert.NotNull(Consulta("Select CDCNr From CDC Where CDC=@p0", d))
            Exclui(f, Linha(f, "CDC", d & ".01"))
            Exclui(f, Linha(f, "CDC", d))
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
            Consulta("Insert Into Projeto (Projeto, GrupoNr) Values (@p0, @p1)", nome, nr)
            Try
                Assert.Equal({"Confirma exclusão do Grupo?", "Projeto " & nome & ", esta cadastrado nesse grupo"}, Exclui(f, Linha(f, "Grupo", nome)))
            Finally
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
            Assert.False(Digita(f, "ResponsabilidadeNr", "9"))
            Assert.True(Digita(f, "ResponsabilidadeNr", "2"))
            Assert.Equal("Cliente", f.Controls("Responsabilidade").Text)
            Assert.Empty(Grava(f, "Paralisacao", nome))
            Assert.Equal(2, CInt(Consulta("Select ResponsabilidadeNr From ParalisacaoPJ Where Paralisacao=@p0", nome)))
            Assert.Equal("Cliente", Linha(f, "Paralisacao", nome).Cells("Responsabilidade").Value)
            Consulta("Delete From ParalisacaoPJ Where Paralisacao=@p0", nome)
        End Using
    End Sub

    <Fact>
    Sub ProjetoIncluiEditaComGrupoECentroDeCusto()
        Assert.True(Login("admin", "admin"))
        Dim codigo = Unico("PJ").Replace(" ", ""), grupo = Unico("GP")
        Dim grupoNr = Consulta("Insert Into GrupoPJ (Grupo) Values (@p0); Select SCOPE_IDENTITY()", grupo)
        Dim cdcNr = Consulta("Insert Into CDC (CDC, DSCDC) Values (@p0, 'Teste'); Select SCOPE_IDENTITY()", codigo)
        Try
            Using f = Abre(New AGE.Projeto)
                Assert.True(Digita(f, "Projeto", codigo))
                f.Controls("DSProjeto").Text = "Obra"
                Assert.False(Digita(f, "GrupoNr", "-" & grupoNr))
                Assert.True(Digita(f, "GrupoNr", grupoNr.ToString))
                Assert.Equal(grupo, f.Controls("Grupo").Text)
                Assert.True(Digita(f, "CDC", codigo))
                Assert.Equal(cdcNr.ToString, f.Controls("CDCNr").Text)
                Assert.Empty(Mensagens(Sub() Assert.Equal(1, Chama(f, "UPDateForm"))))
                Assert.Equal("", f.Controls("Projeto").Text)
                Assert.True(Digita(f, "Projeto", codigo))
                Assert.Equal("Obra", f.Controls("DSProjeto").Text)
                Assert.Equal(grupo, f.Controls("Grupo").Text)
                f.Controls("DSProjeto").Text = "Obra B"
                Chama(f, "UPDateForm")
            End Using
            Assert.Equal("Obra B", Consulta("Select DSProjeto From Projeto Where Projeto=@p0 And GrupoNr=@p1 And CDCNr=@p2 And UserCad=1", codigo, grupoNr, cdcNr))
            Assert.Equal(1, CInt(Consulta("Select Count(*) From Projeto Where Projeto=@p0", codigo)))
        Finally
            Consulta("Delete From Projeto Where Projeto=@p0; Delete From GrupoPJ Where GrupoNr=@p1; Delete From CDC Where CDCNr=@p2", codigo, grupoNr, cdcNr)
        End Try
    End Sub
End Class
