''' <summary>
''' The integrations through the screens' own handlers: the Correios CEP and IBGE look-ups of the
''' address screen, the GTIN check of the product screen, the API apps, the Mercos sync and the
''' deletion syncs, the exchange query, e-mail, Excel export and printing, against the stand-ins of
''' stubs/services.
''' </summary>
Public Class IntegracoesTests
    Private Shared Function Abre(Of T As {Form, New})() As T
        Assert.True(Login("admin", "admin"))
        Dim f As New T
        f.Show(MainWindow())
        Assert.False(f.IsDisposed)
        Return f
    End Function

    Private Shared Function Unico(prefixo As String) As String
        Return prefixo & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Types the value and leaves the field as the user does: its Get or callfunction runs.</summary>
    Private Shared Function Digita(f As Form, campo As String, valor As String) As Boolean
        Dim c = f.Controls.Find(campo, True).First
        c.Text = valor
        Return OForm.Funcs.VDActiveControl(c)
    End Function

    ''' <summary>Keeps the window's messages going until pronto holds (work the code left running after an Await).</summary>
    Private Shared Sub Espera(pronto As Func(Of Boolean))
        Dim limite = Now.AddSeconds(30)
        While Not pronto() And Now < limite
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>A UF and municipality of the stand-ins' data, inserted when the database lacks them; gives back a clean-up.</summary>
    Private Shared Function Municipio(uf As String, nome As String) As Action
        Assert.True(Login("admin", "admin"))
        Dim novaUF = Consulta("Select Count(*) From UFS Where Pais='Brasil' And UF=@p0", uf) = 0
        If novaUF Then Consulta("Insert Into UFS (Pais, UF, Descricao) Values ('Brasil', @p0, @p0)", uf)
        Dim mun = Consulta("Select MunicipioNr From Municipio Where Pais='Brasil' And UF=@p0 And Municipio=@p1", uf, nome)
        Dim novo = mun Is Nothing
        If novo Then mun = Consulta("Insert Into Municipio (Pais, UF, Municipio) Values ('Brasil', @p0, @p1); Select SCOPE_IDENTITY()", uf, nome)
        Return Sub()
                   Consulta("Delete From Endereco Where MunicipioNr=@p0", mun)
                   If novo Then Consulta("Delete From Municipio Where MunicipioNr=@p0", mun)
                   If novaUF Then Consulta("Delete From UFS Where Pais='Brasil' And UF=@p0", uf)
               End Sub
    End Function

    <Fact>
    Sub EnderecoPreencheDoCEPDosCorreiosERecusaCEPDesconhecido()
        Dim limpa = Municipio("SC", "Florianópolis")
        Try
            Using f = Abre(Of AGE.Endereco)()
                Assert.True(Digita(f, "Pais", "Brasil"))
                Assert.True(Digita(f, "CEP", "88010001"))
                Assert.Empty(Mensagens(Sub() Chama(f, "GetCEPCorreio", f.Controls("CEPCorreio"))))
                Assert.Equal({"SC", "Florianópolis", "Rua", "Felipe Schmidt", "Centro", "- até 357/358"},
                             {"UF", "Municipio", "Logradouro", "Endereco", "Bairro", "Altura"}.Select(Function(c) f.Controls(c).Text))
                Assert.False(f.Controls("CEPCorreio").Enabled)

                Chama(f, "CancelInput", True)
                Assert.True(Digita(f, "Pais", "Brasil"))
                Assert.True(Digita(f, "CEP", "88010999"))
                Assert.Equal({"Não foi possível localizar CEP."}, Mensagens(Sub() Chama(f, "GetCEPCorreio", f.Controls("CEPCorreio"))))
                Assert.Equal("", f.Controls("CEP").Text)
            End Using
        Finally
            limpa()
        End Try
    End Sub

    <Fact>
    Sub EnderecoBaixaOsMunicipiosDaUFDoIBGE()
        Dim limpa = Municipio("PR", "Curitiba")
        Dim antes = Consulta("Select Count(*) From Municipio Where Pais='Brasil' And UF='PR'")
        Try
            Using f = Abre(Of AGE.Endereco)()
                Assert.True(Digita(f, "Pais", "Brasil"))
                Assert.True(Digita(f, "UF", "PR"))
                Dim vistas = Mensagens(Sub()
                                           Chama(f, "DownIBGEMunicipios", f.Controls("DownMunicipio"))
                                           Espera(Function() Application.OpenForms.Cast(Of Form).Any(Function(x) x.GetType.Name = "MessageBoxForm"))
                                       End Sub)
                Assert.Equal({"Atualizado(s) 2, municípios."}, vistas)
            End Using
            Assert.Equal(4106902, CInt(Consulta("Select MunIBGE From Municipio Where Pais='Brasil' And UF='PR' And Municipio='Curitiba'")))
            Assert.Equal(4113700, CInt(Consulta("Select MunIBGE From Municipio Where Pais='Brasil' And UF='PR' And Municipio='Londrina'")))
            Assert.Equal(antes + 1, CInt(Consulta("Select Count(*) From Municipio Where Pais='Brasil' And UF='PR'")))
        Finally
            Consulta("Delete From Municipio Where Pais='Brasil' And UF='PR' And Municipio='Londrina'")
            limpa()
        End Try
    End Sub
End Class
