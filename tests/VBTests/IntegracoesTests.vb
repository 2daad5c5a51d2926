''' <summary>
''' The integrations through the screens' own handlers: the Correios CEP and IBGE look-ups of the
''' address screen, the GTIN check of the product screen, the API apps, the Mercos sync and the
''' deletion syncs, the exchange query, e-mail, Excel export and printing, against the stand-ins of
''' stubs/services.
''' </summary>
Public Class IntegracoesTests
    ''' <summary>
    ''' Logs in as admin before creating the screen. Then it shows the screen owned by the main
    ''' window. The IsDisposed check fails the test if the screen closed itself while loading, for
    ''' example on a refused permission, instead of handing back a dead form.
    ''' </summary>
    Private Shared Function Abre(Of T As {Form, New})() As T
        Assert.True(Login("admin", "admin"))
        Dim f As New T
        f.Show(MainWindow())
        Assert.False(f.IsDisposed)
        Return f
    End Function

    ''' <summary>
    ''' The "N" format has no hyphens, so the first 8 characters are hex digits. For example,
    ''' Unico("ME") gives "ME" plus 8 hex digits. Rows and records named this way don't collide with
    ''' other runs or with leftovers of a failed one.
    ''' </summary>
    Private Shared Function Unico(prefixo As String) As String
        Return prefixo & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Keeps the window's messages going until pronto holds (work the code left running after an Await).</summary>
    Private Shared Sub Espera(pronto As Func(Of Boolean))
        ' The 30-second limit keeps a condition that never holds from hanging the run. The loop
        ' simply ends, and the caller's next asserts report the failure.
        Dim limite = Now.AddSeconds(30)
        ' Each pass pumps the window's messages, so continuations posted back to the UI thread
        ' after an Await can run. The short sleep keeps the loop from spinning a core while it
        ' waits.
        While Not pronto() And Now < limite
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>As Mensagens, also answering the boxes a task shows on its own thread while the window's thread waits for it.</summary>
    Private Shared Function MensagensDeTarefa(acao As Action) As List(Of String)
        ' Vistas collects the box texts in the order they were answered. Caixas remembers the
        ' boxes already seen, so a box still open on the next timer tick is not answered twice.
        ' Both are locked because the timer runs on pool threads, alongside the BeginInvoke
        ' callbacks.
        Dim vistas As New List(Of String), caixas As New HashSet(Of Form)
        ' These flags reach the private instance field in which the message box form keeps its
        ' text.
        Dim campo = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' The timer first fires after 100 ms, then every 100 ms. Each tick scans
        ' Application.OpenForms for message box forms. The list is snapshotted with ToList because
        ' boxes open and close while it is being read.
        Using t As New Threading.Timer(Sub()
                                           For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType.Name = "MessageBoxForm").ToList()
                                               SyncLock caixas
                                                   ' HashSet.Add returns False for a box already
                                                   ' handled, so the loop moves on to the next form.
                                                   If Not caixas.Add(f) Then Continue For
                                               End SyncLock
                                               ' The box belongs to the thread that showed it, so
                                               ' its text is read and its DialogResult set through
                                               ' BeginInvoke on that thread. Setting DialogResult
                                               ' closes the modal box and lets the task continue.
                                               f.BeginInvoke(New Action(Sub()
                                                                            SyncLock vistas : vistas.Add(f.GetType.GetField("msgbox_text", campo).GetValue(f)) : End SyncLock
                                                                            f.DialogResult = DialogResult.OK
                                                                        End Sub))
                                           Next
                                       End Sub, Nothing, 100, 100)
            ' The action runs on the calling thread while the timer answers boxes in the
            ' background. Leaving the Using disposes the timer, so a box that appears after the
            ' action returns is not answered.
            acao()
        End Using
        Return vistas
    End Function

    ''' <summary>A UF and municipality of the stand-ins' data, inserted when the database lacks them; gives back a clean-up.</summary>
    Private Shared Function Municipio(uf As String, nome As String) As Action
        ' Each row is inserted only when it is absent, and the function remembers which ones it
        ' created. The clean-up removes only those, so UFs and municipalities that were already in
        ' the database survive the test.
        Assert.True(Login("admin", "admin"))
        Dim novaUF = Consulta("Select Count(*) From UFS Where Pais='Brasil' And UF=@p0", uf) = 0
        If novaUF Then Consulta("Insert Into UFS (Pais, UF, Descricao) Values ('Brasil', @p0, @p0)", uf)
        ' A missing municipality comes back as Nothing, which is what marks it as new.
        Dim mun = Consulta("Select MunicipioNr From Municipio Where Pais='Brasil' And UF=@p0 And Municipio=@p1", uf, nome)
        Dim novo = mun Is Nothing
        ' SCOPE_IDENTITY in the same batch returns the key of the row just inserted. The clean-up
        ' then deletes by that key.
        If novo Then mun = Consulta("Insert Into Municipio (Pais, UF, Municipio) Values ('Brasil', @p0, @p1); Select SCOPE_IDENTITY()", uf, nome)
        ' Endereco rows on the municipality are deleted first, even when the municipality already
        ' existed, because the address screen may have saved one during the test. The municipality
        ' and UF are removed afterwards, and only when this call added them.
        Return Sub()
                   Consulta("Delete From Endereco Where MunicipioNr=@p0", mun)
                   If novo Then Consulta("Delete From Municipio Where MunicipioNr=@p0", mun)
                   If novaUF Then Consulta("Delete From UFS Where Pais='Brasil' And UF=@p0", uf)
               End Sub
    End Function

    ''' <summary>Types the CEP and clicks Correios (the button's own click) with the cursor still in the CEP, as the user does; the messages shown.</summary>
    Private Shared Function Correios(f As Form, cep As String) As List(Of String)
        ' The CEP gets the focus before its text is set. The click handler then finds the CEP as
        ' the active field, as after a user's typing.
        f.Controls("CEP").Focus()
        f.Controls("CEP").Text = cep
        Return Mensagens(Sub()
                             ' Chama raises the button's protected OnClick, the same path a real
                             ' click takes. DoEvents lets work posted by the handler finish before
                             ' Mensagens stops collecting.
                             Chama(f.Controls("CEPCorreio"), "OnClick", EventArgs.Empty)
                             Application.DoEvents()
                         End Sub)
    End Function

    <Fact>
    Sub EnderecoPreencheDoCEPDosCorreiosERecusaCEPDesconhecido()
        ' Both municipalities the two CEPs resolve to must exist for the screen to fill UF and
        ' Municipio. Each clean-up runs in Finally even when an assertion fails.
        Dim limpa = {Municipio("SC", "Florianópolis"), Municipio("SP", "São Paulo")}
        Try
            Using f = Abre(Of AGE.Endereco)()
                ' Each tuple pairs a CEP with the expected texts of UF, Municipio, Logradouro,
                ' Endereco, Bairro and Altura, in that order.
                For Each e In {("88010001", {"SC", "Florianópolis", "Rua", "Felipe Schmidt", "Centro", "- até 357/358"}),
                               ("01310100", {"SP", "São Paulo", "Avenida", "Paulista", "Bela Vista", "- de 612 a 1510 - lado par"})}
                    ' CancelInput clears the screen before each CEP, so the second look-up doesn't
                    ' start from the first one's filled fields.
                    Chama(f, "CancelInput", True)
                    Assert.True(Digita(f, "Pais", "Brasil"))
                    ' A successful look-up shows no message at all. Any box shown here fails the
                    ' test.
                    Assert.Empty(Correios(f, e.Item1))
                    Assert.Equal(e.Item2, {"UF", "Municipio", "Logradouro", "Endereco", "Bairro", "Altura"}.Select(Function(c) f.Controls(c).Text))
                    ' After the fields are filled, the Correios button is disabled.
                    Assert.False(f.Controls("CEPCorreio").Enabled)
                Next

                Chama(f, "CancelInput", True)
                Assert.True(Digita(f, "Pais", "Brasil"))
                ' An unknown CEP shows exactly this one message, and the next line checks that the
                ' CEP field is emptied.
                Assert.Equal({"Não foi possível localizar CEP."}, Correios(f, "88010999"))
                Assert.Equal("", f.Controls("CEP").Text)
            End Using
        Finally
            For Each l In limpa : l() : Next
        End Try
    End Sub

    <Fact>
    Sub EnderecoBaixaOsMunicipiosDaUFDoIBGE()
        ' Curitiba is ensured beforehand and Londrina is not, so the download must update one
        ' existing row and add one new one. The count taken here checks that difference at the
        ' end.
        Dim limpa = Municipio("PR", "Curitiba")
        Dim antes = Consulta("Select Count(*) From Municipio Where Pais='Brasil' And UF='PR'")
        Try
            Using f = Abre(Of AGE.Endereco)()
                Assert.True(Digita(f, "Pais", "Brasil"))
                Assert.True(Digita(f, "UF", "PR"))
                Dim vistas = Mensagens(Sub()
                                           ' The download carries on after an Await. Espera
                                           ' therefore pumps messages until its result box is
                                           ' open, and only then does Mensagens stop collecting.
                                           Chama(f, "DownIBGEMunicipios", f.Controls("DownMunicipio"))
                                           Espera(Function() Application.OpenForms.Cast(Of Form).Any(Function(x) x.GetType.Name = "MessageBoxForm"))
                                       End Sub)
                ' The count reported is 2, for the municipality updated and the one added.
                Assert.Equal({"Atualizado(s) 2, municípios."}, vistas)
            End Using
            ' The IBGE code of each city is written into MunIBGE, both on the pre-existing row and
            ' on the new one.
            Assert.Equal(4106902, CInt(Consulta("Select MunIBGE From Municipio Where Pais='Brasil' And UF='PR' And Municipio='Curitiba'")))
            Assert.Equal(4113700, CInt(Consulta("Select MunIBGE From Municipio Where Pais='Brasil' And UF='PR' And Municipio='Londrina'")))
            ' Only one row more than before: Curitiba was updated in place rather than inserted
            ' again.
            Assert.Equal(antes + 1, CInt(Consulta("Select Count(*) From Municipio Where Pais='Brasil' And UF='PR'")))
        Finally
            ' Londrina is deleted by name because the download created it. Limpa then removes only
            ' what Municipio added.
            Consulta("Delete From Municipio Where Pais='Brasil' And UF='PR' And Municipio='Londrina'")
            limpa()
        End Try
    End Sub

    ''' <summary>A PFX (PIN 1234) for the company certificate the GTIN query asks for.</summary>
    Private Const Certificado As String = "MIIGEQIBAzCCBdcGCSqGSIb3DQEHAaCCBcgEggXEMIIFwDCCAr8GCSqGSIb3DQEHBqCCArAwggKsAgEAMIICpQYJKoZIhvcNAQcBMBwGCiqGSIb3DQEMAQMwDgQIO6RPIOqBZUgCAggAgIICeFszYuFeJhFrhu9bFhNjn47MVTvpDFhLv69mgqNhHwO4+jELW6EmsNDzrWeVNs/OFEyqQf5gI9G//cDVNph4TvSSmUYT8nBo1yag/53J5sbMBbqJaeIk59334sIRpLmyatjDOdCZLGwn+1uAdnGj/hL676S3TsJny1oW8mwvcKwY+TJxjBc6OIF97WjsyaZ3ePdWPRbWfkuENJNQHP1+p5+9GawreTOYN6Y0vvHoVzObzSI+HYyg8oY9GOobDg0oPVHeXRrm6R1kf+yTpkPV4CrvDdtpIktVATHlVJb44AGGIWpRS+v+ETr03Ilamn3WaklYMRiOCCF+5mnif3Iq2Pm9o/9QAX6dIjo7PD2DDRX6B/6lNQcOlS2yk3NDocRguEToEm6PhtR3Cd5yDmNQmUaCxuNlDlmksEbD409NhuZ7+WcTpa/L2AuDgH0rHBA2xy5kv3t3lEQQkejs2prawLcv7MWYUVd4dl/LsvhD6AeQobtcVGrCE2WrSqMVBFjk+yFFg+jcpgiJMy4pM5vy3S+v+g66j3tVv3Kp2VIHADikPV+SU5GxvY1wFRpkt32eSgwb0F6oRs8XxCsC2jSB2JVeZhyPycnr8FQOvb1mlQDQ24nh1yObGlfekTNQjGjy569qgRGMybbAWSMpL6XtGLXeMf6CYIB5iapwGdbQeuuCkzEeUm3Mu6luZ04Ra630eiJoWn3CIPNJAKdeREh8s5mrRpqMJQSmec/pGhBd1UQUoiMS8N4PlA2ztEo9hbobEsOnD0R0dlj9xp2KMtPqIQz7o1AbuzGi+uG9Qc8p0ekCqOFZH6JvVzd4a+3prwXUzUWTdTapRFYqMIIC+QYJKoZIhvcNAQcBoIIC6gSCAuYwggLiMIIC3gYLKoZIhvcNAQwKAQKgggKmMIICojAcBgoqhkiG9w0BDAEDMA4ECNuo0AhHQN8sAgIIAASCAoCzib0x2d7zk+pVhEBzJft+JWEl0ChBvyoBjJQ+7fjrt2GFlYnjDo0MgPLUSIpZEutgJ1TTmf8QJjH33Lk98DIDUO4d19UaUJuOI01IOxWOQJh9hFu8QaXhM0D61pNZi5fylQN+PevaiQR/PW4G970v1lcBvUTDaK6YZMhMRsojeMH6FiqB3CI9IKvhe532hvHR/E0aCiZe3sFMvHBzDlV23rRAsMRiNSJRCxe4Bg6HzXmL3CMOWxecNmGUajHKt0PHA4XVQ8rfSPhcOlg7KOyBtnZnc90oG6/W0G//nMpxXBWM/esjL7oJ1hP20AbyiGBWqv82Istw4teFtK4ZPOO2xKgvnf6is0PblQZ8tpRBs8Ehm+HGSU+nEf2k9qOeOcOnuKR9qDp1lEFQ+5LEewycnf5z9EaYneXeextCQGyXxeTTjUTlpy5fEAkumh/5A1t4Gv8w2AjDoFxRxLh+bIg8yAJcMICiIMXJxWcB1//Wa0QlFcZeyKsFnPd3/nrfdZGeayQLBsbkEgXEhKvxb4MjK95kGQAThQPnZyBiIuSwnXHEX97vBDUlxgNFUKU/AK52LYRSPOlD2tWWVgMX3sUUupRL9zcfjFtRw/sUmR3L23FhxU4m1OygZeS5K2drvL1jldw/iv3+/748XukJmr/aEikrgl8lwoltdtX9blzOTgOG+7LA4e68o8HbkCeFG4kgEeHXoBQUSigeolHjizvAo+O+58MPbl0BzqUEToQajwx29uJKffConCjRhsdqm9cNkDB9+CC1/BjgTvupGslI3MS0hy9Gnd0HpO2FbrIE5KRVvhsaWCBjN3DeqRsjs8nV28Lb8wEEP9R7F547U3V7MSUwIwYJKoZIhvcNAQkVMRYEFHERItKOq+NDDvHsl6o9RwzFjkxJMDEwITAJBgUrDgMCGgUABBSxpP3Bj/RGuEgqJTDXRO2wk89wFQQINjwd9r/huDQCAggA"

    <Fact>
    Sub ProdutoValidaGTINConhecidoERecusaDigitoErradoEDesconhecido()
        ' CallFunctions on the main window is set to "1" before Codpwds is called, just as
        ' AppMercos does before each of its calls.
        Assert.True(Login("admin", "admin"))
        MainWindow().Controls("CallFunctions").Text = "1"
        ' The GTIN query needs company 1's certificate and its PIN, stored in the form Codpwds
        ' produces. Finally sets both back to NULL.
        Consulta("Update PVenda Set CertDigital=@p0, NFePIN=@p1 Where PVendaNr=1", Convert.FromBase64String(Certificado), AGE.AUTIOSQL.Codpwds("1234"))
        Try
            Using f = Abre(Of AGE.Produto)()
                ' Valida types a barcode, runs ValidaGTIN with cmdGTIN as the sender, and returns
                ' the messages shown.
                Dim valida = Function(gtin As String) As List(Of String)
                                 f.Controls("CodigoBarra").Text = gtin
                                 Return Mensagens(Sub() Chama(f, "ValidaGTIN", f.Controls("cmdGTIN")))
                             End Function
                ' The name and NCM typed here are what the query result is compared with. The NCM
                ' typed differs from the one the result carries, so the message ends with the
                ' divergence warning.
                f.Controls("Produto").Text = "ACHOCOLATADO EM PO 400G"
                f.Controls("IPICodigo").Text = "18069090"
                Assert.Equal({"Resultado pesquisa base de dados CCG:" & vbCr & vbCr & "Produto: ACHOCOLATADO EM PO 400G" & vbCr & vbCr & "NCM: 18069000" & vbCr & vbCr &
                              vbCr & vbCr & "-NCM atual do produto diverge do registrado pelo dono da marca!"}, valida("7891000100103"))
                ' The same code with its last digit changed fails the check digit, and the refusal
                ' comes back as one message.
                Assert.Equal({"Rejeição: GTIN inválido (tamanho ou dígito verificador)"}, valida("7891000100104"))
                ' A code that passes the format check but isn't registered gets a different
                ' refusal text.
                Assert.Equal({"Rejeição: GTIN inexistente no Cadastro Centralizado de GTIN"}, valida("7891000100110"))
                ' Text that isn't a GTIN shows nothing, so the check is skipped rather than
                ' refused.
                Assert.Empty(valida("SEM GTIN"))
            End Using
        Finally
            Consulta("Update PVenda Set CertDigital=NULL, NFePIN=NULL Where PVendaNr=1")
        End Try
    End Sub

    Private Shared Function LinhaAPI(f As Form, aplicacao As String) As DataGridViewRow
        ' Returns the first grid row whose Aplicacao cell matches, or Nothing when there is none.
        ' The deletion step relies on that Nothing.
        Return CType(f.Controls("dgdados"), DataGridView).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells("Aplicacao").Value = aplicacao)
    End Function

    <Fact>
    Sub IntAPIGravaAAplicacaoComTokensCifradosEditaEExclui()
        Assert.True(Login("admin", "admin"))
        ' A transaction of its own, with a unique name, is created for the app to reference. Its
        ' key is kept so Finally can delete it after the WebAPI row.
        Dim transacao = Consulta("Insert Into IndPres (Transacao, IndPres) Values (@p0, 9); Select SCOPE_IDENTITY()", Unico("Venda externa "))
        Try
            Using f = Abre(Of AGE.IntAPI)()
                ' Digita returns True when the field accepts the value. Here that means company 1
                ' exists, and the next line checks that its name was filled in.
                Assert.True(Digita(f, "PVendaNr", "1"))
                Assert.Equal("Empresa Modelo Ltda", f.Controls("PVenda").Text)
                Assert.True(Digita(f, "Aplicacao", "Mercos"))
                f.Controls("URL").Text = "http://127.0.0.1/api/v1/"
                f.Controls("AToken").Text = "token-aplicacao"
                f.Controls("CToken").Text = "token-empresa"
                Assert.True(Digita(f, "TransacaoNr", transacao.ToString))
                ' InsertGrid, with GradeIns as the sender, saves the row. An empty message list
                ' means the row was accepted without a warning.
                Assert.Empty(Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns"))))
                ' The stored AToken differs from what was typed, so the token is saved ciphered,
                ' not as plain text.
                Assert.NotEqual("token-aplicacao", Consulta("Select AToken From WebAPI Where PVendaNr=1 And Aplicacao='Mercos'"))
                Assert.Equal(CInt(transacao), CInt(Consulta("Select TransacaoNr From WebAPI Where PVendaNr=1 And Aplicacao='Mercos'")))
                Assert.NotNull(LinhaAPI(f, "Mercos"))
                ' Aplicacao is cleared after the save, leaving the screen ready for the next
                ' entry.
                Assert.Equal("", f.Controls("Aplicacao").Text)

                ' A double-click on the row loads it back. The tokens show deciphered, in their
                ' typed form.
                Chama(f, "DG_DblClick", LinhaAPI(f, "Mercos"))
                Assert.Equal({"token-aplicacao", "token-empresa"}, {f.Controls("AToken").Text, f.Controls("CToken").Text})
                ' URL is made the active control before its text changes, as when a user edits
                ' that field.
                f.ActiveControl = f.Controls("URL")
                f.Controls("URL").Text = "http://127.0.0.1:1/api/v1/"
                ' Saving the same Aplicacao again updates its row. The next two lines check the
                ' new URL and that company 1 still has one row.
                Assert.Empty(Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns"))))
                Assert.Equal("http://127.0.0.1:1/api/v1/", Consulta("Select URL From WebAPI Where PVendaNr=1 And Aplicacao='Mercos'"))
                Assert.Equal(1, CInt(Consulta("Select Count(*) From WebAPI Where PVendaNr=1")))

                ' The app is picked again with its URL emptied. Saving is then refused with this
                ' single message.
                f.Controls("Aplicacao").Text = ""
                Assert.True(Digita(f, "Aplicacao", "Mercos"))
                f.Controls("URL").Text = ""
                Assert.Equal({"Necessário informar."}, Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns"))))

                ' The grid is made active so RemoveRow acts on its row. Mensagens answers the
                ' confirmation with Yes, so the deletion goes ahead.
                f.ActiveControl = f.Controls("dgdados")
                Assert.Equal({"Confirma exclusão da Aplicação Mercos?"}, Mensagens(Sub() Chama(f, "RemoveRow", LinhaAPI(f, "Mercos")), DialogResult.Yes))
                Assert.Equal(0, CInt(Consulta("Select Count(*) From WebAPI Where PVendaNr=1")))
                Assert.Null(LinhaAPI(f, "Mercos"))
            End Using
        Finally
            ' Deletes the WebAPI rows first, then the transaction they referenced.
            Consulta("Delete From WebAPI Where PVendaNr=1; Delete From IndPres Where TransacaoNr=@p0", transacao)
        End Try
    End Sub

    ''' <summary>The Mercos stand-in's records (stubs/services keeps them under AGE_DATA).</summary>
    Private Shared ReadOnly PastaMercos As String = Path.Combine(Environment.GetEnvironmentVariable("AGE_DATA"), "mercos")

    ''' <summary>The company's Mercos app (IntAPI's WebAPI row, tokens ciphered) pointed at the stand-in; gives back a clean-up.</summary>
    Private Shared Function AppMercos(Optional transacao As Object = Nothing, Optional integrado As String = Nothing) As Action
        Assert.True(Login("admin", "admin"))
        MainWindow().Controls("CallFunctions").Text = "1"
        ' CallFunctions is set to "1" again before each Codpwds call. Both tokens are then stored
        ' ciphered, as the screen saves them.
        Dim a = AGE.AUTIOSQL.Codpwds("app-teste")
        MainWindow().Controls("CallFunctions").Text = "1"
        Dim c = AGE.AUTIOSQL.Codpwds("empresa-teste")
        ' The existing Mercos row of company 1 is deleted first, so repeated calls replace it
        ' instead of adding a duplicate. Omitted arguments are stored as NULL through
        ' DBNull.Value.
        Consulta("Delete From WebAPI Where PVendaNr=1 And Aplicacao='Mercos'; Insert Into WebAPI (PVendaNr, Aplicacao, URL, AToken, CToken, TransacaoNr, Integrado) Values (1, 'Mercos', @p0, @p1, @p2, @p3, @p4)",
                 AGE.My.Settings.URLMercos, a, c, If(transacao, DBNull.Value), If(integrado, DBNull.Value))
        ' The clean-up deletes only company 1's Mercos row.
        Return Sub() Consulta("Delete From WebAPI Where PVendaNr=1 And Aplicacao='Mercos'")
    End Function

    ''' <summary>A record of the Mercos stand-in, as a seller's app or an earlier export left it there.</summary>
    Private Shared Function RegistroMercos(recurso As String, json As String) As String
        ' CreateDirectory does nothing when the folder already exists.
        Directory.CreateDirectory(Path.Combine(PastaMercos, recurso))
        ' Random.Next excludes its upper bound, so ids run from 100000 to 999998. A draw that
        ' matches an existing file overwrites that record.
        Dim id = New Random().Next(100000, 999999).ToString
        ' The @id token in the JSON is replaced by the same id used in the file name. The record's
        ' own id therefore matches the name it is read back by.
        File.WriteAllText(Path.Combine(PastaMercos, recurso, id & ".json"), json.Replace("@id", id))
        Return id
    End Function

    ''' <summary>
    ''' Parses the record stored as &lt;id&gt;.json in the resource's folder. It throws when that
    ''' file is missing.
    ''' </summary>
    Private Shared Function LeMercos(recurso As String, id As String) As Newtonsoft.Json.Linq.JObject
        Return Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(PastaMercos, recurso, id & ".json")))
    End Function

    <Fact>
    Sub ExclusaoSincronizaOPlanoNoMercosDaEmpresa()
        ' The app is set up and one payment plan record is written, not yet deleted, for the call
        ' to act on.
        Dim limpa = AppMercos()
        Dim id = RegistroMercos("condicoes_pagamento", "{""id"": @id, ""nome"": ""30/60"", ""valor_minimo"": 0, ""excluido"": false}")
        Try
            Dim json = Newtonsoft.Json.JsonConvert.SerializeObject(New AGE.Mercos.MEPlanoPagto With {.nome = "30/60", .valor_minimo = 0, .excluido = True})
            ' The path joins the resource and the record's id. MEDelClasses returns True when the
            ' delivery succeeds, and the record then carries excluido true.
            Assert.True(AGE.Integracao.MEDelClasses("condicoes_pagamento/" & id, json))
            Assert.True(CBool(LeMercos("condicoes_pagamento", id)("excluido")))
            ' A plan the platform doesn't hold: its refusal is shown and the delivery is not reported done.
            Dim entregue = True
            ' The lambda assigns the call's result to entregue, so the same run gives both the
            ' message shown and the return value.
            Assert.Equal({"404 - Not Found"}, Mensagens(Sub() entregue = AGE.Integracao.MEDelClasses("condicoes_pagamento/0", json)))
            Assert.False(entregue)
        Finally
            File.Delete(Path.Combine(PastaMercos, "condicoes_pagamento", id & ".json"))
            limpa()
        End Try
    End Sub

    Private Shared Function Botao(f As Form, nome As String) As Galdenix.Button
        ' Find searches every nested container and the first match is taken. A name with no match
        ' throws instead of returning Nothing.
        Return CType(f.Controls.Find(nome, True)(0), Galdenix.Button)
    End Function

    ''' <summary>Opens Integração Mercos on company 1, as the user picks it.</summary>
    Private Shared Function AbreMercos() As AGE.IntMercos
        Dim f = Abre(Of AGE.IntMercos)()
        ' The company is chosen before any view is opened, because the views act on company 1's
        ' app.
        Assert.True(Digita(f, "PVendaNr", "1"))
        Return f
    End Function

    ''' <summary>Opens an export view, leaves marked only the rows whose column holds one of the values, and exports them.</summary>
    Private Shared Function Exporta(f As Form, visao As String, coluna As String, ParamArray valores() As String) As List(Of String)
        ' GetPesquisa, with the view's button as the sender, loads that view into FGrade. Its
        ' messages start the list returned.
        Dim vistas = Mensagens(Sub() Chama(f, "GetPesquisa", Botao(f, visao)))
        Dim grade = CType(f.Controls.Find("FGrade", True)(0), DataGridView)
        ' The rows are marked on the DataTable behind the grid, not on its cells. Every row is
        ' set, so only rows whose column text is among the values stay marked for export.
        For Each r As DataRow In CType(grade.DataSource, DataTable).Rows
            r("Exportar") = valores.Contains(r(coluna).ToString)
        Next
        ' Runs the handler the export button's OnClick names, with the button as the sender. Its
        ' messages are appended to those of the view.
        vistas.AddRange(Mensagens(Sub() Chama(f, Botao(f, "cmdExportar").OnClick, Botao(f, "cmdExportar"))))
        Return vistas
    End Function

    Private Shared Function RegistrosMercos(recurso As String) As List(Of Newtonsoft.Json.Linq.JObject)
        Dim pasta = Path.Combine(PastaMercos, recurso)
        ' A missing folder gives an empty list, so callers can filter without checking whether
        ' anything was exported yet.
        If Not Directory.Exists(pasta) Then Return New List(Of Newtonsoft.Json.Linq.JObject)
        Return Directory.GetFiles(pasta, "*.json").Select(Function(a) Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(a))).ToList
    End Function

    ''' <summary>The clients' view scrolled to its right end (its scroll bar), then the images' view, of
    ''' fewer columns, clicked: the grid paints the new view from its left edge.</summary>
    <Fact>
    Sub IntMercosTrocaDeVisaoComAGradeRoladaADireita()
        Dim limpa = AppMercos()
        Try
            Using f = AbreMercos()
                Dim g = CType(f.Controls.Find("FGrade", True)(0), DataGridView)
                ' The clients' view is the wide one, so after it loads the grid has a horizontal
                ' scroll bar.
                Mensagens(Sub() Chama(Botao(f, "cmdClientes"), "OnClick", EventArgs.Empty))
                ' Single asserts that the grid holds exactly one horizontal scroll bar.
                Dim barra = g.Controls.OfType(Of HScrollBar).Single
                Application.DoEvents() ' the view shown, its scroll bar laid out
                Assert.True(barra.Visible)
                ' Maximum − LargeChange + 1 is the largest value a user can reach. For example,
                ' Maximum 100 and LargeChange 20 give 81, the bar at its right end.
                barra.Value = barra.Maximum - barra.LargeChange + 1
                ' EndScroll is sent so the grid reacts as it does when a user releases the bar.
                Chama(barra, "OnScroll", New ScrollEventArgs(ScrollEventType.EndScroll, barra.Value))
                Mensagens(Sub() Chama(Botao(f, "cmdImagens"), "OnClick", EventArgs.Empty))
                ' Painting into a bitmap forces the grid to lay out the new view without depending
                ' on the screen.
                Using bmp As New Drawing.Bitmap(g.Width, g.Height), gr = Drawing.Graphics.FromImage(bmp)
                    Chama(g, "OnPaint", New PaintEventArgs(gr, g.ClientRectangle))
                End Using
                ' After the switch the horizontal offset is 0, so the narrower view starts at its
                ' first column.
                Assert.Equal(0, g.HorizontalScrollingOffset)
            End Using
        Finally
            limpa()
        End Try
    End Sub

    <Fact>
    Sub IntMercosExportaProdutosEReenviaOAlterado()
        Dim limpa = AppMercos()
        Dim codigos = {Unico("ME"), Unico("ME")}
        ' Each code becomes a product, named "Produto 0" and "Produto 1" by its index, with unit
        ' UN.
        Dim nrs = codigos.Select(Function(c, i) Consulta("Insert Into Produto (Codigo, Produto, UNCom) Values (@p0, @p1, 'UN'); Select SCOPE_IDENTITY()", c, "Produto " & i)).ToList
        ' Company 1 gets a price for each product: 10 for the first and 11 for the second.
        For i = 0 To 1 : Consulta("Insert Into ProdutoEmpresa (PVendaNr, ProdutoNr, PrecoVenda) Values (1, @p0, @p1)", nrs(i), 10 + i) : Next
        Try
            Using f = AbreMercos()
                ' Both products are exported. An empty list means neither step showed a message.
                Assert.Empty(Exporta(f, "cmdProdutos", "codigo", codigos))
                Dim enviados = RegistrosMercos("produtos").Where(Function(j) codigos.Contains(j("codigo").ToString)).OrderBy(Function(j) j("codigo").ToString).ToList
                Assert.Equal(2, enviados.Count)
                Dim p0 = enviados.Single(Function(j) j("codigo").ToString = codigos(0))
                ' The name, unit and the active flag come from the product's own data.
                Assert.Equal({"Produto 0", "UN", "True"}, {p0("nome").ToString, p0("unidade").ToString, p0("ativo").ToString})
                ' The table price comes from the company's PrecoVenda, 10 for the first product.
                Assert.Equal(10D, p0.Value(Of Decimal)("preco_tabela"))
                ' IDWWW keeps the id the record was given, and DTWWW is set. Together they link
                ' company 1's product to its exported record.
                Assert.Equal(p0("id").ToString, Consulta("Select IDWWW From ProdutoEmpresa Where PVendaNr=1 And ProdutoNr=@p0", nrs(0)))
                Assert.NotNull(Consulta("Select DTWWW From ProdutoEmpresa Where PVendaNr=1 And ProdutoNr=@p0", nrs(0)))

                ' The first product's price is changed and only that product is exported again.
                Consulta("Update ProdutoEmpresa Set PrecoVenda=12.5 Where PVendaNr=1 And ProdutoNr=@p0", nrs(0))
                Assert.Empty(Exporta(f, "cmdProdutos", "codigo", codigos(0)))
                ' The record with the same id now holds 12.5. The existing record was updated, not
                ' replaced by a new one.
                Assert.Equal(12.5D, LeMercos("produtos", p0("id").ToString).Value(Of Decimal)("preco_tabela"))
                ' Still two records for the two codes, so the resend didn't create a third.
                Assert.Equal(2, RegistrosMercos("produtos").Where(Function(j) codigos.Contains(j("codigo").ToString)).Count)
            End Using
        Finally
            ' Removes only the records of this test's codes, then the database rows, company rows
            ' before products.
            For Each j In RegistrosMercos("produtos").Where(Function(x) codigos.Contains(x("codigo").ToString))
                File.Delete(Path.Combine(PastaMercos, "produtos", j("id").ToString & ".json"))
            Next
            For Each nr In nrs : Consulta("Delete From ProdutoEmpresa Where ProdutoNr=@p0; Delete From Produto Where ProdutoNr=@p0", nr) : Next
            limpa()
        End Try
    End Sub

    <Fact>
    Sub IntMercosExportaClienteComContatosERecusaSemCNPJ()
        Dim limpa = AppMercos()
        Dim nomes = {Unico("Cliente "), Unico("Cliente ")}
        Dim nrs As New List(Of Object)
        For Each n In nomes
            nrs.Add(Consulta("Insert Into Colaborador (Colaborador, NomeCurto, Pessoa, CNPJCPF, IERG, EMailC, Fone) Values (@p0, 'Loja', N'Jurídica', @p1, 'ISENTO', 'compras@loja.example', '4833334444'); Select SCOPE_IDENTITY()",
                             n, If(nrs.Count = 0, "11222333000181", DBNull.Value)))
            Consulta("Insert Into Cliente (ColaboradorNr) Values (@p0)", nrs.Last)
        Next
        Try
            Using f = AbreMercos()
                ' Both clients are marked for export. The second one's refusal doesn't appear as a
                ' message; it goes to the grid.
                Assert.Empty(Exporta(f, "cmdClientes", "razao_social", nomes))
                Dim c = RegistrosMercos("clientes").Single(Function(j) j("razao_social").ToString = nomes(0))
                ' A legal person (Jurídica) is sent with type "J". The trade name comes from
                ' NomeCurto.
                Assert.Equal({"Loja", "J", "11222333000181", "ISENTO"}, {"nome_fantasia", "tipo", "cnpj", "inscricao_estadual"}.Select(Function(k) c(k).ToString))
                Assert.Equal("compras@loja.example", c("emails")(0)("email").ToString)
                Assert.Equal("4833334444", c("telefones")(0)("numero").ToString)
                ' The contact is built from the short name and the e-mail.
                Assert.Equal({"Loja", "compras@loja.example"}, {c("contatos")(0)("nome").ToString, c("contatos")(0)("emails")(0)("email").ToString})
                Assert.Equal(c("id").ToString, Consulta("Select IDWWW From Cliente Where ColaboradorNr=@p0", nrs(0)))
                Assert.False(RegistrosMercos("clientes").Any(Function(j) j("razao_social").ToString = nomes(1)))
                ' The refused client keeps a NULL IDWWW, so it has no link to any record.
                Assert.IsType(Of DBNull)(Consulta("Select IDWWW From Cliente Where ColaboradorNr=@p0", nrs(1)))
                Dim grade = CType(f.Controls.Find("FGrade", True)(0), DataGridView)
                ' The refusal text of the missing CNPJ lands in the msg column of that client's
                ' row.
                Assert.Equal("Dados inválidos.  'cnpj':Campo obrigatório.  ", grade.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells("razao_social").Value = nomes(1)).Cells("msg").Value)
            End Using
        Finally
            For Each j In RegistrosMercos("clientes").Where(Function(x) nomes.Contains(x("razao_social").ToString))
                File.Delete(Path.Combine(PastaMercos, "clientes", j("id").ToString & ".json"))
            Next
            For Each nr In nrs : Consulta("Delete From Cliente Where ColaboradorNr=@p0; Delete From Colaborador Where ColaboradorNr=@p0", nr) : Next
            limpa()
        End Try
    End Sub

    <Fact>
    Sub IntMercosImportaPedidosComoPedidosDeVendaUmaVez()
        Assert.True(Login("admin", "admin"))
        ' A transaction and a CFOP use are created first because AppMercos needs the transaction's
        ' key. The status id "77" is what the import writes back onto each order.
        Dim transacao = Consulta("Insert Into IndPres (Transacao, IndPres) Values (@p0, 9); Select SCOPE_IDENTITY()", Unico("Mercos "))
        Dim uso = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", Unico("Revenda "))
        Dim limpa = AppMercos(transacao, "77")
        Dim codigo = Unico("MP"), cliente = Unico("Cliente ")
        Dim prod = Consulta("Insert Into Produto (Codigo, Produto, UNCom) Values (@p0, 'Parafuso', 'UN'); Select SCOPE_IDENTITY()", codigo)
        ' Product, client and price table get three consecutive ids from one random base. The
        ' order JSON refers to all three.
        Dim idProd = New Random().Next(100000, 999999), idCliente = idProd + 1, idTabela = idProd + 2
        ' IDWWW ties the product to the produto_id the order items carry.
        Consulta("Insert Into ProdutoEmpresa (PVendaNr, ProdutoNr, PrecoVenda, IDWWW) Values (1, @p0, 10, @p1)", prod, idProd.ToString)
        ' The customer at the company's address, the operation's events, its CFOP rule and the ICMS in the state, which Pedido de Venda needs for the orders.
        Dim mun = Consulta("Insert Into Municipio (Pais, UF, Municipio) Values (N'Brasil', 'XM', @p0); Select SCOPE_IDENTITY()", cliente)
        Dim codLog = Consulta("Insert Into Endereco (CEP, Endereco, MunicipioNr) Values (1000000, 'Rua', @p0); Select SCOPE_IDENTITY()", mun)
        ' Company 1's address is saved here so Finally can restore it.
        Dim codLogEmpresa = Consulta("Select CodLogc From PVenda Where PVendaNr=1")
        ' In one batch: the company's address is moved to the new one, and an operation event, a
        ' CFOP rule and an ICMS rate are added for the new use. The order screen needs all of
        ' these.
        Consulta("Update PVenda Set CodLogc=@p0 Where PVendaNr=1; Insert Into OperacaoEvento (PVendaNr, MovimentoNr, OperacaoNr, UsoNr) Values (1, 1, 1, @p1)
                  Insert Into CFOP (MovimentoNr, CRTRNr, CRTANr, OperacaoNr, UsoNr, DestinoNr, FabricadoPor, Grupo, Codigo) Values (1, -1, -1, 1, @p1, 1, -1, 5, '102')
                  Delete From ICMSUF Where UFR='XM'; Insert Into ICMSUF (UFR, UFA, AICMSC, AICMSN) Values ('XM', 'XM', 18, 18)", codLog, uso)
        Dim colab = Consulta("Insert Into Colaborador (Colaborador, Pessoa, CodLogc) Values (@p0, N'Jurídica', @p1); Select SCOPE_IDENTITY()", cliente, codLog)
        Dim forma = Consulta("Insert Into FormaPagto (FormaPagto) Values (@p0); Select SCOPE_IDENTITY()", Unico("Boleto "))
        ' The "30" plan is added only when it is missing, and Finally doesn't remove it.
        If Consulta("Select Count(*) From PlanoPagto Where Plano='30'") = 0 Then Consulta("Insert Into PlanoPagto (Plano, Descricao) Values ('30', N'30 dias')")
        Dim tabela = Consulta("Insert Into TabelaPreco (Tabela, IDWWW) Values (@p0, @p1); Select SCOPE_IDENTITY()", Unico("Tabela "), idTabela.ToString)
        ' The client is linked by IDWWW to the order's cliente_id and given the price table.
        Consulta("Insert Into Cliente (ColaboradorNr, IDWWW, TabelaPrecoNr) Values (@p0, @p1, @p2)", colab, idCliente.ToString, tabela)
        ' The order carries 2 units at a gross price of 10 and a net price of 9.5. Its total is
        ' 19.0, that is 2 × 9.5. The PedidoCliente extra and the notes are expected on the order.
        Dim pedido = "{""id"": @id, ""cliente_id"": " & idCliente & ", ""cliente_razao_social"": """ & cliente & """, ""criador_id"": null, ""data_emissao"": ""2026-01-10"", ""total"": 19.0, ""observacoes"": ""Entregar pela manhã""," &
                     " ""extras"": [{""nome"": ""PedidoCliente"", ""valor"": ""OC-1""}], ""itens"": [{""id"": 1, ""produto_id"": " & idProd & ", ""produto_codigo"": """ & codigo & """, ""produto_nome"": ""Parafuso"", ""tabela_preco_id"": " & idTabela & ", ""quantidade"": 2, ""preco_bruto"": 10, ""preco_liquido"": 9.5}]}"
        ' Two records hold the same content under different ids, so the import must create two
        ' orders.
        Dim ids = {RegistroMercos("pedidos", pedido), RegistroMercos("pedidos", pedido)}
        Try
            Using f = AbreMercos()
                ' The operation and use chosen on the screen are the ones stored on the imported
                ' orders.
                Assert.True(Digita(f, "OperacaoNr", "1"))
                Assert.True(Digita(f, "UsoNr", uso.ToString))
                Dim grade = CType(f.Controls.Find("FGrade", True)(0), DataGridView)
                Assert.Empty(Mensagens(Sub()
                                           ' GetPedidos continues after an Await, so Espera waits
                                           ' until the grid shows rows.
                                           Chama(f, "GetPedidos", Botao(f, "cmdPedidos"))
                                           Espera(Function() grade.Rows.Count > 0)
                                       End Sub))
                ' Only this test's orders are checked, matched by the shown text of their id.
                Dim nossos = grade.Rows.Cast(Of DataGridViewRow).Where(Function(r) ids.Contains(r.Cells("id").FormattedValue.ToString)).ToList
                Assert.Equal({True, True}, nossos.Select(Function(r) CBool(r.Cells("Importado").Value)))
                For Each id In ids
                    Dim pv = "Select {0} From PedidoVenda Where IDWWW=@p0"
                    ' Each listed column is read from the order whose IDWWW is the record's id.
                    ' The notes come from observacoes and PedidoCliente from the extra.
                    Assert.Equal({"1", "1", colab.ToString, "1", uso.ToString, transacao.ToString, tabela.ToString, "OC-1", "Entregar pela manhã"},
                                 {"PVendaNr", "MovimentoNr", "ColaboradorNr", "OperacaoNr", "UsoNr", "TransacaoNr", "TabelaPrecoNr", "PedidoCliente", "Notas"}.Select(Function(c) Consulta(String.Format(pv, c), id).ToString))
                    Assert.Equal(New Date(2026, 1, 10), CDate(Consulta(String.Format(pv, "EmitidoEm"), id)))
                    Dim item = "Select {0} From PedidoVItem I Inner Join PedidoVenda P On P.Serie=I.Serie And P.PedidoNr=I.PedidoNr Where P.IDWWW=@p0"
                    ' The single item becomes item number 1 with the order's use and
                    ' PedidoCliente.
                    Assert.Equal({prod.ToString, "Parafuso", "1", uso.ToString, "OC-1"}, {"I.ProdutoNr", "I.ITProduto", "I.nItemPed", "I.UsoNr", "I.PedidoCliente"}.Select(Function(c) Consulta(String.Format(item, c), id).ToString))
                    ' Quantity 2, the price from preco_bruto 10 and the price sold from
                    ' preco_liquido 9.5.
                    Assert.Equal({2D, 10D, 9.5D}, {"I.Qtde", "I.PrecoVenda", "I.PrecoVendido"}.Select(Function(c) CDec(Consulta(String.Format(item, c), id))))
                    ' The record then has the status "77" with the note "Importado".
                    Assert.Equal({"77", "Importado"}, {LeMercos("pedidos", id)("status")("status_id").ToString, LeMercos("pedidos", id)("status")("anotacao").ToString})
                Next

                ' Again: the orders already in AGE are not imported twice, only marked again as imported in Mercos.
                For Each id In ids
                    ' Removing the status lets Espera tell when the second run has marked each
                    ' record again.
                    Dim j = LeMercos("pedidos", id)
                    j.Remove("status")
                    File.WriteAllText(Path.Combine(PastaMercos, "pedidos", id & ".json"), j.ToString)
                Next
                Assert.Empty(Mensagens(Sub()
                                           Chama(f, "GetPedidos", Botao(f, "cmdPedidos"))
                                           Espera(Function() ids.All(Function(id) LeMercos("pedidos", id).ContainsKey("status")))
                                       End Sub))
                ' Still exactly two orders for the two ids: nothing is imported twice.
                Assert.Equal(2, CInt(Consulta("Select Count(*) From PedidoVenda Where IDWWW In (@p0, @p1)", ids(0), ids(1))))
            End Using
            ' Each imported order opens in Pedido de Venda, its item as one typed there (packaging of the product's unit,
            ' factor 1, quantity and price per package, the discount from the prices), and is saved with the payment and
            ' freight the user gives it.
            For Each id In ids
                Dim pv = "Select {0} From PedidoVenda Where IDWWW=@p0"
                Using p As New AGE.PedidoVenda
                    p.Show(MainWindow())
                    ' The series is typed first, then the number. Typing the number loads the
                    ' order, and it must show no message.
                    Assert.True(Digita(p, "Serie", Consulta(String.Format(pv, "Serie"), id).ToString))
                    Assert.Empty(Mensagens(Sub() Digita(p, "PedidoNr", Consulta(String.Format(pv, "PedidoNr"), id).ToString)))
                    ' Cell ("Codigo", 1) holds the imported product's code.
                    Assert.Equal(codigo, CType(p.Controls("dgdados"), DataGridView)("Codigo", 1).Value)
                    For Each c In {("Plano", "30"), ("FormaPagtoNr", forma.ToString), ("Transporte", "9")} : Assert.True(Digita(p, c.Item1, c.Item2)) : Next
                    ' UPDateForm(True) saves the order with the plan, payment and freight typed
                    ' above.
                    Assert.Empty(Mensagens(Sub() Chama(p, "UPDateForm", True)))
                End Using
                ' A worked check: unit UN, factor 1, 2 packages at 9.5. The discount is (10 − 9.5)
                ' / 10 = 5.00.
                Assert.Equal("UN 1.000000 2.000 9.5000 5.00", Consulta("Select Concat(I.Embalagem, ' ', I.EmbFator, ' ', I.QtdeEmb, ' ', I.PrecoEmb, ' ', I.ADesconto) From PedidoVItem I Inner Join PedidoVenda P On P.Serie=I.Serie And P.PedidoNr=I.PedidoNr Where P.IDWWW=@p0", id))
            Next
        Finally
            ' Items go before their orders, and the order records before the database rows they
            ' fed.
            For Each id In ids
                File.Delete(Path.Combine(PastaMercos, "pedidos", id & ".json"))
                Consulta("Delete I From PedidoVItem I Inner Join PedidoVenda P On P.Serie=I.Serie And P.PedidoNr=I.PedidoNr Where P.IDWWW=@p0; Delete From PedidoVenda Where IDWWW=@p0", id)
            Next
            Consulta("Delete From ProdutoEmpresa Where ProdutoNr=@p0; Delete From Produto Where ProdutoNr=@p0; Delete From Cliente Where ColaboradorNr=@p1; Delete From Colaborador Where ColaboradorNr=@p1", prod, colab)
            Consulta("Delete From TabelaPreco Where TabelaPrecoNr=@p0; Delete From CFOP Where UsoNr=@p1; Delete From OperacaoEvento Where UsoNr=@p1; Delete From CFOPUso Where UsoNr=@p1; Delete From IndPres Where TransacaoNr=@p2; Delete From FormaPagto Where FormaPagtoNr=@p3", tabela, uso, transacao, forma)
            ' The company's original address is put back before the test's address and
            ' municipality are deleted.
            Consulta("Update PVenda Set CodLogc=@p0 Where PVendaNr=1; Delete From ICMSUF Where UFR='XM'; Delete From Endereco Where CodLog=@p1; Delete From Municipio Where MunicipioNr=@p2", codLogEmpresa, codLog, mun)
            limpa()
        End Try
    End Sub

    <Fact>
    Sub IntMercosImportaVendedoresParaAEquipePeloEmail()
        Dim limpa = AppMercos()
        Dim email = Unico("v") & "@empresa.example"
        ' The e-mail is both the name and EMailC of a team member who can sell. The import matches
        ' sellers by that e-mail.
        Dim colab = Consulta("Insert Into Colaborador (Colaborador, Pessoa, EMailC, EhEquipe, Vender) Values (@p0, N'Física', @p0, 1, 1); Select SCOPE_IDENTITY()", email)
        ' The template uses Replace rather than String.Format, because the JSON's own braces would
        ' break Format.
        Dim vendedor = "{""id"": @id, ""nome"": ""Vendedora"", ""email"": ""{0}"", ""telefone"": null, ""administrador"": true, ""excluido"": false, ""ultima_alteracao"": ""2026-01-10 08:00:00""}"
        ' The second seller's e-mail gets an extra "x" so that no team member has it.
        Dim ids = {RegistroMercos("usuarios", vendedor.Replace("{0}", email)), RegistroMercos("usuarios", vendedor.Replace("{0}", "x" & email))}
        Try
            Using f = AbreMercos()
                Dim grade = CType(f.Controls.Find("FGrade", True)(0), DataGridView)
                Mensagens(Sub()
                              ' GetVendedores continues after an Await, so Espera waits for the
                              ' grid's rows.
                              Chama(f, "GetVendedores", Botao(f, "cmdVendedores"))
                              Espera(Function() grade.Rows.Count > 0)
                          End Sub)
                ' The import button is shown with the sellers' view.
                Assert.True(Botao(f, "cmdImportar").Visible)
                Assert.Empty(Mensagens(Sub() Chama(f, Botao(f, "cmdImportar").OnClick, Botao(f, "cmdImportar"))))
                ' The matched member receives the record's id and the administrator flag.
                Assert.Equal({ids(0), "True"}, {Consulta("Select EqIDWWW From Colaborador Where ColaboradorNr=@p0", colab).ToString, Consulta("Select EqAdmWWW From Colaborador Where ColaboradorNr=@p0", colab).ToString})
                Dim linha = Function(id As String) grade.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells("id").Value.ToString = id)
                Assert.True(CBool(linha(ids(0)).Cells("Importado").Value))
                ' The unmatched seller isn't imported, and the reason appears in its row's msg
                ' column.
                Assert.Equal($"AGE - EMail x{email}, não encontrado.", linha(ids(1)).Cells("msg").Value)
            End Using
        Finally
            For Each id In ids : File.Delete(Path.Combine(PastaMercos, "usuarios", id & ".json")) : Next
            Consulta("Delete From Colaborador Where ColaboradorNr=@p0", colab)
            limpa()
        End Try
    End Sub

    <Fact>
    Sub IntMercosCriaOsCamposExtrasEOStatusIntegradoUmaVez()
        Dim limpa = AppMercos()
        ' Deletes the records named like the extra fields and the Integrado status. It runs before
        ' the test, so the first call has to create them, and again in Finally.
        Dim apaga = Sub()
                        For Each recurso In {"campos_extras_pedido", "status_customizados"}
                            For Each j In RegistrosMercos(recurso).Where(Function(x) {"PrevisaoEntrega", "PedidoCliente", "Integrado"}.Contains(x("nome").ToString))
                                File.Delete(Path.Combine(PastaMercos, recurso, j("id").ToString & ".json"))
                            Next
                        Next
                    End Sub
        apaga()
        Try
            Using f = AbreMercos()
                ' The first call creates both fields and lists their names.
                Assert.Equal({"Campo(s) inserido(s)" & vbCr & "PrevisaoEntrega,PedidoCliente"}, Mensagens(Sub() Chama(f, "CustomExtras", Botao(f, "cmdExtras"))))
                ' Ordinal order puts PedidoCliente before PrevisaoEntrega, so their types are "0"
                ' and "1" respectively.
                Assert.Equal({"0", "1"}, RegistrosMercos("campos_extras_pedido").OrderBy(Function(j) j("nome").ToString, StringComparer.Ordinal).Select(Function(j) j("tipo").ToString))
                ' A second call finds the fields and creates nothing more.
                Assert.Equal({"Campos já existem no Mercos"}, Mensagens(Sub() Chama(f, "CustomExtras", Botao(f, "cmdExtras"))))

                ' CustomIntegrado shows its boxes from a task while the window's thread waits, so
                ' MensagensDeTarefa answers them. The first call creates the status.
                Assert.Equal({"Status 'Integrado' gravado com sucesso", "Status 'Integrado' inserido" & vbCr & "Integrado"}, MensagensDeTarefa(Sub() Chama(f, "CustomIntegrado", Botao(f, "cmdIntegrado"))))
                Dim status = RegistrosMercos("status_customizados").Single(Function(j) j("nome").ToString = "Integrado")
                ' The id of the new status is stored in company 1's WebAPI row.
                Assert.Equal(status("id").ToString, Consulta("Select Integrado From WebAPI Where PVendaNr=1 And Aplicacao='Mercos'"))
                Consulta("Update WebAPI Set Integrado=NULL Where PVendaNr=1 And Aplicacao='Mercos'")
                ' With AGE's copy cleared, the call finds the existing status and only stores its
                ' id again.
                Assert.Equal({"Status 'Integrado' gravado com sucesso", "Status atualizado no AGE"}, Mensagens(Sub() Chama(f, "CustomIntegrado", Botao(f, "cmdIntegrado"))))
                Assert.Equal(status("id").ToString, Consulta("Select Integrado From WebAPI Where PVendaNr=1 And Aplicacao='Mercos'"))
                ' Single confirms the second call didn't create a duplicate status.
                Assert.Single(RegistrosMercos("status_customizados").Where(Function(j) j("nome").ToString = "Integrado"))
            End Using
        Finally
            apaga()
            limpa()
        End Try
    End Sub

    ''' <summary>A web service answering each request with the next status of its list.</summary>
    Private Class Respostas
        Inherits Net.Http.HttpMessageHandler
        ''' <summary>
        ''' Each request is recorded as its method, a space and its body, in arrival order.
        ''' </summary>
        Friend ReadOnly Pedidos As New List(Of String)
        ''' <summary>
        ''' The status codes are answered in the order given to New.
        ''' </summary>
        Private ReadOnly status As Queue(Of Integer)
        Sub New(ParamArray s() As Integer)
            status = New Queue(Of Integer)(s)
        End Sub
        Protected Overrides Function SendAsync(request As Net.Http.HttpRequestMessage, cancellationToken As Threading.CancellationToken) As Task(Of Net.Http.HttpResponseMessage)
            ' Reads the body synchronously, since the handler answers at once.
            Pedidos.Add(request.Method.Method & " " & request.Content.ReadAsStringAsync().Result)
            ' Dequeue throws once more requests arrive than there are statuses queued.
            Return Task.FromResult(New Net.Http.HttpResponseMessage(CType(status.Dequeue, Net.HttpStatusCode)))
        End Function
    End Class

    <Fact>
    Sub WebAPIRepeteOPedidoLimitadoOuSemRespostaENaoORecusado()
        ' 429 and 504 are answered first and 201 last. SendAsync must send three times to get the
        ' 201.
        Dim servico As New Respostas(429, 504, 201)
        Using c As New Net.Http.HttpClient(servico)
            Dim r = Galdenix.WebAPI.SendAsync(c, "POST", "http://mercos.example/api/v1/produtos", "{""nome"":""X""}").Result
            Assert.Equal(201, CInt(r.StatusCode))
            ' All three sends carry the same method and body.
            Assert.Equal({"POST {""nome"":""X""}", "POST {""nome"":""X""}", "POST {""nome"":""X""}"}, servico.Pedidos)
        End Using
        ' A 412 is returned as it is: the Single below shows there was no second send.
        servico = New Respostas(412, 201)
        Using c As New Net.Http.HttpClient(servico)
            Assert.Equal(412, CInt(Galdenix.WebAPI.SendAsync(c, "PUT", "http://mercos.example/api/v1/produtos/1", "{}").Result.StatusCode))
            Assert.Single(servico.Pedidos)
        End Using
    End Sub

    <Fact>
    Sub IntMercosExportaTabelaDePreco()
        Dim limpa = AppMercos()
        Dim nome = Unico("Tabela ")
        ' The table is created with only its name, so the exported fields hold their defaults.
        Dim nr = Consulta("Insert Into TabelaPreco (Tabela) Values (@p0); Select SCOPE_IDENTITY()", nome)
        Try
            Using f = AbreMercos()
                Assert.Empty(Exporta(f, "cmdTabelas", "nome", nome))
                Dim t = RegistrosMercos("tabelas_preco").Single(Function(j) j("nome").ToString = nome)
                ' A table with no own settings is sent with type P, 0 increase, 0 discount and not
                ' deleted.
                Assert.Equal({"P", "0", "0", "False"}, {"tipo", "acrescimo", "desconto", "excluido"}.Select(Function(k) t(k).ToString))
                ' IDWWW keeps the record's id, linking the table to it.
                Assert.Equal(t("id").ToString, Consulta("Select IDWWW From TabelaPreco Where TabelaPrecoNr=@p0", nr))
            End Using
        Finally
            For Each j In RegistrosMercos("tabelas_preco").Where(Function(x) x("nome").ToString = nome)
                File.Delete(Path.Combine(PastaMercos, "tabelas_preco", j("id").ToString & ".json"))
            Next
            Consulta("Delete From TabelaPreco Where TabelaPrecoNr=@p0", nr)
            limpa()
        End Try
    End Sub

    <Fact>
    Sub IntMercosExportaAImagemDoProdutoEAvisaOSemImagem()
        Dim limpa = AppMercos()
        Dim codigos = {Unico("MI"), Unico("MI"), Unico("MI")}
        ' Each code is used as both code and name of a product.
        Dim nrs = codigos.Select(Function(c) Consulta("Insert Into Produto (Codigo, Produto) Values (@p0, @p0); Select SCOPE_IDENTITY()", c)).ToList
        ' Company 1's products get the ids 700000, 700001 and 700002. The image records refer to
        ' these.
        For i = 0 To 2 : Consulta("Insert Into ProdutoEmpresa (PVendaNr, ProdutoNr, IDWWW) Values (1, @p0, @p1)", nrs(i), (700000 + i).ToString) : Next
        ' The folder of parameter 5500 ("Imagens") under the folder the program runs in.
        Dim imagem = Path.Combine(Environment.CurrentDirectory, "Imagens", codigos(0) & ".png")
        ' Remembers whether the folder was created here, so Finally removes it only in that case.
        Dim novaPasta = Not Directory.Exists(Path.GetDirectoryName(imagem))
        Directory.CreateDirectory(Path.GetDirectoryName(imagem))
        ' The first product gets a small file whose bytes must come back unchanged in the record.
        File.WriteAllBytes(imagem, {137, 80, 78, 71, 13, 10, 26, 10})
        ' The third product's image has an upper-case extension, which must still be found.
        Dim maiuscula = Path.Combine(Path.GetDirectoryName(imagem), codigos(2) & ".JPG")
        File.WriteAllBytes(maiuscula, {255, 216, 255})
        Try
            Using f = AbreMercos()
                Assert.Empty(Exporta(f, "cmdImagens", "codigo", codigos))
                Dim img = RegistrosMercos("imagens_produto").Single(Function(j) j("produto_id").ToString = "700000")
                ' The record carries the file's bytes in Base64.
                Assert.Equal("iVBORw0KGgo=", img("imagem_base64").ToString)
                ' The image record's id is kept in IDWWWImagem.
                Assert.Equal(img("id").ToString, Consulta("Select IDWWWImagem From ProdutoEmpresa Where PVendaNr=1 And ProdutoNr=@p0", nrs(0)))
                ' No record for the product without an image.
                Assert.False(RegistrosMercos("imagens_produto").Any(Function(j) j("produto_id").ToString = "700001"))
                Assert.Equal("/9j/", RegistrosMercos("imagens_produto").Single(Function(j) j("produto_id").ToString = "700002")("imagem_base64").ToString)
                Dim grade = CType(f.Controls.Find("FGrade", True)(0), DataGridView)
                ' Its row shows the no-image message with the extensions looked for.
                Assert.Equal("Sem Imagem (.jpg, .gif, .png)", grade.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells("codigo").Value = codigos(1)).Cells("msg").Value)
            End Using
        Finally
            File.Delete(imagem)
            File.Delete(maiuscula)
            If novaPasta Then Directory.Delete(Path.GetDirectoryName(imagem))
            For Each j In RegistrosMercos("imagens_produto").Where(Function(x) {"700000", "700001", "700002"}.Contains(x("produto_id").ToString))
                File.Delete(Path.Combine(PastaMercos, "imagens_produto", j("id").ToString & ".json"))
            Next
            For Each nr In nrs : Consulta("Delete From ProdutoEmpresa Where ProdutoNr=@p0; Delete From Produto Where ProdutoNr=@p0", nr) : Next
            limpa()
        End Try
    End Sub

    <Fact>
    Sub IntegracoesResumeOsDocumentosDoMovimentoPorOperacaoUsoEMes()
        Assert.True(Login("admin", "admin"))
        Dim uso = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", Unico("Uso "))
        Dim nr = New Random().Next(100000, 900000)
        ' Each tuple holds a date, a status and a value. The status 101 document has the largest
        ' value but must not be counted. January then sums 100 + 50 = 150 over 2 documents, and
        ' February 30 over 1.
        Dim docs = {("2019-01-05", 100, 100D), ("2019-01-20", 150, 50D), ("2019-02-03", 100, 30D), ("2019-01-10", 101, 999D)}
        For i = 0 To docs.Length - 1
            ' Documents of series 77 are numbered from the random base. VMercadoria and VFiscal
            ' both get the value.
            Consulta("Insert Into PedidoVenda (Serie, PedidoNr, PVendaNr, MovimentoNr, OperacaoNr, UsoNr, ComprovanteNr, ComprovanteStatus, ComprovanteDT, VMercadoria, VFiscal) Values (77, @p0, 1, 1, 1, @p1, @p0, @p2, @p3, @p4, @p4)",
                     nr + i, uso, docs(i).Item2, CDate(docs(i).Item1), docs(i).Item3)
        Next
        Try
            Using f = Abre(Of AGE.Integracoes)()
                ' Searching without a movement is refused with this message.
                Assert.Equal({"Necessário informar 'Movimento'"}, Mensagens(Sub() Chama(f, "GetPesquisa", Botao(f, "cmdPesquisar"))))
                ' Typing "Sa" completes to "Saída", as the next line checks.
                Assert.True(Digita(f, "ES", "Sa"))
                Assert.Equal("Saída", f.Controls.Find("ES", True)(0).Text)
                Assert.True(Digita(f, "EmissaoDe", "01/01/2019"))
                Assert.True(Digita(f, "EmissaoAte", "28/02/2019"))
                ' agMes groups the results by month.
                CType(f.Controls.Find("agMes", True)(0), Galdenix.Check).Checked = True
                Assert.Empty(Mensagens(Sub() Chama(f, "GetPesquisa", Botao(f, "cmdPesquisar"))))
                Assert.Equal("1000M", f.Controls.Find("PesquisaNr", True)(0).Text)
                Dim grade = CType(f.Controls.Find("FGrade", True)(0), DataGridView)
                ' Rows are filtered by this test's use prefix, ignoring other documents in the
                ' period.
                Dim linhas = grade.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells("Uso").Value.ToString.StartsWith("Uso ")).
                    Select(Function(r) $"{r.Cells("Operacao").Value}|{r.Cells("Periodo").Value}|{r.Cells("Documentos").Value}|{CInt(r.Cells("VFiscal").Value)}").ToList
                Assert.Equal({"Venda|2019-01|2|150", "Venda|2019-02|1|30"}, linhas)
                Dim total = CType(f.Controls.Find("dgHeader", True)(0), DataGridView).Rows(0)
                ' The header row totals 3 documents and 180, that is 150 + 30.
                Assert.Equal({3D, 180D}, {CDec(total.Cells("Documentos").Value), CDec(total.Cells("VFiscal").Value)})
            End Using
        Finally
            ' The range nr to nr + 10 covers the four documents added.
            Consulta("Delete From PedidoVenda Where Serie=77 And PedidoNr Between @p0 And @p1; Delete From CFOPUso Where UsoNr=@p2", nr, nr + 10, uso)
        End Try
    End Sub

    <Fact>
    Sub EmailSuporteLevaOAnexoAoSuporte()
        Assert.True(Login("admin", "admin"))
        ' Messages sent land as files in mail/new under AGE_DATA.
        Dim caixa = Path.Combine(Environment.GetEnvironmentVariable("AGE_DATA"), "mail", "new")
        ' The list taken before sending lets Except pick out the one new file.
        Dim antes = Directory.GetFiles(caixa).ToList
        Dim anexo = Path.Combine(Path.GetTempPath, Unico("AGELog") & ".xml")
        File.WriteAllText(anexo, "<xml><row usuario=""admin"" form=""Teste"" erro=""falha"" /></xml>")
        Try
            Dim rc = 0
            ' EmailSuporte returns 1 on success and must show no message.
            Assert.Empty(Mensagens(Sub() rc = AGE.Infra.EmailSuporte("Telemetria: AGE 3.1", "<p>Erros do dia</p>", "", anexo)))
            Assert.Equal(1, rc)
            ' Single asserts that exactly one new message was written.
            Dim mensagem = File.ReadAllText(Directory.GetFiles(caixa).Except(antes).Single)
            Assert.Contains("To: suporte@vendor.example", mensagem)
            Assert.Contains("Subject: Telemetria: AGE 3.1", mensagem)
            ' The attachment's file name appears in the message.
            Assert.Contains(Path.GetFileName(anexo), mensagem)
        Finally
            File.Delete(anexo)
        End Try
    End Sub

    <Fact>
    Sub ExpExcelPreencheAPlanilhaModeloDaPastaDoParametro()
        Assert.True(Login("admin", "admin"))
        ' The folder comes from parameter 4100 of company 0 and is taken relative to the current
        ' directory.
        Dim pasta = Consulta("Select Personalizacao From Personal Where PersonalNr=4100 And PVendaNr=0").ToString
        Dim modelo = Path.Combine(Environment.CurrentDirectory, pasta, Unico("Modelo") & ".xlsx")
        Dim novaPasta = Not Directory.Exists(Path.GetDirectoryName(modelo))
        Directory.CreateDirectory(Path.GetDirectoryName(modelo))
        ' The template has a fixed cell, which must survive the export.
        Using wb As New ClosedXML.Excel.XLWorkbook
            wb.AddWorksheet("Dados").Cell(1, 5).Value = "fixo"
            wb.SaveAs(modelo)
        End Using
        Using f As New Form, g As New DataGridView With {.Dock = DockStyle.Fill}
            f.Controls.Add(g) : f.Show()
            g.Columns.Add("Codigo", "Código") : g.Columns.Add("Valor", "Valor")
            ' The header Tags give each column's position in the sheet.
            g.Columns("Codigo").HeaderCell.Tag = "1" : g.Columns("Valor").HeaderCell.Tag = "2"
            ' Valor is Decimal with the N2 format, yet it must reach the sheet as numbers.
            g.Columns("Valor").ValueType = GetType(Decimal) : g.Columns("Valor").DefaultCellStyle.Format = "N2"
            g.Rows.Add("A1", 10.5D) : g.Rows.Add("B2", 1200D)
            Try
                ' The spec names the template, the sheet and the target cells. The tab-separated
                ' header text fills the title cells, the column titles go to row 3 and the data
                ' starts at row 4. A return of 1 means it worked.
                Assert.Equal(1, AGE.AGEDocs.ExpExcel(Path.GetFileName(modelo) & ",Dados,0,$A$4,0,3,$A$1,$A$3:$B$3,0,$B$1", g, "0", "Vendas do mês" & vbTab & "Empresa" & vbTab & "Modelo", pasta, Nothing))
                Using wb As New ClosedXML.Excel.XLWorkbook(modelo)
                    Dim ws = wb.Worksheet("Dados")
                    ' A leading apostrophe is trimmed, because text may be written with one.
                    Assert.Equal({"Vendas do mês", "Empresa", "Modelo", "Código", "Valor", "A1", "B2", "fixo"},
                                 {ws.Cell("A1"), ws.Cell("A2"), ws.Cell("B2"), ws.Cell("A3"), ws.Cell("B3"), ws.Cell("A4"), ws.Cell("A5"), ws.Cell("E1")}.Select(Function(c) c.GetString.TrimStart("'"c)))
                    ' The values are read back as numbers, not as the N2 text.
                    Assert.Equal({10.5, 1200.0}, {ws.Cell("B4").GetDouble, ws.Cell("B5").GetDouble})
                End Using
            Finally
                File.Delete(modelo)
                If novaPasta Then Directory.Delete(Path.GetDirectoryName(modelo))
            End Try
        End Using
    End Sub

    <Fact>
    Sub AGEPrintMostraAsLinhasDaGradeNaVisualizacao()
        Assert.True(Login("admin", "admin"))
        Using f As New Form, g As New DataGridView With {.Dock = DockStyle.Fill}
            f.Controls.Add(g)
            g.Columns.Add("Codigo", "Código") : g.Columns.Add("Nome", "Nome")
            ' The third row is empty, so it must not be printed.
            g.Rows.Add("A1", "Primeiro") : g.Rows.Add("B2", "Segundo") : g.Rows.Add("", "")
            ' The grid is not shown: the cells formatted are the ones the pages draw.
            Dim impressos As New List(Of String)
            ' Each formatted cell is recorded as "row:value". These are the cells the pages draw.
            AddHandler g.CellFormatting, Sub(o, e) impressos.Add($"{e.RowIndex}:{e.Value}")
            Dim layout As New Xml.XmlDocument
            ' The layout places Codigo and Nome on the same line.
            layout.LoadXml("<x><row datafield=""Codigo"" top=""1"" left=""0"" notifybw=""0"" /><row datafield=""Nome"" top=""1"" left=""120"" notifybw=""0"" /></x>")
            ' ExitLoop on Codigo stops printing at the first row whose Codigo is empty.
            Dim impressao As New AGE.AGEPrinter.AGEPrint With {.GridPrint = g, .xmlPrint = layout.DocumentElement.ChildNodes, .HeaderText = "Grade", .HPrint = "Teste", .ExitLoop = "Codigo"}
            ' Visualizacao runs the print and records the dialogs shown and the pages drawn.
            Dim v = Visualizacao(Sub() impressao.InitPrint())
            Assert.Equal({"DialogForm", "PrintPreviewDialog"}, v.Dialogos)
            Assert.Equal(1, v.Paginas)
            ' Length > 3 drops the empty row's entries, such as "2:". Distinct merges cells
            ' formatted more than once.
            Assert.Equal({"0:A1", "0:Primeiro", "1:B2", "1:Segundo"}, impressos.Where(Function(c) c.Length > 3).Distinct)
        End Using
    End Sub
End Class
