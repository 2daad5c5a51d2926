''' <summary>
''' The Cadastros screens through their own handlers: the grid registers (save button, grid
''' double-click, delete key with the in-use checks), products, partners, addresses, vehicles and
''' routes.
''' </summary>
Public Class CadastrosTests
    Private Shared Function Abre(Of T As {Form, New})() As Form
        Assert.True(Login("admin", "admin"))
        Dim f As New T
        f.Show(MainWindow())
        Assert.False(f.IsDisposed)
        Return f
    End Function

    Private Shared Function Unico(prefixo As String) As String
        Return prefixo & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Fills the named fields and presses the grid screen's save button.</summary>
    Private Shared Function Grava(f As Form, ParamArray campos() As String) As List(Of String)
        For i = 0 To campos.Length - 1 Step 2
            f.Controls(campos(i)).Text = campos(i + 1)
        Next
        Return Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns")))
    End Function

    ''' <summary>Types the value and leaves the field as the user does: its Get or callfunction runs.</summary>
    Private Shared Function Digita(f As Form, campo As String, valor As String) As Boolean
        Dim c = f.Controls.Find(campo, True).First
        c.Text = valor
        Return OForm.Funcs.VDActiveControl(c)
    End Function

    Private Shared Function Linha(f As Form, coluna As String, valor As String) As DataGridViewRow
        Return CType(f.Controls("dgdados"), DataGridView).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells(coluna).FormattedValue.ToString = valor)
    End Function

    Private Shared Function Exclui(f As Form, dgr As DataGridViewRow) As List(Of String)
        f.ActiveControl = f.Controls("dgdados")
        Return Mensagens(Sub() Chama(f, "RemoveRow", dgr), DialogResult.Yes)
    End Function

    ''' <summary>
    ''' A register of one name column keyed by an identity: saves, refuses the same name, edits the
    ''' double-clicked row, refuses to delete while a row of tabela uses it and deletes when free.
    ''' </summary>
    Private Shared Sub Registro(Of T As {Form, New})(tabela As String, chave As String, nome As String, valor As String, duplicado As String,
                                                     uso As String, msgExclui As String, msgUso As String, ParamArray outros() As String)
        Dim novo = valor & "B"
        Using f = Abre(Of T)()
            Assert.Empty(Grava(f, {nome, valor}.Concat(outros).ToArray))
            Dim nr = Consulta($"Select {chave} From {tabela} Where {nome}=@p0", valor)
            Assert.NotNull(Linha(f, nome, valor))
            Assert.Equal({duplicado & nr}, Grava(f, {nome, valor}.Concat(outros).ToArray))
            Chama(f, "DG_DblClick", Linha(f, nome, valor))
            Assert.Equal(nr.ToString, f.Controls(chave).Text)
            Assert.Empty(Grava(f, nome, novo))
            Assert.Equal(novo, Consulta($"Select {nome} From {tabela} Where {chave}=@p0", nr))
            Dim usa = Consulta(uso, nr, valor)
            Try
                Assert.Equal({msgExclui, String.Format(msgUso, valor, usa)}, Exclui(f, Linha(f, nome, novo)))
                Assert.NotNull(Consulta($"Select {chave} From {tabela} Where {chave}=@p0", nr))
            Finally
                Consulta("Delete From Produto Where Codigo=@p1; Delete From Colaborador Where Colaborador=@p1; Delete From Cliente Where ColaboradorNr=-@p0; Delete From Fornecedor Where ColaboradorNr=-@p0", nr, valor)
            End Try
            Assert.Equal({msgExclui}, Exclui(f, Linha(f, nome, novo)))
            Assert.Null(Consulta($"Select {chave} From {tabela} Where {chave}=@p0", nr))
            Assert.Null(Linha(f, nome, novo))
        End Using
    End Sub

    <Fact>
    Sub LinhaIncluiEditaEExcluiLivre()
        Registro(Of AGE.Linha)("Linha", "LinhaNr", "Linha", Unico("Linha"), "Linha já cadastrada com nº ",
                               "Insert Into Produto (Codigo, LinhaNr) Values (@p1, @p0)",
                               "Confirma exclusão da Linha?", "Codigo {0}, contém esta Linha")
    End Sub

    <Fact>
    Sub PrefixoIncluiEditaEExcluiLivre()
        Registro(Of AGE.Prefixo)("Prefixo", "PrefixoNr", "Prefixo", "P" & Guid.NewGuid.ToString("N").Substring(0, 6).ToUpper, "Prefixo já lançado como nº ",
                                 "Insert Into Produto (Codigo, Produto, PrefixoNr) Values (@p1, @p1, @p0)",
                                 "Confirma exclusão do Prefixo?", "Produto {0}-{0}, contém este Prefixo", "Formato", "AB-####", "Contador", "1")
    End Sub

    <Fact>
    Sub GrupoGravaNoCodigoDadoTrocaOCodigoEExcluiLivre()
        Dim nr = New Random().Next(100000, 999999), nome = Unico("Grupo")
        Using f = Abre(Of AGE.Grupo)()
            Assert.Equal({"Necessário informar."}, Grava(f, "GrupoNr", nr.ToString, "Grupo", ""))
            Assert.Empty(Grava(f, "GrupoNr", nr.ToString, "Grupo", nome))
            Assert.Equal(nome, Consulta("Select Grupo From Grupo Where GrupoNr=@p0", nr))
            Assert.Empty(Grava(f, "GrupoNr", nr.ToString, "Grupo", nome & " B"))
            Assert.Equal(nome & " B", Consulta("Select Grupo From Grupo Where GrupoNr=@p0", nr))
            Chama(f, "DG_DblClick", Linha(f, "GrupoNr", nr.ToString))
            Using ec As New AGE.EditControl
                OForm.Funcs.XESeletor(ec.Controls, "EditGrupo")
                ec.Controls("NewValue").Text = (nr + 1).ToString
                Assert.Empty(Mensagens(Sub() Chama(f, "EditCodigo", ec.Controls("dkConfirma"))))
            End Using
            Assert.Equal(nome & " B", Consulta("Select Grupo From Grupo Where GrupoNr=@p0", nr + 1))
            Assert.NotNull(Linha(f, "GrupoNr", (nr + 1).ToString))
            Consulta("Insert Into Cliente (ColaboradorNr, GrupoNr) Values (-@p0, @p0)", nr + 1)
            Try
                Assert.Equal({"Confirma exclusão do Grupo?", $"Cliente Nº -{nr + 1}, contém este Grupo"}, Exclui(f, Linha(f, "GrupoNr", (nr + 1).ToString)))
            Finally
                Consulta("Delete From Cliente Where ColaboradorNr=-@p0", nr + 1)
            End Try
            Assert.Equal({"Confirma exclusão do Grupo?"}, Exclui(f, Linha(f, "GrupoNr", (nr + 1).ToString)))
            Assert.Null(Consulta("Select Grupo From Grupo Where GrupoNr=@p0", nr + 1))
        End Using
    End Sub

    Private Const UsoColaborador = "Insert Into Colaborador (Colaborador, Pessoa, {0}) Values (@p1, 'Física', @p0); Select SCOPE_IDENTITY()"

    <Fact>
    Sub SegmentoIncluiEditaEExcluiLivre()
        Registro(Of AGE.Segmento)("Segmento", "SegmentoNr", "Segmento", Unico("Segmento"), "Segmento já cadastrado com o nº ",
                                  String.Format(UsoColaborador, "SegmentoNr"), "Confirma exclusão do Segmento?", "Colaborador Nº {1}, contém este Segmento")
    End Sub

    <Fact>
    Sub SetorComercialIncluiEditaEExcluiLivre()
        Registro(Of AGE.SetorComercial)("Setor", "SetorNr", "Setor", Unico("Setor"), "Setor já cadastrado com o nº ",
                                        String.Format(UsoColaborador, "SetorNr"), "Confirma exclusão do Setor?", "Colaborador Nº {1}, contém este Setor")
    End Sub

    <Fact>
    Sub RedeEmpresasIncluiEditaEExcluiLivre()
        Registro(Of AGE.RedeEmpresas)("RedeEmpresas", "RedeNr", "Rede", Unico("Rede"), "Rede já cadastrada com o nº ",
                                      String.Format(UsoColaborador, "RedeNr"), "Confirma exclusão da Rede?", "Colaborador {1}, faz parte dessa Rede")
    End Sub

    <Fact>
    Sub UFSGravaPorPaisEExcluiLivre()
        Dim pais = Unico("País"), uf = "X" & Chr(65 + New Random().Next(26))
        Using f = Abre(Of AGE.UFS)()
            Assert.True(Digita(f, "Pais", pais))
            Assert.Empty(Grava(f, "UF", uf, "Descricao", "Primeira", "UFIBGE", "99"))
            Assert.Equal("Primeira", Consulta("Select Descricao From UFS Where Pais=@p0 And UF=@p1", pais, uf))
            Assert.Empty(Grava(f, "UF", uf, "Descricao", "Segunda", "UFIBGE", "99"))
            Assert.Equal("Segunda", Consulta("Select Descricao From UFS Where Pais=@p0 And UF=@p1", pais, uf))
            Assert.Equal(1, CType(f.Controls("dgdados"), DataGridView).Rows.Count)
            Consulta("Insert Into Municipio (Pais, UF, Municipio) Values (@p0, @p1, @p0)", pais, uf)
            Try
                Assert.Equal({"Confirma exclusão da UF?", $"Município {pais}, contém esta UF"}, Exclui(f, Linha(f, "UF", uf)))
            Finally
                Consulta("Delete From Municipio Where Pais=@p0", pais)
            End Try
            Assert.Equal({"Confirma exclusão da UF?"}, Exclui(f, Linha(f, "UF", uf)))
            Assert.Null(Consulta("Select UF From UFS Where Pais=@p0", pais))
        End Using
    End Sub

    <Fact>
    Sub MunicipiosPedePaisEUFCadastradosECodigoIBGEDeSeteDigitos()
        Dim pais = Unico("País"), nome = Unico("Cidade")
        Consulta("Insert Into UFS (Pais, UF, Descricao) Values (@p0, 'XX', 'Teste')", pais)
        Try
            Using f = Abre(Of AGE.Municipios)()
                Assert.False(Digita(f, "Pais", pais & "?"))
                Assert.True(Digita(f, "Pais", pais))
                Assert.False(Digita(f, "UF", "XY"))
                Assert.True(Digita(f, "UF", "XX"))
                Assert.Equal({"Código IBGE deve ter 7 digitos"}, Grava(f, "Municipio", nome, "MunIBGE", "123"))
                Assert.Empty(Grava(f, "Municipio", nome, "MunIBGE", "9999999"))
                Dim nr = Consulta("Select MunicipioNr From Municipio Where Municipio=@p0", nome)
                Assert.Equal({"Município já cadastrado com o nº " & nr}, Grava(f, "Municipio", nome, "MunIBGE", "9999999"))
                Chama(f, "DG_DblClick", Linha(f, "Municipio", nome))
                Assert.Empty(Grava(f, "Municipio", nome & " B", "MunIBGE", "9999998"))
                Assert.Equal(9999998, CInt(Consulta("Select MunIBGE From Municipio Where MunicipioNr=@p0", nr)))
                Consulta("Insert Into Endereco (CEP, Endereco, MunicipioNr) Values (1234567, @p1, @p0)", nr, nome)
                Try
                    Assert.Equal({"Confirma exclusão do Município?", "CEP 01234-567, esta cadastro nesse Município"}, Exclui(f, Linha(f, "Municipio", nome & " B")))
                Finally
                    Consulta("Delete From Endereco Where MunicipioNr=@p0", nr)
                End Try
                Assert.Equal({"Confirma exclusão do Município?"}, Exclui(f, Linha(f, "Municipio", nome & " B")))
                Assert.Null(Consulta("Select MunicipioNr From Municipio Where MunicipioNr=@p0", nr))
            End Using
        Finally
            Consulta("Delete From UFS Where Pais=@p0", pais)
        End Try
    End Sub
End Class
