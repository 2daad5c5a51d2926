''' <summary>
''' The Cadastros screens through their own handlers: the grid registers (save button, grid
''' double-click, delete key with the in-use checks), products, partners, addresses, vehicles and
''' routes.
''' </summary>
Public Class CadastrosTests
    ''' <summary>
    ''' Each call logs in again before the screen opens. The IsDisposed check catches a screen that
    ''' closed itself while showing, which would otherwise fail later on a missing control.
    ''' </summary>
    Private Shared Function Abre(Of T As {Form, New})() As Form
        Assert.True(Login("admin", "admin"))
        Dim f As New T
        f.Show(MainWindow())
        Assert.False(f.IsDisposed)
        Return f
    End Function

    ''' <summary>
    ''' The name gets a space and the first 8 hex digits of a new GUID, e.g. "Linha 3f2a9c1b", so
    ''' runs sharing the database do not collide with each other's rows.
    ''' </summary>
    Private Shared Function Unico(prefixo As String) As String
        Return prefixo & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' A register of one name column keyed by an identity: saves, refuses the same name, edits the
    ''' double-clicked row, refuses to delete while a row of tabela uses it and deletes when free.
    ''' </summary>
    Private Shared Sub Registro(Of T As {Form, New})(tabela As String, chave As String, nome As String, valor As String, duplicado As String,
                                                     uso As String, msgExclui As String, msgUso As String, ParamArray outros() As String)
        ' The edited name appends "B" with no space, e.g. "Linha 3f2a9c1b" becomes "Linha
        ' 3f2a9c1bB".
        Dim novo = valor & "B"
        Using f = Abre(Of T)()
            ' outros holds more field/value pairs that are saved with the name, e.g. Prefixo's
            ' Formato and Contador. An empty message list means the save went through without any
            ' box.
            Assert.Empty(Grava(f, {nome, valor}.Concat(outros).ToArray))
            ' The key is read back from the table because the save shows no message with the
            ' number it assigned.
            Dim nr = Consulta($"Select {chave} From {tabela} Where {nome}=@p0", valor)
            Assert.NotNull(Linha(f, nome, valor))
            ' Saving the same name again is refused with the text duplicado followed by the
            ' existing key, e.g. "Linha já cadastrada com nº " & 57.
            Assert.Equal({duplicado & nr}, Grava(f, {nome, valor}.Concat(outros).ToArray))
            ' The double click loads the row into the fields, with its key in the key control, so
            ' the next Grava updates that row instead of inserting a new one.
            Chama(f, "DG_DblClick", Linha(f, nome, valor))
            Assert.Equal(nr.ToString, f.Controls(chave).Text)
            Assert.Empty(Grava(f, nome, novo))
            Assert.Equal(novo, Consulta($"Select {nome} From {tabela} Where {chave}=@p0", nr))
            ' uso gets @p0 = the key and @p1 = the original name. The Produto inserts return no
            ' row, so usa is Nothing for them. UsoColaborador ends with SCOPE_IDENTITY, so there
            ' usa is the new Colaborador number, which msgUso shows as {1}.
            Dim usa = Consulta(uso, nr, valor)
            Try
                ' With Yes to the confirmation the in-use check runs next, so two messages show
                ' and the row must still be in the table.
                Assert.Equal({msgExclui, String.Format(msgUso, valor, usa)}, Exclui(f, Linha(f, nome, novo)))
                Assert.NotNull(Consulta($"Select {chave} From {tabela} Where {chave}=@p0", nr))
            Finally
                ' One statement cleans up after every kind of uso: it deletes the Produto or
                ' Colaborador named after the original name and the Cliente and Fornecedor rows
                ' keyed by the negated key. Deletes that match nothing change nothing. Running it
                ' in Finally frees the register even when an assert above fails.
                Consulta("Delete From Produto Where Codigo=@p1; Delete From Colaborador Where Colaborador=@p1; Delete From Cliente Where ColaboradorNr=-@p0; Delete From Fornecedor Where ColaboradorNr=-@p0", nr, valor)
            End Try
            ' Once the register is free, only the confirmation shows, and the row leaves both the
            ' table and the grid.
            Assert.Equal({msgExclui}, Exclui(f, Linha(f, nome, novo)))
            Assert.Null(Consulta($"Select {chave} From {tabela} Where {chave}=@p0", nr))
            Assert.Null(Linha(f, nome, novo))
        End Using
    End Sub

    <Fact>
    Sub LinhaIncluiEditaEExcluiLivre()
        ' The row that uses the line is a Produto whose Codigo is the line's name, which msgUso
        ' shows as {0}.
        Registro(Of AGE.Linha)("Linha", "LinhaNr", "Linha", Unico("Linha"), "Linha já cadastrada com nº ",
                               "Insert Into Produto (Codigo, LinhaNr) Values (@p1, @p0)",
                               "Confirma exclusão da Linha?", "Codigo {0}, contém esta Linha")
    End Sub

    <Fact>
    Sub PrefixoIncluiEditaEExcluiLivre()
        ' Prefixo names are "P" plus six uppercase hex digits. Formato and Contador are saved
        ' along with the name through outros. msgUso repeats {0} because Codigo and Produto both
        ' hold the prefix name.
        Registro(Of AGE.Prefixo)("Prefixo", "PrefixoNr", "Prefixo", "P" & Guid.NewGuid.ToString("N").Substring(0, 6).ToUpper, "Prefixo já lançado como nº ",
                                 "Insert Into Produto (Codigo, Produto, PrefixoNr) Values (@p1, @p1, @p0)",
                                 "Confirma exclusão do Prefixo?", "Produto {0}-{0}, contém este Prefixo", "Formato", "AB-####", "Contador", "1")
    End Sub

    <Fact>
    Sub GrupoGravaNoCodigoDadoTrocaOCodigoEExcluiLivre()
        ' The group's key is typed like any other field: a random number from 100000 to 999998,
        ' not an identity.
        Dim nr = New Random().Next(100000, 999999), nome = Unico("Grupo")
        Using f = Abre(Of AGE.Grupo)()
            ' An empty Grupo name is refused even when a key is given.
            Assert.Equal({"Necessário informar."}, Grava(f, "GrupoNr", nr.ToString, "Grupo", ""))
            Assert.Empty(Grava(f, "GrupoNr", nr.ToString, "Grupo", nome))
            Assert.Equal(nome, Consulta("Select Grupo From Grupo Where GrupoNr=@p0", nr))
            ' Saving under a GrupoNr that already exists updates its name instead of reporting a
            ' duplicate.
            Assert.Empty(Grava(f, "GrupoNr", nr.ToString, "Grupo", nome & " B"))
            Assert.Equal(nome & " B", Consulta("Select Grupo From Grupo Where GrupoNr=@p0", nr))
            Chama(f, "DG_DblClick", Linha(f, "GrupoNr", nr.ToString))
            ' The code pop-up is built here from the EditGrupo layout, and its confirm button is
            ' passed straight to EditCodigo, so no dialog opens. NewValue carries the new key, nr
            ' + 1.
            Using ec As New AGE.EditControl
                OForm.Funcs.XESeletor(ec.Controls, "EditGrupo")
                ec.Controls("NewValue").Text = (nr + 1).ToString
                Assert.Empty(Mensagens(Sub() Chama(f, "EditCodigo", ec.Controls("dkConfirma"))))
            End Using
            ' The name follows the group to its new key, and the grid lists the new key.
            Assert.Equal(nome & " B", Consulta("Select Grupo From Grupo Where GrupoNr=@p0", nr + 1))
            Assert.NotNull(Linha(f, "GrupoNr", (nr + 1).ToString))
            ' A Cliente keyed by the negated group number, e.g. -123457, stays clear of real
            ' collaborator numbers. That negated number is what the refusal names.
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
        ' The name column Rede differs from both the table RedeEmpresas and the key RedeNr, so
        ' each is passed separately.
        Registro(Of AGE.RedeEmpresas)("RedeEmpresas", "RedeNr", "Rede", Unico("Rede"), "Rede já cadastrada com o nº ",
                                      String.Format(UsoColaborador, "RedeNr"), "Confirma exclusão da Rede?", "Colaborador {1}, faz parte dessa Rede")
    End Sub

    <Fact>
    Sub UFSGravaPorPaisEExcluiLivre()
        ' The country is unique to this run. The state is "X" plus a random capital letter, "XA"
        ' to "XZ".
        Dim pais = Unico("País"), uf = "X" & Chr(65 + New Random().Next(26))
        Using f = Abre(Of AGE.UFS)()
            ' The country is entered first, through its Get, because the states saved below belong
            ' to it.
            Assert.True(Digita(f, "Pais", pais))
            Assert.Empty(Grava(f, "UF", uf, "Descricao", "Primeira", "UFIBGE", "99"))
            Assert.Equal("Primeira", Consulta("Select Descricao From UFS Where Pais=@p0 And UF=@p1", pais, uf))
            ' The same UF under the same country is updated, not added again, so the grid keeps a
            ' single row.
            Assert.Empty(Grava(f, "UF", uf, "Descricao", "Segunda", "UFIBGE", "99"))
            Assert.Equal("Segunda", Consulta("Select Descricao From UFS Where Pais=@p0 And UF=@p1", pais, uf))
            Assert.Equal(1, CType(f.Controls("dgdados"), DataGridView).Rows.Count)
            ' The municipality takes the country's name only so that the refusal text can be
            ' predicted.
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
                ' A country with no UFS row is refused, and so is a state the country does not
                ' have.
                Assert.False(Digita(f, "Pais", pais & "?"))
                Assert.True(Digita(f, "Pais", pais))
                Assert.False(Digita(f, "UF", "XY"))
                Assert.True(Digita(f, "UF", "XX"))
                ' MunIBGE needs seven digits: "123" is refused and "9999999" is saved.
                Assert.Equal({"Código IBGE deve ter 7 digitos"}, Grava(f, "Municipio", nome, "MunIBGE", "123"))
                Assert.Empty(Grava(f, "Municipio", nome, "MunIBGE", "9999999"))
                Dim nr = Consulta("Select MunicipioNr From Municipio Where Municipio=@p0", nome)
                ' The same name is refused with the number it was saved under.
                Assert.Equal({"Município já cadastrado com o nº " & nr}, Grava(f, "Municipio", nome, "MunIBGE", "9999999"))
                Chama(f, "DG_DblClick", Linha(f, "Municipio", nome))
                ' After the double click, the save changes that same row's name and IBGE code.
                Assert.Empty(Grava(f, "Municipio", nome & " B", "MunIBGE", "9999998"))
                Assert.Equal(9999998, CInt(Consulta("Select MunIBGE From Municipio Where MunicipioNr=@p0", nr)))
                Consulta("Insert Into Endereco (CEP, Endereco, MunicipioNr) Values (1234567, @p1, @p0)", nr, nome)
                Try
                    ' The address's CEP 1234567 appears as "01234-567" in the refusal, padded to
                    ' eight digits with a dash.
                    Assert.Equal({"Confirma exclusão do Município?", "CEP 01234-567, esta cadastro nesse Município"}, Exclui(f, Linha(f, "Municipio", nome & " B")))
                Finally
                    Consulta("Delete From Endereco Where MunicipioNr=@p0", nr)
                End Try
                Assert.Equal({"Confirma exclusão do Município?"}, Exclui(f, Linha(f, "Municipio", nome & " B")))
                Assert.Null(Consulta("Select MunicipioNr From Municipio Where MunicipioNr=@p0", nr))
            End Using
        Finally
            ' The UFS row is removed after the screen is disposed, whatever happened inside.
            Consulta("Delete From UFS Where Pais=@p0", pais)
        End Try
    End Sub

    ''' <summary>Presses the toolbar's Gravar on the screen (its UPDateForm).</summary>
    Private Shared Function GravaForm(f As Form) As List(Of String)
        ' UPDateForm is found by name and called with the default value of each parameter it
        ' declares, so any optional parameters need no arguments here.
        Dim m = f.GetType.GetMethod("UPDateForm", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return Mensagens(Sub() m.Invoke(f, m.GetParameters.Select(Function(p) p.DefaultValue).ToArray))
    End Function

    ''' <summary>
    ''' Codigo is entered through its Get before the other fields. The group 2 and company 1 must
    ''' already be in the seeded database. Prices are typed with a comma, and "10,0000" is read back
    ''' as 10 after the save.
    ''' </summary>
    Private Shared Function NovoProduto(f As Form, codigo As String, nome As String) As List(Of String)
        Assert.True(Digita(f, "Codigo", codigo))
        f.Controls("Produto").Text = nome
        Assert.True(Digita(f, "GrupoNr", "2"))
        f.Controls("UNCom").Text = "UN"
        Assert.True(Digita(f, "PVendaNr", "1"))
        f.Controls("PrecoCusto").Text = "10,0000"
        f.Controls("PrecoVenda").Text = "15,0000"
        Return GravaForm(f)
    End Function

    <Fact>
    Sub ProdutoGravaComAEmpresaEditaEExcluiLivre()
        Dim codigo = Unico("P"), nome = Unico("Produto")
        Using f = Abre(Of AGE.Produto)()
          Try
            Assert.True(Digita(f, "Codigo", codigo))
            ' A code on its own is not enough: the save reports a field left empty.
            Assert.Equal({"Necessário informar."}, GravaForm(f))
            Assert.Empty(NovoProduto(f, codigo, nome))
            Dim nr = Consulta("Select ProdutoNr From Produto Where Codigo=@p0", codigo)
            Assert.Equal(nome, Consulta("Select Produto From Produto Where ProdutoNr=@p0", nr))
            Assert.Equal(10D, CDec(Consulta("Select PrecoCusto From ProdutoEmpresa Where ProdutoNr=@p0 And PVendaNr=1", nr)))
            ' After a new product is saved the code field is empty, so the code must be entered
            ' again to load the product.
            Assert.Equal("", f.Controls("Codigo").Text)
            Assert.True(Digita(f, "Codigo", codigo))
            ' Entering the code again loads the saved number, company 1 and the name.
            Assert.Equal(nr.ToString, f.Controls("ProdutoNr").Text)
            Assert.Equal("1", f.Controls("PVendaNr").Text)
            Assert.Equal(nome, f.Controls("Produto").Text)
            f.Controls("Produto").Text = nome & " B"
            f.Controls("PrecoVenda").Text = "16,0000"
            Assert.Empty(GravaForm(f))
            Assert.Equal(nome & " B", Consulta("Select Produto From Produto Where ProdutoNr=@p0", nr))
            Assert.Equal(16D, CDec(Consulta("Select PrecoVenda From ProdutoEmpresa Where ProdutoNr=@p0 And PVendaNr=1", nr)))
            Assert.True(Digita(f, "Codigo", codigo))
            ' A ProdColaborador row for collaborator -1 is the use that blocks the delete, and the
            ' refusal names that collaborator.
            Consulta("Insert Into ProdColaborador (ColaboradorNr, ProdutoNr) Values (-1, @p0)", nr)
            Try
                Assert.Equal({"Deseja realmente excluir o Produto?", "Produto possui código externo para o colaborador -1"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
            Finally
                Consulta("Delete From ProdColaborador Where ProdutoNr=@p0", nr)
            End Try
            ' Once the external code is gone the product is deleted, and its company rows go with
            ' it.
            Assert.Equal({"Deseja realmente excluir o Produto?"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
            Assert.Null(Consulta("Select ProdutoNr From Produto Where ProdutoNr=@p0", nr))
            Assert.Null(Consulta("Select ProdutoNr From ProdutoEmpresa Where ProdutoNr=@p0", nr))
          Finally
            ' This removes everything the test made, even when an assert failed before the delete.
            Consulta("Delete From ProdutoEmpresa Where ProdutoNr In (Select ProdutoNr From Produto Where Codigo=@p0); Delete From Produto Where Codigo=@p0", codigo)
          End Try
        End Using
    End Sub

    ''' <summary>F7 on a loaded product answered No: the product stays on the screen and in the database.</summary>
    <Fact>
    Sub ProdutoF7RecusadoMantemOProduto()
        Using f = Abre(Of AGE.Produto)()
            Dim p = ProdutoGravado(f)
            Try
                Dim nome = f.Controls("Produto").Text
                ' Tecla delivers F7 to the name field as a real key press. Answering No must leave
                ' the code and name on the screen.
                Assert.Equal({"Deseja realmente excluir o Produto?"}, Mensagens(Sub() Tecla(f.Controls("Produto"), Keys.F7), DialogResult.No))
                Assert.Equal(p.Codigo, f.Controls("Codigo").Text)
                Assert.Equal(nome, f.Controls("Produto").Text)
                Assert.NotNull(Consulta("Select ProdutoNr From Produto Where ProdutoNr=@p0", p.Nr))
            Finally
                ApagaProdutos(p.Codigo)
            End Try
        End Using
    End Sub

    ''' <summary>A saved product loaded on the screen; its code and number.</summary>
    Private Shared Function ProdutoGravado(f As Form, Optional gtin As String = "") As (Codigo As String, Nr As Object)
        ' CodigoBarra is set between the two entries of the code. The final entry loads the saved
        ' product, so callers start with it on the screen.
        Dim codigo = Unico("P")
        Assert.True(Digita(f, "Codigo", codigo))
        f.Controls("CodigoBarra").Text = gtin
        Assert.Empty(NovoProduto(f, codigo, Unico("Produto")))
        Assert.True(Digita(f, "Codigo", codigo))
        Return (codigo, Consulta("Select ProdutoNr From Produto Where Codigo=@p0", codigo))
    End Function

    ''' <summary>
    ''' Each child table is emptied before Produto, each found through the product code. A code that
    ''' was never saved deletes nothing.
    ''' </summary>
    Private Shared Sub ApagaProdutos(ParamArray codigos() As String)
        For Each c In codigos
            Consulta("Delete From ProdutoEmb Where ProdutoNr In (Select ProdutoNr From Produto Where Codigo=@p0); Delete From ProdutoEstru Where ProdutoNr In (Select ProdutoNr From Produto Where Codigo=@p0); Delete From ProdutoEmpresa Where ProdutoNr In (Select ProdutoNr From Produto Where Codigo=@p0); Delete From Produto Where Codigo=@p0", c)
        Next
    End Sub

    ''' <summary>Opens ProdutoEmb over the product's screen with the row its ProdutoEmb button puts in Tag.</summary>
    Private Shared Function Embalagens(f As Form) As Form
        ' The caller attribute carries the window handle of the product screen's ProdutoEmb button
        ' as a number.
        f.Tag = $"<row return='false' afterload='PopCadProduto' position='1' dx='0' dy='2' caller='{f.Controls("ProdutoEmb").Handle}' />"
        Dim pe As New AGE.ProdutoEmb
        ' The dialog is owned by the product screen. The test below checks that it took the loaded
        ' product's number.
        pe.Show(f)
        Return pe
    End Function

    <Fact>
    Sub ProdutoEmbGeraODUN14DoGTINERecusaEmbalagemRepetida()
        Using f = Abre(Of AGE.Produto)()
            Dim p = ProdutoGravado(f, "7891000315507")
            Try
                Using pe = Embalagens(f)
                    Assert.Equal(p.Nr.ToString, pe.Controls("ProdutoNr").Text)
                    Dim dg = CType(pe.Controls("dgdados"), MeGrid.Grid)
                    Dim linha0 = dg.Rows(0)
                    Dim editor As New TextBox With {.Text = "Caixa 12"}
                    ' PosEmbalagem gets an editor holding the package name and the row. Once it
                    ' accepts them, DUN14 holds "1", the first twelve digits of 7891000315507 and
                    ' a new GS1 check digit: the weighted sum is 76, so the digit is 80 - 76 = 4.
                    Assert.True(Chama(pe, "PosEmbalagem", editor, linha0))
                    Assert.Equal("17891000315504", linha0.Cells("DUN14").Value)
                    linha0.Cells("Embalagem").Value = "Caixa 12" : linha0.Cells("Qtde").Value = 12D
                    ' Modify marks the grid as changed, so the row validation has an edit to save.
                    dg.Modify = True
                    ' Column 1, row 0: the validation of the first row.
                    Dim ev As New DataGridViewCellCancelEventArgs(1, 0)
                    Assert.Empty(Mensagens(Sub() Chama(pe, "DG_RowValidating", ev)))
                    Assert.False(ev.Cancel)
                    Assert.Equal(12D, CDec(Consulta("Select Qtde From ProdutoEmb Where ProdutoNr=@p0 And DUN14='17891000315504'", p.Nr)))
                    ' A second row with the same package name is refused.
                    Assert.False(Chama(pe, "PosEmbalagem", editor, dg.Rows(1)))
                End Using
            Finally
                ApagaProdutos(p.Codigo)
            End Try
        End Using
    End Sub

    ''' <summary>The DUN-14 from the first key in the cell; an 8-digit GTIN is zero-padded to 13 first.</summary>
    <Fact>
    Sub ProdutoEmbEditaACelulaDesdeAPrimeiraTecla()
        ' Each case is a GTIN and its DUN-14. "96385074" becomes "0000096385074", so the DUN-14 is
        ' "1", then "000009638507", then check digit 1 (weighted sum 89, so 90 - 89).
        For Each caso In {({"7891000315507", "17891000315504"}), ({"96385074", "10000096385071"})}
            Using f = Abre(Of AGE.Produto)()
                Dim p = ProdutoGravado(f, caso(0))
                Try
                    Using pe = Embalagens(f)
                        Dim dg = CType(pe.Controls("dgdados"), MeGrid.Grid)
                        dg.Focus() : dg.CurrentCell = dg("Embalagem", 0)
                        ' The letter key starts editing the cell, so the editor exists after it
                        ' and carries the 30-character limit.
                        Tecla(dg, Keys.C)
                        Dim editor = CType(dg.EditingControl, TextBox)
                        Assert.Equal(30, editor.MaxLength)
                        editor.Text = "Caixa 12"
                        ' Tab leaves the cell and ends the edit, and the DUN-14 must be filled by
                        ' then.
                        Assert.Empty(Mensagens(Sub() Tecla(editor, Keys.Tab)))
                        Assert.Equal(caso(1), dg("DUN14", 0).Value)
                    End Using
                Finally
                    ApagaProdutos(p.Codigo)
                End Try
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Opens Embalagens / DUN-14 with Produto's button (the dialog it shows), runs acao on the
    ''' dialog's grid and closes it with its X; what acao threw is thrown here.
    ''' </summary>
    Private Shared Sub NasEmbalagens(f As Form, acao As Action(Of MeGrid.Grid))
        ' erro carries an exception out of the tick. Otherwise it would be raised inside the
        ' message loop instead of in the test.
        Dim erro As Exception = Nothing
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   Dim pe = Application.OpenForms.OfType(Of AGE.ProdutoEmb).FirstOrDefault(Function(x) x.Visible)
                                   If pe Is Nothing Then Return
                                   ' The timer is stopped first, so the ticks that keep coming
                                   ' while acao pumps messages cannot start acao again.
                                   t.Stop()
                                   Try
                                       acao(CType(pe.Controls("dgdados"), MeGrid.Grid))
                                   Catch ex As Exception
                                       erro = ex
                                   End Try
                                   ' MeClose closes the dialog, which lets the button's call below
                                   ' return.
                                   Chama(pe, "MeClose", pe.Controls("MeClose"))
                               End Sub
            t.Start()
            ' The button's call does not return while the dialog is open, so all of the dialog's
            ' work is done from the timer.
            Chama(f, "CadProdutoEmb", f.Controls("ProdutoEmb"))
        End Using
        If erro IsNot Nothing Then Throw erro
    End Sub

    <Fact>
    Sub ProdutoEmbGravaCadaLinhaDigitadaAoDeixaLa()
        Using f = Abre(Of AGE.Produto)()
            Dim p = ProdutoGravado(f, "7891000315507")
            Try
                ' Each row as the user types it: Tab from Excluir to Embalagem, then a key, the text
                ' and Tab in each cell; the Tab after Altura leaves the row for the next one.
                Dim msgs As New List(Of String)
                NasEmbalagens(f, Sub(dg)
                                     For Each valores In {({"Caixa 12", "12", "CX", "30", "20", "10"}), ({"Fardo 6", "6", "FD", "20", "15", "10"})}
                                         Tecla(dg, Keys.Tab)
                                         For Each v In valores
                                             ' The digit key only opens the cell's editor. Its
                                             ' text is then replaced with the value, and Tab moves
                                             ' on.
                                             Tecla(dg, Keys.D1)
                                             dg.EditingControl.Text = v
                                             msgs.AddRange(Mensagens(Sub() Tecla(dg.EditingControl, Keys.Tab)))
                                         Next
                                     Next
                                 End Sub)
                Assert.Empty(msgs)
                ' Both rows were saved as each one was left, with no save button pressed.
                Assert.Equal(2, CInt(Consulta("Select Count(*) From ProdutoEmb Where ProdutoNr=@p0", p.Nr)))
                Assert.Equal(6D, CDec(Consulta("Select Qtde From ProdutoEmb Where ProdutoNr=@p0 And Embalagem='Fardo 6'", p.Nr)))
                Dim vistas As New List(Of String)
                ' A second opening reads the rows back from the table. The empty new-row line is
                ' filtered out, and the order is sorted rather than assumed.
                NasEmbalagens(f, Sub(dg) vistas.AddRange(dg.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("Embalagem").FormattedValue.ToString).Where(Function(s) s <> "")))
                Assert.Equal({"Caixa 12", "Fardo 6"}, vistas.OrderBy(Function(s) s))
            Finally
                ApagaProdutos(p.Codigo)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' f is not used. The pop-up is built from the layout modelo and never shown, and the tests
    ''' pass its dkConfirma button straight to the screen's handler.
    ''' </summary>
    Private Shared Function PopUp(f As Form, modelo As String) As Form
        Dim ec As New AGE.EditControl
        OForm.Funcs.XESeletor(ec.Controls, modelo)
        Return ec
    End Function

    ''' <summary>Duplicar, clicked on a loaded product, opens its pop-up (EditControl): a code in use is
    ''' refused, a new one gets the product with its company data and structure (the pop-up's preload
    ''' ticks Copiar estrutura for a product that has one); the pop-up closes after either.</summary>
    <Fact>
    Sub ProdutoDuplicaEmpresasEEstruturaERecusaCodigoExistente()
        Using f = Abre(Of AGE.Produto)()
            ' b is saved first so that a, saved second, is the product left loaded on the screen.
            Dim b = ProdutoGravado(f), a = ProdutoGravado(f), novo = Unico("P")
            Try
                ' a's structure holds b with quantity 2 in version 0. This is what the duplicate
                ' must copy.
                Consulta("Insert Into ProdutoEstru (ProdutoNr, VersaoNr, Item, ProdutoNre, Qtde) Values (@p0, 0, 1, @p1, 2)", a.Nr, b.Nr)
                Chama(f, "CancelInput", True)
                Dim duplica = Function(codigo As String)
                                  Assert.True(Digita(f, "Codigo", a.Codigo))
                                  Assert.True(f.Controls("DPProduto").Enabled)
                                  ' NaEdicao types the code into the pop-up's NewValue and presses
                                  ' dkConfirma, and every box the duplication shows is answered
                                  ' Yes.
                                  Return NaEdicao("dkConfirma", "NewValue", codigo, Sub() Chama(f.Controls("DPProduto"), "OnClick", EventArgs.Empty))
                              End Function
                Dim pergunta = "Confirma a criação do produto {0} baseado nas informações do produto " & a.Codigo & "?"
                ' b's code: the confirmation is followed by a refusal that names b's number.
                Assert.Equal({String.Format(pergunta, b.Codigo), "Produto já cadastrado com nº " & b.Nr.ToString}, duplica(b.Codigo))
                Assert.Equal({String.Format(pergunta, novo)}, duplica(novo))
                Dim nr = Consulta("Select ProdutoNr From Produto Where Codigo=@p0", novo)
                Assert.Equal(10D, CDec(Consulta("Select PrecoCusto From ProdutoEmpresa Where ProdutoNr=@p0 And PVendaNr=1", nr)))
                ' The copy has a's cost of 10 in company 1 and a structure that points to b.
                Assert.Equal(CInt(b.Nr), CInt(Consulta("Select ProdutoNre From ProdutoEstru Where ProdutoNr=@p0 And VersaoNr=0", nr)))
            Finally
                ApagaProdutos(a.Codigo, b.Codigo, novo)
            End Try
        End Using
    End Sub

    <Fact>
    Sub ProdutoTrocaOCodigoERecusaOCodigoDeOutro()
        Using f = Abre(Of AGE.Produto)()
            Dim b = ProdutoGravado(f), a = ProdutoGravado(f), novo = Unico("P")
            Try
                Assert.True(Digita(f, "Codigo", a.Codigo))
                ' A pop-up built from the EditaCodigo layout, never shown. Its confirm button goes
                ' straight to EditCodigo.
                Using ec = PopUp(f, "EditaCodigo")
                    ec.Controls("NewValue").Text = b.Codigo
                    ' b's code is refused, and the message names b's product.
                    Assert.Equal({"Produto " & Consulta("Select Produto From Produto Where ProdutoNr=@p0", b.Nr).ToString & ", possuí este novo código"},
                                 Mensagens(Sub() Chama(f, "EditCodigo", ec.Controls("dkConfirma"))))
                    ec.Controls("NewValue").Text = novo
                    Assert.Equal({"Código Produto editado com sucesso."}, Mensagens(Sub() Chama(f, "EditCodigo", ec.Controls("dkConfirma"))))
                End Using
                Assert.Equal(novo, Consulta("Select Codigo From Produto Where ProdutoNr=@p0", a.Nr))
                ' The screen switches to the new code as well as the table.
                Assert.Equal(novo, f.Controls("Codigo").Text)
            Finally
                ApagaProdutos(a.Codigo, b.Codigo, novo)
            End Try
        End Using
    End Sub

    <Fact>
    Sub ProdutoCustoDaEstruturaSomaComponentesERecursos()
        Using f = Abre(Of AGE.Produto)()
            Dim b = ProdutoGravado(f), a = ProdutoGravado(f)
            ' A resource worth 5, whose new RecursoNr is used both to fill and to clean up
            ' ProdutoCusto.
            Dim rec = Consulta("Insert Into Recursos (Tipo, Recurso, Valor) Values (1, @p0, 5); Select SCOPE_IDENTITY()", Unico("R"))
            Try
                Consulta("Insert Into ProdutoEstru (ProdutoNr, VersaoNr, Item, ProdutoNre, Qtde) Values (@p0, 0, 1, @p1, 2)", a.Nr, b.Nr)
                Consulta("Insert Into ProdutoCusto (ProdutoNr, VersaoNr, Item, RecursoNr, Qtde, Fixo) Values (@p0, 0, 1, @p1, 1, 0)", a.Nr, rec)
                Dim chk = CType(f.Controls("CustoEstrutura"), Galdenix.Check)
                chk.Checked = True
                Chama(f, "PosCustoEstrutura", chk)
                ' 25 is b's cost 10 × Qtde 2 = 20, plus the resource's 5 × Qtde 1 = 5, shown with
                ' four decimals.
                Assert.Equal("25,0000", f.Controls("PrecoCusto").Text)
                ' Once the cost comes from the structure, the cost field is locked.
                Assert.False(f.Controls("PrecoCusto").Enabled)
            Finally
                Consulta("Delete From ProdutoCusto Where RecursoNr=@p0; Delete From Recursos Where RecursoNr=@p0", rec)
                ApagaProdutos(a.Codigo, b.Codigo)
            End Try
        End Using
    End Sub

    <Fact>
    Sub ProdutoNovoCustoSobeNosProdutosQueOContem()
        Using f = Abre(Of AGE.Produto)()
            Dim pai = ProdutoGravado(f), a = ProdutoGravado(f)
            Try
                Consulta("Insert Into ProdutoEstru (ProdutoNr, VersaoNr, Item, ProdutoNre, Qtde) Values (@p0, 0, 1, @p1, 2)", pai.Nr, a.Nr)
                ' a is the loaded product. Its cost goes from 10 to 13 before the save.
                f.Controls("PrecoCusto").Text = "13,0000"
                Assert.Equal({"Atualizado custo de 1 produto(s)"}, GravaForm(f))
                Assert.Equal(13D, CDec(Consulta("Select PrecoCusto From ProdutoEmpresa Where ProdutoNr=@p0 And PVendaNr=1", a.Nr)))
                ' pai rises by the change times its quantity of a: 10 + (13 - 10) × 2 = 16.
                Assert.Equal(16D, CDec(Consulta("Select PrecoCusto From ProdutoEmpresa Where ProdutoNr=@p0 And PVendaNr=1", pai.Nr)))
            Finally
                ApagaProdutos(pai.Codigo, a.Codigo)
            End Try
        End Using
    End Sub

    <Fact>
    Sub ProdutoGravaEExcluiOsDadosDeOutraEmpresa()
        Using f = Abre(Of AGE.Produto)()
            ' A new company. Its number fills PVendaNr and is removed last, after the product rows
            ' that reference it.
            Dim emp = Consulta("Insert Into PVenda (PVenda, NomeCurto) Values (@p0, @p0); Select SCOPE_IDENTITY()", Unico("Emp"))
            Dim a = ProdutoGravado(f)
            Try
                ' An unknown company number is refused.
                Assert.False(Digita(f, "PVendaNr", "999999"))
                Assert.True(Digita(f, "PVendaNr", emp.ToString))
                ' A company with no row for this product shows a zero cost.
                Assert.Equal("0,0000", f.Controls("PrecoCusto").Text)
                f.Controls("PrecoCusto").Text = "7,0000"
                Assert.Empty(Mensagens(Sub() Chama(f, "InsEmpresa", f.Controls("upempresa"))))
                Assert.Equal(7D, CDec(Consulta("Select PrecoCusto From ProdutoEmpresa Where ProdutoNr=@p0 And PVendaNr=@p1", a.Nr, emp)))
                ' After the company row is saved, the company field clears and Produto stays
                ' locked.
                Assert.Equal("", f.Controls("PVendaNr").Text)
                Assert.False(f.Controls("Produto").Enabled)
                Assert.True(Digita(f, "PVendaNr", emp.ToString))
                Assert.Equal("7,0000", f.Controls("PrecoCusto").Text)
                Assert.Equal({"Deseja realmente excluir dados Empresa?"}, Mensagens(Sub() Chama(f, "ExcluiEmpresa", f.Controls("excempresa")), DialogResult.Yes))
                Assert.Null(Consulta("Select PrecoCusto From ProdutoEmpresa Where ProdutoNr=@p0 And PVendaNr=@p1", a.Nr, emp))
                ' Only the other company's row is deleted; company 1's row stays.
                Assert.NotNull(Consulta("Select PrecoCusto From ProdutoEmpresa Where ProdutoNr=@p0 And PVendaNr=1", a.Nr))
            Finally
                ApagaProdutos(a.Codigo)
                Consulta("Delete From PVenda Where PVendaNr=@p0", emp)
            End Try
        End Using
    End Sub
    ''' <summary>A CNPJ (base 12 digits) or CPF (base 9) with its two check digits, from a random base.</summary>
    Private Shared Function Documento(base As Integer) As String
        ' Each call gets its own random sequence, seeded from a new GUID.
        Dim rnd As New Random(Guid.NewGuid.GetHashCode)
        Dim d = Enumerable.Range(0, base).Select(Function(i) rnd.Next(10)).ToList
        For k = 1 To 2
            Dim n = d.Count
            ' For a CNPJ the weights are 5,4,3,2,9,8,7,6,5,4,3,2 for the first digit and then 6
            ' followed by those for the second. For a CPF they run from 10 down to 2 for the first
            ' digit and from 11 down to 2 for the second.
            Dim pesos = If(base = 12, {6, 5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2}.Skip(13 - n).ToArray, Enumerable.Range(2, n).Reverse.ToArray)
            Dim r = d.Select(Function(x, i) x * pesos(i)).Sum Mod 11
            ' For example, CPF base 111444777 gives a sum of 162, and 162 mod 11 = 8, so the digit
            ' is 3. Then 1114447773 gives 204, and 204 mod 11 = 6, so the digit is 5. The result
            ' is "11144477735".
            d.Add(If(r < 2, 0, 11 - r))
        Next
        Return String.Concat(d)
    End Function

    ''' <summary>A municipality with one address; its CEP as the screen shows it, its CodLog and country.</summary>
    Private Shared Function Endereco() As (CEP As String, CodLog As Object, Pais As String)
        ' The CEP has seven digits, so the screen shows it with a leading zero: 1234567 →
        ' "01234-567".
        Dim pais = Unico("País"), cep = New Random().Next(1000000, 9999999)
        Consulta("Insert Into UFS (Pais, UF, Descricao) Values (@p0, 'XX', 'Teste')", pais)
        Dim mun = Consulta("Insert Into Municipio (Pais, UF, Municipio, MunIBGE) Values (@p0, 'XX', 'Cidade', 9999999); Select SCOPE_IDENTITY()", pais)
        Dim cod = Consulta("Insert Into Endereco (CEP, Logradouro, Endereco, MunicipioNr) Values (@p0, 'Rua', 'das Flores', @p1); Select SCOPE_IDENTITY()", cep, mun)
        Return (cep.ToString("00000-000"), cod, pais)
    End Function

    ''' <summary>
    ''' Addresses go first, then municipalities, then states, all found through the run's unique
    ''' country.
    ''' </summary>
    Private Shared Sub ApagaEndereco(e As (CEP As String, CodLog As Object, Pais As String))
        Consulta("Delete From Endereco Where MunicipioNr In (Select MunicipioNr From Municipio Where Pais=@p0); Delete From Municipio Where Pais=@p0; Delete From UFS Where Pais=@p0", e.Pais)
    End Sub

    Private Shared Sub ApagaColaboradores(ParamArray nrs() As Object)
        ' Numbers still Nothing are skipped, so cleanup works when a test fails before it reads
        ' them.
        For Each nr In nrs.Where(Function(x) x IsNot Nothing)
            Consulta("Delete From Cliente Where ColaboradorNr=@p0; Delete From Fornecedor Where ColaboradorNr=@p0; Delete From Colaborador Where ColaboradorNr=@p0", nr)
        Next
    End Sub

    ''' <summary>Ticks a check of the team panel as the user does (its OnClick).</summary>
    Private Shared Sub Marca(f As Form, nome As String)
        ' Only EhEquipe also runs its handler, ShowEquipe. The other checks are only ticked.
        Dim c = CType(f.Controls.Find(nome, True).First, Galdenix.Check)
        c.Checked = True
        If nome = "EhEquipe" Then Chama(f, "ShowEquipe", c)
    End Sub

    <Fact>
    Sub ColaboradorGravaClienteEFornecedorEditaEExcluiLivre()
        Using f = Abre(Of AGE.Colaborador)()
            Dim e = Endereco(), cnpj = Documento(12), cpf = Documento(9), nome = Unico("Empresa"), nrA As Object = Nothing, nrB As Object = Nothing
            Try
                ' A new screen starts as Jurídica, so the first document is checked as a CNPJ.
                Assert.Equal("Jurídica", f.Controls("Pessoa").Text)
                Assert.True(Digita(f, "CNPJCPF", cnpj))
                f.Controls("Colaborador").Text = nome
                ' Entering the CEP fills the street from the address made by Endereco().
                Assert.True(Digita(f, "CEPC", e.CEP))
                Assert.Equal("das Flores", f.Controls.Find("Enderecoc", True).First.Text)
                f.Controls.Find("Numeroc", True).First.Text = "100"
                f.Controls.Find("LimiteCredito", True).First.Text = "1000"
                Marca(f, "EhEquipe") : Marca(f, "vender") : Marca(f, "comprar")
                Dim msgs = GravaForm(f)
                nrA = Consulta("Select ColaboradorNr From Colaborador Where Colaborador=@p0", nome)
                ' The only message is the number the new collaborator got.
                Assert.Equal({"Colaborador gravado com o nº " & nrA.ToString}, msgs)
                Assert.Equal(cnpj, Consulta("Select CNPJCPF From Colaborador Where ColaboradorNr=@p0", nrA))
                ' The CEP typed in CEPC is saved as that address's CodLog in CodLoge.
                Assert.Equal(CInt(e.CodLog), CInt(Consulta("Select CodLoge From Colaborador Where ColaboradorNr=@p0", nrA)))
                ' The Cliente row has the collaborator as its own seller.
                Assert.Equal(CInt(nrA), CInt(Consulta("Select VendedorNr From Cliente Where ColaboradorNr=@p0", nrA)))
                Assert.Null(Consulta("Select ColaboradorNr From Fornecedor Where ColaboradorNr=@p0", nrA))

                f.Controls("Pessoa").Text = "Física"
                ' PosPessoa runs after Pessoa changes, so the next document is checked as a CPF.
                Chama(f, "PosPessoa", f.Controls("Pessoa"))
                Assert.True(Digita(f, "CNPJCPF", cpf))
                f.Controls("Colaborador").Text = nome & " B"
                Assert.True(Digita(f, "CEPC", e.CEP))
                f.Controls.Find("Numeroc", True).First.Text = "7"
                ' Entering nrA as buyer loads its name into Comprador.
                Assert.True(Digita(f, "CompradorNr", nrA.ToString))
                Assert.Equal(nome, f.Controls.Find("Comprador", True).First.Text)
                Assert.Single(GravaForm(f))
                nrB = Consulta("Select ColaboradorNr From Colaborador Where CNPJCPF=@p0", cpf)
                ' The second collaborator's Fornecedor row has nrA as its buyer.
                Assert.Equal(CInt(nrA), CInt(Consulta("Select CompradorNr From Fornecedor Where ColaboradorNr=@p0", nrB)))

                Assert.True(Digita(f, "ColaboradorNr", nrA.ToString))
                Assert.Equal(nome, f.Controls("Colaborador").Text)
                Assert.True(CType(f.Controls.Find("EhCliente", True).First, Galdenix.Check).Checked)
                Using a = AGE.My.MyProject.Forms.Anexos
                    a.Show(f)
                    ' Anexos, opened over the loaded collaborator, takes the screen's name, series
                    ' 0 and the number as its key.
                    Assert.Equal({"Colaborador", "0", nrA.ToString}, {a.Controls("Form").Text, a.Controls("ChaveSerie").Text, a.Controls("ChaveNr").Text})
                    Assert.Equal($"Colaborador {nome} - {nrA}", a.Controls("lbCaption").Text)
                End Using
                f.Controls("Colaborador").Text = nome & " A"
                ' Renaming an existing collaborator saves without any box.
                Assert.Empty(GravaForm(f))
                Assert.Equal(nome & " A", Consulta("Select Colaborador From Colaborador Where ColaboradorNr=@p0", nrA))

                Assert.True(Digita(f, "ColaboradorNr", nrA.ToString))
                ' The order is numbered after nrA and has nrA as its seller, and that seller is
                ' what blocks the delete: "9-" plus the number.
                Consulta("Insert Into PedidoVenda (Serie, PedidoNr, PVendaNr, MovimentoNr, VendedorNr) Values (9, @p0, 1, 1, @p0)", nrA)
                Try
                    Assert.Equal({"Deseja realmente excluir o Colaborador?", $"Pedido de Venda 9-{nrA}, pertence este Vendedor"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                Finally
                    Consulta("Delete From PedidoVenda Where Serie=9 And PedidoNr=@p0", nrA)
                End Try
                Assert.True(Digita(f, "ColaboradorNr", nrB.ToString))
                ' The second collaborator has no orders, so only the confirmation shows and the
                ' row is gone.
                Assert.Equal({"Deseja realmente excluir o Colaborador?"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                Assert.Null(Consulta("Select ColaboradorNr From Colaborador Where ColaboradorNr=@p0", nrB))
            Finally
                ApagaColaboradores(nrA, nrB)
                ApagaEndereco(e)
            End Try
        End Using
    End Sub
    ''' <summary>F7 on a loaded team member: No keeps the record on screen; Yes deletes it, though its
    ''' manager has orders as manager (those are the manager's, not the member's).</summary>
    <Fact>
    Sub ColaboradorF7RecusadoMantemORegistroEPedidoDoGerenteNaoBloqueiaOMembro()
        Using f = Abre(Of AGE.Colaborador)()
            Dim nome = Unico("Membro")
            Dim gerente = Consulta("Insert Into Colaborador (Colaborador, Pessoa, EhEquipe) Values (@p0, 'Física', 1); Select SCOPE_IDENTITY()", Unico("Gerente"))
            Dim membro = Consulta("Insert Into Colaborador (Colaborador, Pessoa, EhEquipe, GerenteNr) Values (@p0, 'Física', 1, @p1); Select SCOPE_IDENTITY()", nome, gerente)
            ' The order takes the manager's number both as its own number and as GerenteNr.
            Consulta("Insert Into PedidoVenda (Serie, PedidoNr, PVendaNr, MovimentoNr, GerenteNr) Values (9, @p0, 1, 1, @p0)", gerente)
            Try
                Assert.True(Digita(f, "ColaboradorNr", membro.ToString))
                Assert.Equal({"Deseja realmente excluir o Colaborador?"}, Mensagens(Sub() Tecla(f.Controls("Colaborador"), Keys.F7), DialogResult.No))
                Assert.Equal(nome, f.Controls("Colaborador").Text)
                ' Yes deletes the member even though the manager has an order.
                Assert.Equal({"Deseja realmente excluir o Colaborador?"}, Mensagens(Sub() Tecla(f.Controls("Colaborador"), Keys.F7), DialogResult.Yes))
                Assert.Null(Consulta("Select ColaboradorNr From Colaborador Where ColaboradorNr=@p0", membro))
            Finally
                Consulta("Delete From PedidoVenda Where Serie=9 And PedidoNr=@p0", gerente)
                ApagaColaboradores(gerente, membro)
            End Try
        End Using
    End Sub
    Private Shared Function Altera(doc As String) As String
        ' The last digit goes up by one, wrapping at ten: "...35" → "...36", "...9" → "...0". This
        ' breaks the check digit, so the document becomes invalid.
        Return doc.Substring(0, doc.Length - 1) & ((CInt(doc.Substring(doc.Length - 1)) + 1) Mod 10).ToString
    End Function

    Private Shared Sub MudaPessoa(f As Form, pessoa As String)
        f.Controls("Pessoa").Text = pessoa
        Chama(f, "PosPessoa", f.Controls("Pessoa"))
    End Sub

    <Fact>
    Sub ColaboradorValidaCNPJCPFPelaPessoaERecusaDocumentoDeOutro()
        Using f = Abre(Of AGE.Colaborador)()
            Dim e = Endereco(), cnpj = Documento(12), cpf = Documento(9), nr As Object = Nothing
            Try
                ' Noticia is a private ErrorProvider. It is read through reflection so the error
                ' text set on the field can be checked.
                Dim noticia = CType(f.GetType.GetField("Noticia", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), ErrorProvider)
                Assert.False(Digita(f, "CNPJCPF", Altera(cnpj)))
                Assert.Equal("CNPJ " & f.Controls("CNPJCPF").Text & ", inválido.", noticia.GetError(f.Controls("CNPJCPF")))
                MudaPessoa(f, "Física")
                Assert.False(Digita(f, "CNPJCPF", Altera(cpf)))
                Assert.True(Digita(f, "CNPJCPF", cpf))
                MudaPessoa(f, "Estrangeira")
                ' A foreign document is accepted with no check.
                Assert.True(Digita(f, "CNPJCPF", "AB-123"))
                MudaPessoa(f, "Jurídica")
                ' Both passes use the same CNPJ. The first saves it, and the second is refused
                ' with the first collaborator's number.
                For Each nome In {"Primeira", "Segunda"}
                    Assert.True(Digita(f, "CNPJCPF", cnpj))
                    f.Controls("Colaborador").Text = Unico(nome)
                    Assert.True(Digita(f, "CEPC", e.CEP))
                    f.Controls.Find("Numeroc", True).First.Text = "1"
                    f.Controls.Find("LimiteCredito", True).First.Text = "1"
                    Marca(f, "EhEquipe") : Marca(f, "vender")
                    Dim msgs = GravaForm(f)
                    If nr Is Nothing Then
                        nr = Consulta("Select ColaboradorNr From Colaborador Where CNPJCPF=@p0", cnpj)
                        Assert.NotNull(nr)
                    Else
                        Assert.Equal({"CNPJ/CPF e IE/RG pertence ao Colaborador nº " & nr.ToString}, msgs)
                    End If
                Next
                ' Only one collaborator holds the CNPJ after the refusal.
                Assert.Equal(1, CInt(Consulta("Select Count(*) From Colaborador Where CNPJCPF=@p0", cnpj)))
            Finally
                ApagaColaboradores(nr)
                ApagaEndereco(e)
            End Try
        End Using
    End Sub
    ''' <summary>Fills the address fields as the user does, from the country down; the save's messages.</summary>
    Private Shared Function GravaEndereco(f As Form, uf As String, cep As String, endereco As String) As List(Of String)
        ' Each field is entered through its Get from the country down, because each one depends on
        ' the one above it.
        Assert.True(Digita(f, "Pais", "Brasil"))
        Assert.True(Digita(f, "CEP", cep))
        Assert.True(Digita(f, "UF", uf))
        Assert.True(Digita(f, "Municipio", "Cidade"))
        f.Controls("Logradouro").Text = "Rua"
        Assert.True(Digita(f, "Endereco", endereco))
        f.Controls("Altura").Text = "1 a 99"
        f.Controls("Bairro").Text = "Centro"
        Return GravaForm(f)
    End Function

    <Fact>
    Sub EnderecoGravaEditaPeloCEPEExcluiLivre()
        Using f = Abre(Of AGE.Endereco)()
            ' The state is "Q" plus a capital letter. cepA has eight digits (10000000 to
            ' 99999998), and cepB = cepA + 1 still fits in eight.
            Dim uf = "Q" & Chr(65 + New Random().Next(26)), cepA = New Random().Next(10000000, 99999999).ToString, cepB = (CLng(cepA) + 1).ToString
            ' A state left under the same letter by an earlier run is removed before the test
            ' inserts it.
            Consulta("Delete From UFS Where Pais='Brasil' And UF=@p0; Insert Into UFS (Pais, UF, Descricao) Values ('Brasil', @p0, 'Teste')", uf)
            Dim mun = Consulta("Insert Into Municipio (Pais, UF, Municipio, MunIBGE) Values ('Brasil', @p0, 'Cidade', 9999999); Select SCOPE_IDENTITY()", uf)
            Dim colab As Object = Nothing
            Try
                Assert.True(Digita(f, "Pais", "Brasil"))
                ' "Q?" is not a state of Brasil, so it is refused.
                Assert.False(Digita(f, "UF", "Q?"))
                Assert.Empty(GravaEndereco(f, uf, cepA, "das Flores"))
                Assert.Empty(GravaEndereco(f, uf, cepB, "dos Lírios"))
                ' The CEP is stored as a number, so the lookup passes it as an integer.
                Dim codA = Consulta("Select CodLog From Endereco Where CEP=@p0", CInt(cepA))
                Assert.Equal("das Flores", Consulta("Select Endereco From Endereco Where CodLog=@p0", codA))

                Assert.True(Digita(f, "Pais", "Brasil"))
                Assert.True(Digita(f, "CEP", cepA))
                ' Entering a saved CEP loads its CodLog, municipality and street.
                Assert.Equal({codA.ToString, "Cidade", "das Flores"}, {f.Controls("CodLog").Text, f.Controls("Municipio").Text, f.Controls("Endereco").Text})
                f.Controls("Bairro").Text = "Jardim"
                Assert.Empty(GravaForm(f))
                Assert.Equal("Jardim", Consulta("Select Bairro From Endereco Where CodLog=@p0", codA))

                Assert.True(Digita(f, "Pais", "Brasil"))
                Assert.True(Digita(f, "CEP", cepA))
                Using ec = PopUp(f, "EditaEndereco")
                    ec.Controls("NewValue").Text = "dos Lírios"
                    Dim codB = Consulta("Select CodLog From Endereco Where CEP=@p0", CInt(cepB))
                    ' A street name held by another address is refused, and the message names that
                    ' address's CodLog.
                    Assert.Equal({$"Já existe Endereco este nome.({codB})"}, Mensagens(Sub() Chama(f, "EditEndereco", ec.Controls("dkConfirma"))))
                    ec.Controls("NewValue").Text = "das Rosas"
                    Assert.Equal({"Endereco editado com sucesso."}, Mensagens(Sub() Chama(f, "EditEndereco", ec.Controls("dkConfirma"))))
                End Using
                Assert.Equal("das Rosas", Consulta("Select Endereco From Endereco Where CodLog=@p0", codA))
                Using ec = PopUp(f, "EditaCEP")
                    ec.Controls("NewValue").Text = cepB
                    ' A CEP held by another address is refused, and the message shows that
                    ' address's street and range.
                    Assert.Equal({"CEP pertence ao Endereço abaixo." & vbCr & "Rua dos Lírios - Altura 1 a 99."}, Mensagens(Sub() Chama(f, "EditCEP", ec.Controls("dkConfirma"))))
                    ' cepA - 1 is free, so the change is accepted.
                    ec.Controls("NewValue").Text = (CLng(cepA) - 1).ToString
                    Assert.Equal({"CEP editado com sucesso."}, Mensagens(Sub() Chama(f, "EditCEP", ec.Controls("dkConfirma"))))
                End Using
                Assert.Equal(CInt(cepA) - 1, CInt(Consulta("Select CEP From Endereco Where CodLog=@p0", codA)))

                ' A collaborator whose commercial address is codA is the use that blocks the
                ' delete.
                colab = Consulta("Insert Into Colaborador (Colaborador, Pessoa, CodLogc) Values ('Vizinho', 'Física', @p0); Select SCOPE_IDENTITY()", codA)
                Assert.True(Digita(f, "Pais", "Brasil"))
                Assert.True(Digita(f, "CEP", (CLng(cepA) - 1).ToString))
                Assert.Equal({"Deseja realmente excluir o Endereço?", $"Colaborador Vizinho-{colab}, possuí este Endereco como Comercial"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                Consulta("Delete From Colaborador Where ColaboradorNr=@p0", colab)
                Assert.Equal({"Deseja realmente excluir o Endereço?"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                Assert.Null(Consulta("Select CodLog From Endereco Where CodLog=@p0", codA))
            Finally
                If colab IsNot Nothing Then Consulta("Delete From Colaborador Where ColaboradorNr=@p0", colab)
                ' Cleanup goes through the municipality number and the state letter, in
                ' child-to-parent order.
                Consulta("Delete From Endereco Where MunicipioNr=@p0; Delete From Municipio Where MunicipioNr=@p0; Delete From UFS Where Pais='Brasil' And UF=@p1", mun, uf)
            End Try
        End Using
    End Sub
    <Fact>
    Sub ProdColaboradorGravaEditaEExcluiOCodigoDoParceiro()
        Using f = Abre(Of AGE.ProdColaborador)()
            Dim nome = Unico("Cliente"), codigo = Unico("P")
            Dim colab = Consulta("Insert Into Colaborador (Colaborador, Pessoa) Values (@p0, 'Física'); Select SCOPE_IDENTITY()", nome)
            Dim prod = Consulta("Insert Into Produto (Codigo, Produto) Values (@p0, @p0); Select SCOPE_IDENTITY()", codigo)
            Try
                ' Ctrl+C in the empty field copies nothing, and the screen goes on.
                Tecla(f.Controls("ColaboradorNr"), Keys.Control Or Keys.C)
                Assert.True(Digita(f, "ColaboradorNr", colab.ToString))
                Assert.Equal(nome, f.Controls("Colaborador").Text)
                ' An unknown product code is refused.
                Assert.False(Digita(f, "Codigo", codigo & "?"))
                Assert.True(Digita(f, "Codigo", codigo))
                ' An empty partner code is refused.
                Assert.Equal({"Necessário informar."}, Grava(f, "CodigoE", ""))
                Assert.Empty(Grava(f, "CodigoE", "X-1"))
                Assert.Equal("X-1", Consulta("Select CodigoE From ProdColaborador Where ColaboradorNr=@p0 And ProdutoNr=@p1", colab, prod))
                Assert.NotNull(Linha(f, "Codigo", codigo))
                ' After the double click the save edits the same row, so the grid still shows one
                ' row.
                Chama(f, "DG_DblClick", Linha(f, "Codigo", codigo))
                Assert.Empty(Grava(f, "CodigoE", "X-2"))
                Assert.Equal("X-2", Consulta("Select CodigoE From ProdColaborador Where ColaboradorNr=@p0 And ProdutoNr=@p1", colab, prod))
                Assert.Equal(1, CType(f.Controls("dgdados"), DataGridView).Rows.Count)
                Assert.Equal({"Confirma exclusão do(s) código(s)?"}, Exclui(f, Linha(f, "Codigo", codigo)))
                Assert.Null(Consulta("Select CodigoE From ProdColaborador Where ColaboradorNr=@p0", colab))
                Assert.Null(Linha(f, "Codigo", codigo))
            Finally
                Consulta("Delete From ProdColaborador Where ColaboradorNr=@p0; Delete From Colaborador Where ColaboradorNr=@p0; Delete From Produto Where ProdutoNr=@p1", colab, prod)
            End Try
        End Using
    End Sub

    ''' <summary>Types the value in an old-style screen's field and leaves it: its get runs (True when accepted).</summary>
    Private Shared Function Valida(f As Form, campo As String, valor As String) As Boolean
        ' ValidControl signals a refusal through the CancelEventArgs, so the function returns True
        ' when Cancel is left unset.
        Dim c = f.Controls(campo), e As New ComponentModel.CancelEventArgs
        AGE.AGEDeclares.Mula.key = Keys.Enter
        f.ActiveControl = c
        c.Tag = ""
        c.Text = valor
        Chama(f, "ValidControl", c, e)
        Return Not e.Cancel
    End Function

    <Fact>
    Sub VeiculoGravaCarregaPelaPlacaEditaERecusaExcluirEmUso()
        Using f = Abre(Of AGE.Veiculo)()
            ' The plate is seven uppercase hex characters, unique to the run.
            Dim nome = Unico("Transp"), placa = Guid.NewGuid.ToString("N").Substring(0, 7).ToUpper
            Dim colab = Consulta("Insert Into Colaborador (Colaborador, Pessoa) Values (@p0, 'Jurídica'); Select SCOPE_IDENTITY()", nome)
            Try
                ' An unknown collaborator number is refused.
                Assert.False(Valida(f, "ColaboradorNr", "999999999"))
                Assert.True(Valida(f, "ColaboradorNr", colab.ToString))
                Assert.Equal(nome, f.Controls("Colaborador").Text)
                ' The second plate is the first plus "2", so one carrier gets two vehicles.
                For Each v In {placa, placa & "2"}
                    Assert.True(Valida(f, "ChapaVeiculo", v))
                    Dim dados = {"UF", "SP", "Renavam", "12345678901", "TpRod", "02", "TpCar", "02", "Tara", "5000", "CapKG", "12000"}
                    For i = 0 To dados.Length - 1 Step 2
                        f.Controls(dados(i)).Text = dados(i + 1)
                    Next
                    Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                    ' After a save the collaborator stays and the plate clears, ready for the next
                    ' vehicle of the same carrier.
                    Assert.Equal(colab.ToString, f.Controls("ColaboradorNr").Text)
                    Assert.Equal("", f.Controls("ChapaVeiculo").Text)
                Next
                Assert.Equal(2, CInt(Consulta("Select Count(*) From Veiculos Where ColaboradorNr=@p0", colab)))
                ' Saving with no plate names the missing field.
                Assert.Equal({"Necessário informar.: Placa"}, Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.True(Valida(f, "ChapaVeiculo", placa))
                ' Re-entering a saved plate loads its data.
                Assert.Equal("12345678901", f.Controls("Renavam").Text)
                f.Controls("Tara").Text = "5500"
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal(5500, CInt(Consulta("Select Tara From Veiculos Where ColaboradorNr=@p0 And ChapaVeiculo=@p1", colab, placa)))
                Assert.True(Valida(f, "ChapaVeiculo", placa))
                Consulta("Insert Into PedidoVenda (Serie, PedidoNr, PVendaNr, MovimentoNr, ColaboradorNr, ChapaVeiculo) Values (8, -1, 1, 1, @p0, @p1)", colab, placa)
                ' "8--1" is series 8 followed by order number -1.
                Assert.Equal({"Deseja realmente excluir o Veículo?", "Pedido de Venda 8--1, possue esta Transportadora/Placa"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                Consulta("Delete From PedidoVenda Where Serie=8 And PedidoNr=-1")
                Assert.Equal({"Deseja realmente excluir o Veículo?"}, Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                ' Only the vehicle with an order-free plate was deleted, so one remains.
                Assert.Equal(1, CInt(Consulta("Select Count(*) From Veiculos Where ColaboradorNr=@p0", colab)))
            Finally
                Consulta("Delete From PedidoVenda Where Serie=8 And PedidoNr=-1; Delete From Veiculos Where ColaboradorNr=@p0; Delete From Colaborador Where ColaboradorNr=@p0", colab)
            End Try
        End Using
    End Sub

    <Fact>
    Sub RotaMontaReordenaGravaECarregaORoteiro()
        Using f = Abre(Of AGE.q)()
            Dim pais = Unico("Pais"), nome = Unico("Rota")
            Dim tv = CType(f.Controls("tvEstru"), TreeView), mun = f.Controls("Municipio")
            ' These are the node texts under tv.Nodes(0).Nodes(0).
            Dim cidades = Function() tv.Nodes(0).Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray
            ' Rows are read back as "Nivel=Descricao" pairs in Contador order, joined with "|".
            Dim roteiro = Function()
                              Dim dt As New DataTable
                              Using da As New SqlClient.SqlDataAdapter("Select Nivel, Descricao From Roteiros R Inner Join Rotas T On T.RotaNr=R.RotaNr Where T.Rota=@p0 Order By Contador", ETL.Global.SQLConnect)
                                  da.SelectCommand.Parameters.AddWithValue("@p0", nome)
                                  da.Fill(dt)
                              End Using
                              Return String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "=" & r(1)))
                          End Function
            ' Only Alfa and Beta exist under the country. Gama is typed below but has no row.
            Consulta("Insert Into UFS (Pais, UF, Descricao) Values (@p0, 'SP', 'São Paulo'); Insert Into Municipio (Pais, UF, Municipio) Values (@p0, 'SP', 'Alfa'), (@p0, 'SP', 'Beta')", pais)
            Try
                Assert.True(Valida(f, "Rota", nome))
                Assert.True(Valida(f, "Pais", pais))
                Assert.True(Valida(f, "UF", "SP"))
                ' The state entered again is found under its country, not added twice.
                Assert.True(Valida(f, "UF", "SP"))
                Assert.Equal(1, tv.Nodes(0).Nodes.Count)
                tv.SelectedNode = tv.Nodes(0).Nodes(0)
                For Each m In {"Alfa", "Beta", "Gama"}
                    AGE.AGEDeclares.Mula.key = Keys.Enter
                    f.ActiveControl = mun
                    mun.Text = m
                    Assert.Empty(Mensagens(Sub() Chama(f, "CheckF9")))
                Next
                ' Gama, with no row, was not added.
                Assert.Equal({"Alfa", "Beta"}, cidades())
                tv.SelectedNode = tv.Nodes(0).Nodes(0).Nodes(1)
                ' Two presses with the second node selected leave Beta first.
                Chama(f, "cmdUp_Click", Nothing, EventArgs.Empty)
                Chama(f, "cmdUp_Click", Nothing, EventArgs.Empty)
                Assert.Equal({"Beta", "Alfa"}, cidades())
                ' Saving without PontoPartida names that field.
                Assert.Equal({"Necessário informar.: Ponto de partida"}, Mensagens(Sub() Chama(f, "UPDateForm")))
                f.Controls("PontoPartida").Text = "Base"
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                ' Nivel holds the node's position path, e.g. "0,0,1" for the second city under the
                ' first state of the first country.
                Assert.Equal($"0={pais}|0,0=SP|0,0,0=Beta|0,0,1=Alfa", roteiro())
                ' After the save the tree is empty until the record is entered again.
                Assert.Equal(0, tv.Nodes.Count)
                Assert.True(Valida(f, "Rota", nome))
                Assert.Equal("Base", f.Controls("PontoPartida").Text)
                Assert.Equal({"Beta", "Alfa"}, cidades())
                tv.SelectedNode = tv.Nodes(0).Nodes(0).Nodes(1)
                Chama(f, "cmdUp_Click", Nothing, EventArgs.Empty)
                tv.SelectedNode = tv.Nodes(0).Nodes(0).Nodes(1)
                ' The Delete key goes straight to the tree's KeyDown handler on the second city.
                Chama(f, "tvEstru_KeyDown", tv, New KeyEventArgs(Keys.Delete))
                Assert.Empty(Mensagens(Sub() Chama(f, "UPDateForm")))
                Assert.Equal($"0={pais}|0,0=SP|0,0,0=Alfa", roteiro())
            Finally
                ' Roteiros go before Rotas, and Municipio before UFS, each found through the run's
                ' unique names.
                Consulta("Delete From Roteiros Where RotaNr In (Select RotaNr From Rotas Where Rota=@p1); Delete From Rotas Where Rota=@p1; Delete From Municipio Where Pais=@p0; Delete From UFS Where Pais=@p0", pais, nome)
            End Try
        End Using
    End Sub
End Class
