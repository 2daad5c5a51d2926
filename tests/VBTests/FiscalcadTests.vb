''' <summary>
''' The Fiscal registers through their own handlers (save buttons, F5 saves, grid double-clicks,
''' look-ups as the user leaves a field) and the item tax calculation of the orders
''' (Fiscal.TributacaoItem) on the rules these registers hold.
''' </summary>
Public Class FiscalcadTests
    ''' <summary>
    ''' Shows the new screen owned by MainWindow() inside Mensagens, the same wrapper every step
    ''' that may raise messages goes through. IsDisposed is checked because a screen that closed
    ''' itself while loading would otherwise fail later with a less clear error.
    ''' </summary>
    Private Shared Function Abre(Of T As {Form, New})() As Form
        Assert.True(Login("admin", "admin"))
        Dim f As New T
        Mensagens(Sub() f.Show(MainWindow()))
        Assert.False(f.IsDisposed)
        Return f
    End Function

    ''' <summary>
    ''' Appends the first 8 hex digits of a new GUID to the prefix, e.g. "Uso 3f2a9c1b", so each run
    ''' writes names that no earlier run left in the tables. The duplicate-name refusals below
    ''' depend on the first save being new.
    ''' </summary>
    Private Shared Function Unico(prefixo As String) As String
        Return prefixo & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Compares FormattedValue text, so values match as the grid shows them. Returns Nothing when
    ''' no row matches, which the tests pair with Assert.Null to prove a row is absent.
    ''' </summary>
    Private Shared Function Linha(f As Form, grade As String, coluna As String, valor As String) As DataGridViewRow
        Return CType(f.Controls(grade), DataGridView).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells(coluna).FormattedValue.ToString = valor)
    End Function


    ''' <summary>Opens the field's list (as the arrow key does) and picks the row whose first column reads valor.</summary>
    Private Shared Function Escolhe(f As Form, campo As String, valor As String) As List(Of String)
        ' Everything runs in one Mensagens call. ClickDown on the field fills fgBrowse. The
        ' current cell is then set to the first row whose column 0 reads valor; First throws,
        ' failing the test, if the list lacks it. Enter sent through fgBrowse_KeyDown makes the
        ' pick, which fills the field and the dependent fields the screen sets, such as Grupo or
        ' CRTNr.
        Return Mensagens(Sub()
                             Chama(f, "ClickDown", f.Controls(campo))
                             Dim g = CType(f.Controls("fgBrowse"), DataGridView)
                             g.CurrentCell = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells(0).FormattedValue.ToString = valor).Cells(0)
                             Chama(f, "fgBrowse_KeyDown", g, New KeyEventArgs(Keys.Enter))
                         End Sub)
    End Function

    ''' <summary>F5 of the old-style screens: their UPDateForm.</summary>
    Private Shared Function Salva(f As Form) As List(Of String)
        ' Calls UPDateForm directly rather than sending the key. The returned list lets each test
        ' assert the exact save or refusal text, or an empty list for a save that raises no
        ' message.
        Return Mensagens(Sub() Chama(f, "UPDateForm"))
    End Function

    <Fact>
    Sub UsosIncluiRecusaDuplicadoEEdita()
        ' novo is saved only after the double-click has loaded the record, so that save must
        ' rename row nr rather than add a row; the query by number checks this.
        Dim nome = Unico("Uso"), novo = nome & "B"
        Using f = Abre(Of AGE.Usos)()
            ' An empty list is the silent success. The number is then read back from the table by
            ' name, since no message carries it.
            Assert.Empty(Grava(f, "Uso", nome))
            Dim nr = Consulta("Select UsoNr From CFOPUso Where Uso=@p0", nome)
            Assert.NotNull(Linha(f, "dgdados", "Uso", nome))
            Assert.Null(Linha(f, "dgdados", "Uso", "Todos"))
            ' Saving the same name again is refused, and the message quotes the existing number,
            ' so no second row appears.
            Assert.Equal({"Uso já cadastrad0 com o nº " & nr}, Grava(f, "Uso", nome))
            ' The double-click loads the row into the editor. UsoNr holding nr is what turns the
            ' next Grava into an update.
            Chama(f, "DG_DblClick", Linha(f, "dgdados", "Uso", nome))
            Assert.Equal(nr.ToString, f.Controls("UsoNr").Text)
            Assert.Empty(Grava(f, "Uso", novo))
            Assert.Equal(novo, Consulta("Select Uso From CFOPUso Where UsoNr=@p0", nr))
            ' Removes the test row by number; this runs only when every assert above passed.
            Consulta("Delete From CFOPUso Where UsoNr=@p0", nr)
        End Using
    End Sub

    <Fact>
    Sub CFOPIncluiPorDestinoRecusaRegraRepetidaEEdita()
        ' Logs in here because the CFOPUso row is inserted before Abre runs.
        Assert.True(Login("admin", "admin"))
        Dim uso = Unico("Uso")
        ' A fresh Uso gives this test its own key combination, so every CFOP rule created below is
        ' new and the Finally can delete them all by UsoNr.
        Dim usoNr = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", uso)
        Try
            Using f = Abre(Of AGE.CFOP)()
                ' Movimento, both regimes, Operacao, Uso and Destino together make up the rule's
                ' key. Grupo is filled from the choices: with Saída, Estadual gives 5 and
                ' Interestadual gives 6.
                Escolhe(f, "Movimento", "Saída")
                Escolhe(f, "RegimeR", "Regime Normal")
                Escolhe(f, "RegimeA", "Regime Normal")
                Escolhe(f, "Operacao", "Venda")
                Escolhe(f, "Uso", uso)
                Escolhe(f, "Destino", "Estadual")
                Assert.Equal("5", f.Controls("Grupo").Text)
                f.Controls("Codigo").Text = "102"
                f.Controls("NATOP").Text = "Venda estadual"
                ' CST ICMS is checked before anything is written. The refusal leaves the form as
                ' typed, so the next steps only add the missing field.
                Assert.Equal({"Necessário informar CST ICMS"}, Salva(f))
                Escolhe(f, "CSTICMS", "00")
                Assert.Equal("Tributada integralmente", f.Controls("DCSTICMS").Text)
                CType(f.Controls("DTICMS"), CheckBox).Checked = True
                Dim msg = Salva(f)
                ' The new number is read back by its key (this Uso, DestinoNr 1) and must match
                ' the insert message. Concat of Grupo 5 and Codigo 102 gives 5102.
                Dim nr = Consulta("Select CFOP From CFOP Where UsoNr=@p0 And DestinoNr=1", usoNr)
                Assert.Equal({"CFOP inserido com o nº " & nr}, msg)
                Assert.Equal("5102", Consulta("Select Concat(Grupo,Codigo) From CFOP Where CFOP=@p0", nr))
                Assert.Equal(1, CInt(Consulta("Select DTICMS From CFOP Where CFOP=@p0", nr)))

                Escolhe(f, "Destino", "Interestadual")
                ' A new Destino is a different key with no rule yet, so the CFOP number clears
                ' while Grupo switches to 6. Saving writes a second rule, 6102, alongside the
                ' first.
                Assert.Equal("", f.Controls("CFOP").Text)
                Assert.Equal("6", f.Controls("Grupo").Text)
                f.Controls("Codigo").Text = "102"
                Escolhe(f, "CSTICMS", "00")
                ' The message is not asserted here; the query below proves the write.
                Salva(f)
                Assert.Equal("6102", Consulta("Select Concat(Grupo,Codigo) From CFOP Where UsoNr=@p0 And DestinoNr=2", usoNr))

                Escolhe(f, "Destino", "Estadual")
                ' Returning to Estadual finds the saved rule and reloads its number and NATOP. The
                ' save is therefore an update, reported with the "gravado" text instead of an
                ' insert number.
                Assert.Equal(nr.ToString, f.Controls("CFOP").Text)
                Assert.Equal("Venda estadual", f.Controls("NATOP").Text)
                f.Controls("NATOP").Text = "Venda de mercadoria"
                Assert.Equal({"CFOP gravado com sucesso."}, Salva(f))
                Assert.Equal("Venda de mercadoria", Consulta("Select NATOP From CFOP Where CFOP=@p0", nr))

                Escolhe(f, "Destino", "Exterior")
                f.Controls("Codigo").Text = "102"
                Escolhe(f, "CSTICMS", "00")
                ' A rule for DestinoNr 3 (Grupo 7, code 101) is written straight to the table
                ' after the screen has already looked up that key, so the save meets a key that is
                ' taken.
                Consulta("Insert Into CFOP (MovimentoNr, CRTRNr, CRTANr, OperacaoNr, UsoNr, DestinoNr, Grupo, Codigo) Values (1, 3, 3, 1, @p0, 3, 7, '101')", usoNr)
                Assert.Equal({"CFOP já cadastrado."}, Salva(f))
                ' The refusal leaves the count at 1, and the screen now shows the stored code 101
                ' in place of the typed 102.
                Assert.Equal(1, CInt(Consulta("Select Count(*) From CFOP Where UsoNr=@p0 And DestinoNr=3", usoNr)))
                Assert.Equal("101", f.Controls("Codigo").Text)
            End Using
        Finally
            ' Deletes the rules before the Uso they reference, and runs even when an assert fails.
            Consulta("Delete From CFOP Where UsoNr=@p0; Delete From CFOPUso Where UsoNr=@p0", usoNr)
        End Try
    End Sub

    ''' <summary>Types the value and leaves the old-style field: its get or callfunction runs.</summary>
    Private Shared Function Sai(f As Form, campo As String, valor As String) As List(Of String)
        ' The text must be in place before ValidControl runs with a fresh CancelEventArgs, since
        ' that call is what runs the field's get or callfunction.
        f.Controls(campo).Text = valor
        Return Mensagens(Sub() Chama(f, "ValidControl", f.Controls(campo), New System.ComponentModel.CancelEventArgs))
    End Function

    ''' <summary>Types the value into the old-style field and leaves it with Tab, as ProcessCmdKey does.</summary>
    Private Shared Function Tab(f As Form, campo As String, valor As String) As List(Of String)
        ' c is captured once, so Focus, the text and SelectNextControl all act on the same
        ' control.
        Dim c = f.Controls(campo)
        Return Mensagens(Sub()
                             c.Focus()
                             c.Text = valor
                             ' The key is set to Return before focus moves forward.
                             ' SelectNextControl is called with forward, tab stops only, nested
                             ' controls and wrap-around, so focus leaves the field to the next one
                             ' in tab order.
                             AGE.AGEDeclares.Mula.key = Keys.Return
                             f.SelectNextControl(c, True, True, False, True)
                         End Sub)
    End Function

    <Fact>
    Sub NCMRecusaDigitosIncluiEditaEExcluiLivre()
        Assert.True(Login("admin", "admin"))
        ' A random 8-digit code passes the screen's length rule. The delete first clears that code
        ' in case an earlier run left it.
        Dim cod = New Random().Next(10000000, 99999999).ToString, nome = Unico("NCM")
        Consulta("Delete From TIPI Where IPICodigo=@p0", cod)
        Using f = Abre(Of AGE.NCM)()
            ' 8471 has 4 digits, yet Tab still moves on to Descricao (asserted), so the digit
            ' count is checked only at save.
            Tab(f, "IPICodigo", "8471")
            Assert.True(f.Controls("Descricao").Focused)
            f.Controls("Descricao").Text = nome
            ' The refusal names the accepted lengths, 8 or 2 digits. The query by description then
            ' proves nothing was written.
            Assert.Equal({"NCM necessita ter no mínimo 8 digitos, ou 2."}, Salva(f))
            Assert.Null(Consulta("Select IPICodigo From TIPI Where Descricao=@p0", nome))
            Tab(f, "IPICodigo", cod)
            f.Controls("Descricao").Text = nome
            f.Controls("AIPI").Text = "5"
            ' Two calls of CLKTPAIPI leave TPAIPI stored as "$", the type asserted together with
            ' the rate below.
            Chama(f, "CLKTPAIPI") : Chama(f, "CLKTPAIPI")
            Assert.Empty(Salva(f))
            Assert.Equal(nome, Consulta("Select Descricao From TIPI Where IPICodigo=@p0", cod))
            ' Concat renders the decimal AIPI with a point, e.g. "5.0000". Replacing the point
            ' with a comma lets the compare hold whatever separator comes back.
            Assert.Equal("5,0000 $", Consulta("Select Concat(AIPI,' ',TPAIPI) From TIPI Where IPICodigo=@p0", cod).ToString.Replace(".", ","))
            ' A successful save clears the form, so the Tab on the code must reload the
            ' description from the table.
            Assert.Equal("", f.Controls("Descricao").Text)
            Tab(f, "IPICodigo", cod)
            Assert.Equal(nome, f.Controls("Descricao").Text)
            f.Controls("Descricao").Text = nome & " B"
            Assert.Empty(Salva(f))
            Assert.Equal(nome & " B", Consulta("Select Descricao From TIPI Where IPICodigo=@p0", cod))
            ' A product using the NCM must block deletion. Sai leaves the code field so the record
            ' is loaded before DeleteForm.
            Consulta("Insert Into Produto (Codigo, IPICodigo) Values (@p0, @p1)", nome, cod)
            Try
                Sai(f, "IPICodigo", cod)
                ' Yes answers the confirmation. The second message is the refusal naming the
                ' product, and the TIPI row stays.
                Assert.Equal({"Deseja realmente excluir o NCM?", "Produto " & nome & " possui este NCM."},
                             Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                Assert.NotNull(Consulta("Select IPICodigo From TIPI Where IPICodigo=@p0", cod))
            Finally
                ' The product is removed even when an assert fails, so the second DeleteForm can
                ' delete the NCM.
                Consulta("Delete From Produto Where Codigo=@p0", nome)
            End Try
            Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes)
            Assert.Null(Consulta("Select IPICodigo From TIPI Where IPICodigo=@p0", cod))
        End Using
    End Sub

    <Fact>
    Sub UFICMSGravaAliquotasDosParesDeUFsERecusaUFInexistente()
        Assert.True(Login("admin", "admin"))
        ' Clears AC as origin so the screen starts with no stored rates, which the DBNull check
        ' below relies on.
        Consulta("Delete From ICMSUF Where UFR='AC'")
        Try
            Using f = Abre(Of AGE.UFICMS)()
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                ' Finds a destination line by its UFA value; First throws if a UF is missing from
                ' the grid.
                Dim celula = Function(uf As String, col As String) g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("UFA").Value = uf).Cells(col)
                ' The grid lists 27 destination UFs.
                Assert.Equal(27, g.Rows.Count)
                ' ZZ is not a UF: the field is emptied and the rate columns stay read-only. No
                ' rate can be typed until a valid origin is entered.
                Tab(f, "UFR", "ZZ")
                Assert.Equal("", f.Controls("UFR").Text)
                Assert.True(g.Columns("AICMSC").ReadOnly)
                Tab(f, "UFR", "AC")
                Assert.False(g.Columns("AICMSC").ReadOnly)
                ' AICMSIP is one field for the whole origin, but it is stored on each saved pair:
                ' AC to SP reads back as 12, 17 and 4.
                f.Controls("AICMSIP").Text = "4"
                celula("AC", "AICMSC").Value = 17D
                celula("SP", "AICMSC").Value = 12D
                ' AC to AC gets only AICMSC. Its AICMSN is asserted as DBNull after the save, so a
                ' blank cell is stored as NULL rather than zero.
                celula("SP", "AICMSN").Value = 17D
                Assert.Empty(Salva(f))
                Assert.Equal("", f.Controls("UFR").Text)
                Assert.Equal("12.00 17.00 4.00", Consulta("Select Concat(AICMSC,' ',AICMSN,' ',AICMSIP) From ICMSUF Where UFR='AC' And UFA='SP'"))
                Assert.Equal(17D, CDec(Consulta("Select AICMSC From ICMSUF Where UFR='AC' And UFA='AC'")))
                Assert.Equal(DBNull.Value, Consulta("Select AICMSN From ICMSUF Where UFR='AC' And UFA='AC'"))
                ' Reloading AC shows the stored AC to SP rate and AICMSIP formatted as "4,00".
                ' Changing that one cell and saving updates the pair to 7.
                Tab(f, "UFR", "AC")
                Assert.Equal(12D, CDec(celula("SP", "AICMSC").Value))
                Assert.Equal("4,00", f.Controls("AICMSIP").Text)
                celula("SP", "AICMSC").Value = 7D
                Assert.Empty(Salva(f))
                Assert.Equal(7D, CDec(Consulta("Select AICMSC From ICMSUF Where UFR='AC' And UFA='SP'")))
            End Using
        Finally
            Consulta("Delete From ICMSUF Where UFR='AC'")
        End Try
    End Sub

    <Fact>
    Sub IncentivosGravaPorUFDeDestinoEApagaAsLinhasVazias()
        Assert.True(Login("admin", "admin"))
        ' A random NCM is written as a TIPI row so the NCM field finds a description. It is
        ' deleted first in case an earlier run left it.
        Dim cod = New Random().Next(10000000, 99999999).ToString
        Consulta("Delete From TIPI Where IPICodigo=@p0; Insert Into TIPI (IPICodigo, Descricao) Values (@p0, 'NCM de teste')", cod)
        Try
            Using f = Abre(Of AGE.Incentivos)()
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                Dim celula = Function(uf As String, col As String) g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("UFA").Value = uf).Cells(col)
                ' Regime Normal sets CRTNr 3, the regime key of every incentive row written here.
                Escolhe(f, "Regime", "Regime Normal")
                Assert.Equal("3", f.Controls("CRTNr").Text)
                Tab(f, "UFR", "SP")
                ' With the regime, the origin UF and a known NCM all set, the NCM description
                ' loads and the grid is enabled.
                Tab(f, "IPICodigo", cod)
                Assert.Equal("NCM de teste", f.Controls("NDescricao").Text)
                Assert.True(g.Enabled)
                ' MG gets a base reduction and an MVA, RJ only the exempt flag; every other
                ' destination line stays empty.
                celula("MG", "RB").Value = 10D
                celula("MG", "MVA").Value = 40D
                celula("RJ", "Isento").Value = True
                Assert.Empty(Salva(f))
                Assert.Equal("10.0000 40.0000 0", Consulta("Select Concat(RB,' ',MVA,' ',Isento) From ICMSIncentivos Where CRTNr=3 And UFR='SP' And IPICodigo=@p0 And UFA='MG'", cod))
                Assert.Equal(1, CInt(Consulta("Select Isento From ICMSIncentivos Where CRTNr=3 And UFR='SP' And IPICodigo=@p0 And UFA='RJ'", cod)))
                ' Only the two filled lines were written: MG as 10, 40 and not exempt, and RJ as
                ' exempt.
                Assert.Equal(2, CInt(Consulta("Select Count(*) From ICMSIncentivos Where IPICodigo=@p0", cod)))
                Escolhe(f, "Regime", "Regime Normal")
                Tab(f, "UFR", "SP")
                Tab(f, "IPICodigo", cod)
                Assert.Equal(40D, CDec(celula("MG", "MVA").Value))
                ' Clearing both values of MG leaves its line empty. Saving then removes its row
                ' instead of keeping zeros, so the count drops from 2 to 1 and only RJ is left.
                celula("MG", "RB").Value = DBNull.Value
                celula("MG", "MVA").Value = DBNull.Value
                Assert.Empty(Salva(f))
                Assert.Equal(1, CInt(Consulta("Select Count(*) From ICMSIncentivos Where IPICodigo=@p0", cod)))
            End Using
        Finally
            ' Deletes the incentives before the TIPI row they refer to.
            Consulta("Delete From ICMSIncentivos Where IPICodigo=@p0; Delete From TIPI Where IPICodigo=@p0", cod)
        End Try
    End Sub

    <Fact>
    Sub MSGFiscalIncluiEditaEExcluiLivre()
        Assert.True(Login("admin", "admin"))
        ' The code is "M" plus 9 random digits, e.g. "M482913075", so the first save is an insert.
        Dim cod = "M" & New Random().Next(100000000, 999999999).ToString, texto = Unico("Mensagem")
        Using f = Abre(Of AGE.MSGFiscal)()
            Tab(f, "CDMSGFiscal", cod)
            f.Controls("MSGFiscal").Text = texto
            ' F5 as the user presses it: saving needs the user's rights on the form, read when it is activated.
            Chama(f, "MSGFiscal_Activated", f, EventArgs.Empty)
            ' F5 through TeclasAcao saves without any message and clears the code field.
            Assert.Empty(Mensagens(Sub() Chama(f, "TeclasAcao", Keys.F5)))
            Assert.Equal(texto, Consulta("Select MsgFiscal From MSGFiscal Where CDMSGFiscal=@p0", cod))
            Assert.Equal("", f.Controls("CDMSGFiscal").Text)
            ' Tab on the saved code reloads its text, so the UPDateForm that follows updates the
            ' same message.
            Tab(f, "CDMSGFiscal", cod)
            Assert.Equal(texto, f.Controls("MSGFiscal").Text)
            f.Controls("MSGFiscal").Text = texto & " B"
            Assert.Empty(Salva(f))
            Assert.Equal(texto & " B", Consulta("Select MsgFiscal From MSGFiscal Where CDMSGFiscal=@p0", cod))
            ' An adjustment that uses the message blocks deletion. SCOPE_IDENTITY returns the
            ' adjustment's number, which the refusal quotes and the cleanup uses.
            Dim nr = Consulta("Insert Into AjusteTributacao (MovimentoNr, CRTRNr, CRTANr, CDMSGFiscal) Values (1, 3, 3, @p0); Select SCOPE_IDENTITY()", cod)
            Try
                Tab(f, "CDMSGFiscal", cod)
                ' Unlike the NCM and unit screens, no confirmation comes first; the refusal is the
                ' only message.
                Assert.Equal({$"Ajuste de tributação nº {nr} usa esta mensagem."}, Mensagens(Sub() Chama(f, "DeleteForm")))
                Assert.NotNull(Consulta("Select CDMSGFiscal From MSGFiscal Where CDMSGFiscal=@p0", cod))
            Finally
                Consulta("Delete From AjusteTributacao Where AjusteNr=@p0", nr)
            End Try
            Tab(f, "CDMSGFiscal", cod)
            ' Once the adjustment is gone, F7 through TeclasAcao deletes the message with no
            ' messages raised.
            Assert.Empty(Mensagens(Sub() Chama(f, "TeclasAcao", Keys.F7)))
            Assert.Null(Consulta("Select CDMSGFiscal From MSGFiscal Where CDMSGFiscal=@p0", cod))
        End Using
    End Sub

    <Fact>
    Sub UNFiscalIncluiEditaPelaListaEExcluiLivre()
        Assert.True(Login("admin", "admin"))
        ' The reduced unit is "T" plus 5 random digits.
        Dim un = "T" & New Random().Next(10000, 99999).ToString, nome = Unico("Unidade")
        Using f = Abre(Of AGE.UNFiscal)()
            Dim g = CType(f.Controls("FGrade"), DataGridView)
            ' cmdIns_Click serves both insert and update. The second call follows a pick from the
            ' grid, and the count of 1 afterwards proves it did not add a row.
            Dim grava = Sub() Chama(f, "cmdIns_Click", f.Controls("cmdIns"), EventArgs.Empty)
            Dim escolhe = Sub()
                              ' Selects the unit's cell by value and sends Enter through
                              ' FGrade_KeyDown, which loads the unit into the fields.
                              g.CurrentCell = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("UReduzida").Value = un).Cells("UReduzida")
                              Chama(f, "FGrade_KeyDown", g, New KeyEventArgs(Keys.Enter))
                          End Sub
            f.Controls("UReduzida").Text = un
            f.Controls("Medida").Text = nome
            Assert.Empty(Mensagens(grava))
            Assert.Equal(nome, Consulta("Select Medida From UNMedida Where UReduzida=@p0", un))
            Assert.Equal("", f.Controls("UReduzida").Text)
            escolhe()
            Assert.Equal(nome, f.Controls("Medida").Text)
            f.Controls("Medida").Text = nome & " B"
            Assert.Empty(Mensagens(grava))
            Assert.Equal(nome & " B", Consulta("Select Medida From UNMedida Where UReduzida=@p0", un))
            Assert.Equal(1, g.Rows.Cast(Of DataGridViewRow).Count(Function(r) r.Cells("UReduzida").Value = un))
            ' A product using the unit must make the Delete key on the grid refuse after the
            ' confirmation is answered Yes.
            Consulta("Insert Into Produto (Codigo, UReduzida) Values (@p0, @p1)", nome, un)
            Try
                escolhe()
                Assert.Equal({"Deseja realmente excluir a Unidade?", $"Produto {nome}, possuí esta Unidade"},
                             Mensagens(Sub() Chama(f, "FGrade_KeyDown", g, New KeyEventArgs(Keys.Delete)), DialogResult.Yes))
                Assert.NotNull(Consulta("Select UReduzida From UNMedida Where UReduzida=@p0", un))
            Finally
                Consulta("Delete From Produto Where Codigo=@p0", nome)
            End Try
            escolhe()
            ' With the product gone, the same key deletes both the table row and the grid line.
            Mensagens(Sub() Chama(f, "FGrade_KeyDown", g, New KeyEventArgs(Keys.Delete)), DialogResult.Yes)
            Assert.Null(Consulta("Select UReduzida From UNMedida Where UReduzida=@p0", un))
            Assert.Equal(0, g.Rows.Cast(Of DataGridViewRow).Count(Function(r) r.Cells("UReduzida").Value = un))
        End Using
    End Sub

    <Fact>
    Sub IndPresIncluiRecusaDuplicadaEEdita()
        Dim nome = Unico("Transação")
        Using f = Abre(Of AGE.IndPres)()
            ' Grava takes alternating field and value pairs. An empty IndPres is refused with
            ' "Necessário informar." and nothing is written.
            Assert.Equal({"Necessário informar."}, Grava(f, "Transacao", nome, "IndPres", ""))
            ' This save also gives CNPJIntTran. The repeat below omits it and is still refused
            ' because of the duplicate name.
            Assert.Empty(Grava(f, "Transacao", nome, "IndPres", "1", "CNPJIntTran", "12345678000190"))
            Dim nr = Consulta("Select TransacaoNr From IndPres Where Transacao=@p0", nome)
            Assert.NotNull(Linha(f, "dgdados", "Transacao", nome))
            Assert.Equal({"Transacao já cadastrada com o nº " & nr}, Grava(f, "Transacao", nome, "IndPres", "1"))
            ' The double-click loads the row, so a Grava that changes only IndPres updates that
            ' number to 4.
            Chama(f, "DG_DblClick", Linha(f, "dgdados", "Transacao", nome))
            Assert.Equal(nr.ToString, f.Controls("TransacaoNr").Text)
            Assert.Empty(Grava(f, "IndPres", "4"))
            Assert.Equal(4, CInt(Consulta("Select IndPres From IndPres Where TransacaoNr=@p0", nr)))
            ' Del on the list: refused while an order carries the indicator.
            Dim pedido = New Random().Next(100000000, 999999999)
            ' An order in series 9 with a random number carries the indicator. The refusal then
            ' quotes it as Serie-PedidoNr.
            Consulta("Insert Into PedidoCompra (Serie, PedidoNr, PVendaNr, MovimentoNr, TransacaoNr) Values (9, @p0, 1, 0, @p1)", pedido, nr)
            Try
                Assert.Equal({"Confirma exclusão do Indicador de Presença?", $"Pedido de Compra 9-{pedido}, contém este Indicador"},
                             Mensagens(Sub() Chama(f, "RemoveRow", Linha(f, "dgdados", "Transacao", nome)), DialogResult.Yes))
                Assert.NotNull(Consulta("Select TransacaoNr From IndPres Where TransacaoNr=@p0", nr))
            Finally
                Consulta("Delete From PedidoCompra Where Serie=9 And PedidoNr=@p0", pedido)
            End Try
            ' With the order deleted, RemoveRow answered Yes removes the row both from the table
            ' and from the list.
            Mensagens(Sub() Chama(f, "RemoveRow", Linha(f, "dgdados", "Transacao", nome)), DialogResult.Yes)
            Assert.Null(Consulta("Select TransacaoNr From IndPres Where TransacaoNr=@p0", nr))
            Assert.Null(Linha(f, "dgdados", "Transacao", nome))
        End Using
    End Sub

    <Fact>
    Sub CadContadoresTrocaSerieENumeroDeDoisContadores()
        Assert.True(Login("admin", "admin"))
        ' doc2 is doc1 plus "B", so the StartsWith count below covers both of this test's
        ' counters.
        Dim doc1 = "T" & Guid.NewGuid.ToString("N").Substring(0, 8), doc2 = doc1 & "B"
        ' Both counters go into PVendaNr 1, Serie 1 and Grupo '4', starting at 10 and 20.
        Consulta("Insert Into Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) Values (1, 1, @p0, 10, @p0, '4'), (1, 1, @p1, 20, @p1, '4')", doc1, doc2)
        Try
            Using f = Abre(Of AGE.CadContadores)()
                ' LoadContadores is given opFiscal as sender, and the two inserted rows must
                ' appear in dgDados after it.
                Chama(f, "LoadContadores", f.Controls("opFiscal"))
                Dim g = CType(f.Controls("dgDados"), DataGridView)
                ' troca makes no save call: the asserts query the table right after EndEdit, so
                ' committing the cell edit must be what writes the row.
                Dim troca = Sub(doc As String, col As String, valor As Object)
                                Dim c = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("Doc").Value = doc).Cells(col)
                                g.CurrentCell = c
                                ' Typed as the user does: the cell's editor opens, takes the text and closes.
                                Assert.True(g.BeginEdit(True))
                                g.EditingControl.Text = valor.ToString
                                g.EndEdit()
                            End Sub
                Assert.Equal(2, g.Rows.Cast(Of DataGridViewRow).Count(Function(r) r.Cells("Doc").Value.ToString.StartsWith(doc1)))
                troca(doc1, "Contador", 55D)
                troca(doc2, "Serie", "2")
                Assert.Equal(55, CInt(Consulta("Select Contador From Contadores Where Doc=@p0", doc1)))
                Assert.Equal(2, CInt(Consulta("Select Serie From Contadores Where Doc=@p0", doc2)))
                ' doc1 keeps Serie 1, so the Serie change made on doc2 touched only doc2's row.
                Assert.Equal(1, CInt(Consulta("Select Serie From Contadores Where Doc=@p0", doc1)))
            End Using
        Finally
            Consulta("Delete From Contadores Where Doc In (@p0, @p1)", doc1, doc2)
        End Try
    End Sub

    ''' <summary>Opens the field's look-up list with Down and picks the row with Down and Return, keys through the screen's ProcessCmdKey and the list's own handler.</summary>
    Private Shared Sub EscolheComTeclas(f As Form, campo As String, descidas As Integer)
        Dim lista = f.Controls("fgBrowse")
        f.Controls(campo).Focus()
        ' Down on the field must open fgBrowse (asserted), the step Escolhe reaches by calling
        ' ClickDown directly.
        Tecla(f.Controls(campo), Keys.Down)
        Assert.True(lista.Visible)
        ' Each Down moves one row; with descidas at 0, the row that is current when the list opens
        ' is taken.
        For i = 1 To descidas : Tecla(lista, Keys.Down) : Next
        ' Return must pick without raising a message and hide the list.
        Assert.Empty(Mensagens(Sub() Tecla(lista, Keys.Return)))
        Assert.False(lista.Visible)
    End Sub

    <Fact>
    Sub ListaDeEscolhaLevaAoCampoSeguinte()
        Assert.True(Login("admin", "admin"))
        Using f = Abre(Of AGE.OperacaoEventos)()
            Tab(f, "PVendaNr", "1")
            EscolheComTeclas(f, "Operacao", 0)
            ' After Operacao is picked, focus must land on Uso, the next field.
            Assert.Equal("Uso", f.ActiveControl.Name)
            Tecla(f.ActiveControl, Keys.Return)
        End Using
        Using f = Abre(Of AGE.Incentivos)()
            ' Two Downs reach the entry that sets CRTNr to 3, and focus then moves on to UFR.
            EscolheComTeclas(f, "Regime", 2)
            Assert.Equal("3", f.Controls("CRTNr").Text)
            Assert.Equal("UFR", f.ActiveControl.Name)
        End Using
    End Sub

    <Fact>
    Sub OperacaoEventosGravaNaEmpresaEEmTodas()
        Assert.True(Login("admin", "admin"))
        Dim uso = Unico("Uso")
        Dim usoNr = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", uso)
        ' A second PVenda, named with the same unique text, gives the all-branches save another
        ' branch to write to. Its number is used by the asserts and the cleanup.
        Dim pv = Consulta("Insert Into PVenda (PVenda, NomeCurto) Values (@p0, 'Outra'); Select SCOPE_IDENTITY()", uso)
        Try
            Using f = Abre(Of AGE.OperacaoEventos)()
                Tab(f, "PVendaNr", "1")
                Assert.Equal("Empresa", f.Controls("PVenda").Text)
                ' Picking Saída fills FinalidadeNr with 1, which is stored with the row as the
                ' first value in the Concat below.
                Escolhe(f, "Movimento", "Saída")
                Assert.Equal("1", f.Controls("FinalidadeNr").Text)
                Escolhe(f, "Operacao", "Venda")
                Escolhe(f, "Uso", uso)
                ' grava maps a button name to its handler, passing the button as sender:
                ' GravarOperacao calls UpOperacao, and any other name calls UpEmpresas.
                Dim grava = Function(botao As String) Mensagens(Sub() Chama(f, If(botao = "GravarOperacao", "UpOperacao", "UpEmpresas"), f.Controls(botao)))
                Assert.Equal({"Necessário informar.: Perfil"}, grava("GravarOperacao"))
                f.Controls("CDPerfil").Text = "A"
                CType(f.Controls("GeraFinanceiro"), CheckBox).Checked = True
                CType(f.Controls("GeraComissao"), CheckBox).Checked = True
                Assert.Equal({"Operação gravada com sucesso."}, grava("GravarOperacao"))
                ' "1 1 0 1" reads as FinalidadeNr 1, GeraFinanceiro 1, GeraFrete 0 and
                ' GeraComissao 1, written for branch 1 only. The next query proves the other
                ' branch got nothing.
                Assert.Equal("1 1 0 1", Consulta("Select Concat(FinalidadeNr,' ',GeraFinanceiro,' ',GeraFrete,' ',GeraComissao) From OperacaoEvento Where PVendaNr=1 And UsoNr=@p0 And MovimentoNr=1", usoNr))
                Assert.Null(Consulta("Select PVendaNr From OperacaoEvento Where PVendaNr=@p0", pv))
                ' Retyping the keys reloads the stored row, so GeraComissao comes back checked.
                Tab(f, "PVendaNr", "1")
                Escolhe(f, "Movimento", "Saída")
                Escolhe(f, "Operacao", "Venda")
                Escolhe(f, "Uso", uso)
                Assert.True(CType(f.Controls("GeraComissao"), CheckBox).Checked)
                CType(f.Controls("GeraFrete"), CheckBox).Checked = True
                ' UpEmpresas also writes the row for the new branch. The asserts expect two rows
                ' for this Uso with GeraFrete 1, and the new branch carrying GeraComissao 1 as
                ' well.
                Assert.Equal({"Operação gravada com sucesso."}, grava("GravarEmpresas"))
                Assert.Equal(2, CInt(Consulta("Select Count(*) From OperacaoEvento Where UsoNr=@p0 And GeraFrete=1", usoNr)))
                Assert.Equal(1, CInt(Consulta("Select GeraComissao From OperacaoEvento Where PVendaNr=@p1 And UsoNr=@p0", usoNr, pv)))
            End Using
        Finally
            ' Deletes the events before the Uso and the branch they reference.
            Consulta("Delete From OperacaoEvento Where UsoNr=@p0; Delete From CFOPUso Where UsoNr=@p0; Delete From PVenda Where PVendaNr=@p1", usoNr, pv)
        End Try
    End Sub

    ''' <summary>Types the value and leaves the dictionary screen's field: its Get or callfunction runs.</summary>
    Private Shared Function Digita(f As Form, campo As String, valor As String) As List(Of String)
        ' Find with True searches nested containers, so fields inside panels are found; First
        ' throws if none matches.
        Dim c = f.Controls.Find(campo, True).First
        c.Text = valor
        ' VDActiveControl runs for the changed control, and the messages it raises are returned.
        Return Mensagens(Sub() OForm.Funcs.VDActiveControl(c))
    End Function

    <Fact>
    Sub AjusteTributacaoPedeIdentificadorGravaRecusaRepetidoEditaEExclui()
        Assert.True(Login("admin", "admin"))
        ' grupo is a random 6-digit group number and also the key the cleanup deletes by.
        Dim ref = Unico("Ajuste"), grupo = New Random().Next(100000, 999999).ToString
        Using f = Abre(Of AGE.AjusteTributacao)()
            Dim identifica = Sub()
                                 Digita(f, "Regimer", "Regime Normal")
                                 Digita(f, "Regimea", "Regime Normal")
                                 f.Controls("GrupoNr").Text = grupo
                                 Digita(f, "UFR", "SP")
                             End Sub
            ' Movimento already reads Saída before anything is chosen.
            Assert.Equal("Saída", f.Controls("Movimento").Text)
            Digita(f, "Regimer", "Regime Normal")
            Assert.Equal("3", f.Controls("CRTRNr").Text)
            Digita(f, "Regimea", "Regime Normal")
            Digita(f, "UFR", "SP")
            f.Controls("CSTICMS").Text = "20"
            ' With only the regimes and the origin UF, the save is refused with one message
            ' listing, joined by CR, the identifiers an adjustment needs. Supplying only GrupoNr,
            ' as identifica does, gets past this check.
            Assert.Equal("Identificadores míninos para compor um Ajuste." & vbCr & "UF de destino" & vbCr & "NCM" & vbCr & "Parceiro" & vbCr & "Grupo",
                         Salva(f).Single())
            identifica()
            f.Controls("Referencia").Text = ref
            Dim msg = Salva(f)
            Dim nr = Consulta("Select AjusteNr From AjusteTributacao Where Referencia=@p0", ref)
            Assert.Equal({"Ajuste gravado com nº " & nr}, msg)
            Try
                ' The keys left unchosen (InscricaoNr, OperacaoNr, UsoNr) are stored as -1, next
                ' to Movimento 1, both regimes 3, UF SP and CST 20.
                Assert.Equal("1 3 3 SP -1 -1 -1 20", Consulta("Select Concat(MovimentoNr,' ',CRTRNr,' ',CRTANr,' ',UFR,' ',InscricaoNr,' ',OperacaoNr,' ',UsoNr,' ',CSTICMS) From AjusteTributacao Where AjusteNr=@p0", nr))
                ' The save clears the form. identifica then finds the stored adjustment by the
                ' same keys and shows its number and the description of CST 20.
                Assert.Equal("", f.Controls("GrupoNr").Text)
                identifica()
                Assert.Equal(nr.ToString, f.Controls("AjusteNr").Text)
                Assert.Equal("Com redução de base de cálculo", f.Controls("DCSTICMS").Text)
                f.Controls("CSTICMS").Focus()
                f.Controls("CSTICMS").Text = "51"
                ' The CST changed to 51 with the field focused is saved to the same row, with no
                ' message.
                Assert.Empty(Salva(f))
                Assert.Equal("51", Consulta("Select CSTICMS From AjusteTributacao Where AjusteNr=@p0", nr))
                Digita(f, "AjusteNr", nr.ToString)
                ' Loading by number shows GrupoNr with group separators, as ToString("N0") gives
                ' under the current culture, e.g. 123456 as "123.456" or "123,456".
                Assert.Equal(CInt(grupo).ToString("N0"), f.Controls("GrupoNr").Text)
                f.Controls("AjusteNr").Text = ""
                ' Clearing only the number turns the save into an insert with the same keys. It is
                ' refused, and the existing number appears in parentheses.
                Assert.Equal({$"Já existe um Ajuste para estes dados.({nr})"}, Salva(f))
                Digita(f, "AjusteNr", nr.ToString)
                Assert.Equal({"Ajuste excluído com sucesso."}, Mensagens(Sub() Chama(f, "DeleteForm")))
                Assert.Null(Consulta("Select AjusteNr From AjusteTributacao Where AjusteNr=@p0", nr))
            Finally
                ' Removes whatever the test left, by its unique group, even when an assert failed.
                Consulta("Delete From AjusteTributacao Where GrupoNr=@p0", grupo)
            End Try
        End Using
    End Sub

    <Fact>
    Sub SEFAZEventosIncluiEditaEExcluiLivre()
        Assert.True(Login("admin", "admin"))
        ' Event codes are drawn from 900000 to 999999.
        Dim cod = New Random().Next(900000, 999999).ToString, nome = Unico("Evento")
        Using f = Abre(Of AGE.SEFAZEventos)()
            Dim g = CType(f.Controls("FGrade"), DataGridView)
            Dim grava = Function() Mensagens(Sub() Chama(f, "cmdIns_Click", f.Controls("cmdIns"), EventArgs.Empty))
            Dim seleciona = Sub()
                              g.CurrentCell = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("Codigo").Value.ToString = cod).Cells("Codigo")
                              ' CellDoubleClick is sent for column 0 of the current cell's row,
                              ' which loads the event into the fields.
                              Chama(f, "FGrade_CellDoubleClick", g, New DataGridViewCellEventArgs(0, g.CurrentCell.RowIndex))
                          End Sub
            f.Controls("Codigo").Text = cod
            f.Controls("Descricao").Text = nome
            ' Without an action the save is refused, naming the missing field.
            Assert.Equal({"Necessário informar.: Ação"}, grava())
            ' Picking "Carta de correção" sets AcaoNr to 2, which is stored as Acao.
            Escolhe(f, "DAcao", "Carta de correção")
            Assert.Equal("2", f.Controls("AcaoNr").Text)
            Assert.Empty(grava())
            Assert.Equal(nome & " 2", Consulta("Select Concat(Descricao,' ',Acao) From SEFAZEventos Where Codigo=@p0", cod))
            seleciona()
            Assert.Equal(nome, f.Controls("Descricao").Text)
            f.Controls("Descricao").Text = nome & " B"
            Assert.Empty(grava())
            Assert.Equal(nome & " B", Consulta("Select Descricao From SEFAZEventos Where Codigo=@p0", cod))
            ' A document event with series 'T' and number cod references the code. The refusal
            ' then quotes it as "T-" plus the code.
            Consulta("Insert Into NFEventos (PVendaNr, ComprovanteSerie, ComprovanteNr, Evento) Values (1, 'T', @p0, @p0)", cod)
            Try
                seleciona()
                Assert.Equal({"Deseja realmente excluir o Evento?", $"Documento T-{cod} registra este evento."},
                             Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes))
                Assert.NotNull(Consulta("Select Codigo From SEFAZEventos Where Codigo=@p0", cod))
            Finally
                Consulta("Delete From NFEventos Where Evento=@p0", cod)
            End Try
            seleciona()
            Mensagens(Sub() Chama(f, "DeleteForm"), DialogResult.Yes)
            Assert.Null(Consulta("Select Codigo From SEFAZEventos Where Codigo=@p0", cod))
        End Using
    End Sub

    <Fact>
    Sub SEFAZRetornosIncluiPorDocumentoEEdita()
        Assert.True(Login("admin", "admin"))
        Dim cod = "T" & New Random().Next(100000, 999999).ToString, texto = Unico("Retorno")
        Try
            Using f = Abre(Of AGE.SEFAZRetornos)()
                Dim g = CType(f.Controls("FGrade"), DataGridView)
                Dim grava = Function() Mensagens(Sub() Chama(f, "cmdIns_Click", f.Controls("cmdIns"), EventArgs.Empty))
                ' Picking Nota Fiscal Eletrônica sets EventoNr 1. The stored rows are read back by
                ' Evento and Codigo together.
                Escolhe(f, "Evento", "Nota Fiscal Eletrônica")
                Assert.Equal("1", f.Controls("EventoNr").Text)
                f.Controls("Codigo").Focus()
                f.Controls("Codigo").Text = cod
                f.Controls("Mensagem").Text = texto
                ' "Autorizado" is stored as Status 100.
                Escolhe(f, "Status", "Autorizado")
                Assert.Empty(grava())
                Assert.Equal(texto & " 100", Consulta("Select Concat(Mensagem,' ',Status) From SEFAZMsg Where Evento=1 And Codigo=@p0", cod))
                Dim linha = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("Codigo").Value.ToString = cod)
                g.CurrentCell = linha.Cells("Codigo")
                Chama(f, "FGrade_CellDoubleClick", g, New DataGridViewCellEventArgs(0, linha.Index))
                Assert.Equal(texto, f.Controls("Mensagem").Text)
                f.Controls("Mensagem").Text = texto & " B"
                Assert.Empty(grava())
                Assert.Equal(texto & " B", Consulta("Select Mensagem From SEFAZMsg Where Evento=1 And Codigo=@p0", cod))
                ' After switching to MDF-e, the grid must no longer list the code saved under
                ' event 1. IsNot Nothing skips rows whose Codigo cell is empty.
                Escolhe(f, "Evento", "MDF-e")
                Assert.Null(g.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells("Codigo").Value IsNot Nothing AndAlso r.Cells("Codigo").Value.ToString = cod))
            End Using
        Finally
            ' Deletes the code under any event, and runs even when an assert fails.
            Consulta("Delete From SEFAZMsg Where Codigo=@p0", cod)
        End Try
    End Sub

    ''' <summary>
    ''' An order item's tax columns as the orders take them from the fiscal registers: the CFOP rule of the
    ''' keys, the NCM, the rates of the UF pair (each UF's internal rate from its own row), the incentive of
    ''' the sender's regime for the NCM and destination, the adjustment of the keys (over the others); then
    ''' Fiscal.TributacaoItem on 10 units at 100.
    ''' </summary>
    Private Shared Function Tributa(ncm As String, usoNr As Object, contribuinte As Integer, Optional difal As Decimal = 100) As DataRow
        AGE.AUTIOSQL.SetCurDecimal(1)
        Dim t As New DataTable
        ' Returns one row for the rule Saída, regimes 3, Venda, usoNr and DestinoNr 2, with the UF
        ' pair fixed as RR to AP. Each value falls back in order: the adjustment J, then the
        ' incentive I, then the NCM T or the rule C, then 0. AICMS takes AICMSC when @p2 is 1 and
        ' AICMSN otherwise, and is NULL when the pair has no row. J joins only when its UsoNr and
        ' OperacaoNr are -1 or equal the rule's.
        Using c As New SqlClient.SqlCommand("Select 0 Suspenso,'TESTE' Codigo,IsNull(X.AICMSC,0) AICMSIntere,Case When @p2=1 Then X.AICMSC Else X.AICMSN End AICMS,R.AICMSC AICMSRInterna,
            IsNull(A.AICMSC,0) AICMSAInterna,IsNull(J.MVA,IsNull(I.MVA,0)) MVA,IsNull(J.BRICMS,IsNull(I.RB,0)) RB,IsNull(I.FCP,0) FCP,IsNull(I.FCPST,0) FCPST,
            IsNull(I.ICMSCRED,0) ICMSCRED,IsNull(J.AIPI,IsNull(T.AIPI,0)) AIPI,T.TPAIPI,IsNull(T.IBPTAX,0) IBPTAX,C.DTICMS,C.DTIPI,C.DTST,C.DTPIS,C.DTCOFINS,
            C.DIFALTem DTDifal,C.DTIBPTAX,C.BRICMS,C.BRIPI,C.BRST,C.BRPIS,C.BRCOFINS,C.ICMSIPI,C.ICMSBCPIS,C.ICMSBCCOFINS,C.PISIPI,C.COFINSIPI,C.STBCPIS,
            C.STBCCOFINS,IsNull(J.APIS,IsNull(C.APIS,0)) APIS,IsNull(J.ACOFINS,IsNull(C.ACOFINS,0)) ACOFINS,IsNull(C.IPICRED,0) IPICRED,
            IsNull(C.PISCRED,0) PISCRED,IsNull(C.COFINSCRED,0) COFINSCRED,Concat(C.Grupo,C.Codigo) CFOP,IsNull(J.CSTICMS,C.CSTICMS) CSTICMS
            From CFOP C Inner Join TIPI T On T.IPICodigo=@p0 Left Join ICMSUF X On X.UFR='RR' And X.UFA='AP'
            Left Join ICMSUF R On R.UFR='RR' And R.UFA='RR' Left Join ICMSUF A On A.UFR='AP' And A.UFA='AP'
            Left Join ICMSIncentivos I On I.CRTNr=C.CRTRNr And I.UFR='RR' And I.UFA='AP' And I.IPICodigo=@p0
            Left Join AjusteTributacao J On J.MovimentoNr=C.MovimentoNr And J.CRTRNr=C.CRTRNr And J.CRTANr=C.CRTANr And J.UFR='RR' And J.UFA='AP'
              And J.IPICodigo=@p0 And J.UsoNr In (-1,C.UsoNr) And J.OperacaoNr In (-1,C.OperacaoNr)
            Where C.MovimentoNr=1 And C.CRTRNr=3 And C.CRTANr=3 And C.OperacaoNr=1 And C.UsoNr=@p1 And C.DestinoNr=2", ETL.Global.SQLConnect)
            c.Parameters.AddWithValue("@p0", ncm) : c.Parameters.AddWithValue("@p1", usoNr) : c.Parameters.AddWithValue("@p2", contribuinte)
            Using da As New SqlClient.SqlDataAdapter(c) : da.Fill(t) : End Using
        End Using
        ' Adds as Decimal the quantity, price, weight, base and tax-value columns the query does
        ' not return. On the fetched row they start as DBNull.
        For Each n In ("Qtde,Conteudoe,PrecoVenda,PrecoVendido,vDescontoNC,PesoLiquido,PesoBruto,vOriginal,vMercadoria,GPesoLiquido,GPesoBruto,DIFALDestino," &
                       "DIFALOrigem,VIBPTAX,BCIPI,VIPI,BCICMS,VICMS,BCICMSST,VICMSST,BCPIS,VPIS,VRetPIS,BCCOFINS,VCOFINS,VRetCOFINS,VDIFALDESTINO,VDIFALORIGEM," &
                       "VFCPST,VFCP,VIPICRED,VICMSCRED,VPISCRED,VCOFINSCRED").Split(","c) : t.Columns.Add(n, GetType(Decimal)) : Next
        Dim r = t.Rows(0)
        ' 10 units at 100 with no discount give a merchandise value of 1000, the base the asserts
        ' trace.
        r("Qtde") = 10D : r("PrecoVenda") = 100D : r("PrecoVendido") = 100D : r("vDescontoNC") = 0D : r("PesoLiquido") = 1D : r("PesoBruto") = 1D
        Dim remet As New DataTable, adqui As New DataTable
        For Each n In "FSDBCIPI,FSDBCICMS,FSDBCPIS,FSDBCCOFINS".Split(","c) : remet.Columns.Add(n, GetType(Decimal)) : Next
        For Each n In "ARetPIS,RetPIS,ARetCOFINS,RetCOFINS".Split(","c) : adqui.Columns.Add(n, GetType(Decimal)) : Next
        adqui.Columns.Add("ContribuinteICMS", GetType(Boolean))
        ' The sender's row has zero FSDBC values. The buyer's row has no PIS or COFINS retention,
        ' and ContribuinteICMS is true only when contribuinte is 1.
        remet.Rows.Add(0D, 0D, 0D, 0D) : adqui.Rows.Add(0D, 0D, 0D, 0D, contribuinte = 1)
        ' The calculation runs only when AICMS was found. Otherwise the row comes back with a null
        ' AICMS and DBNull value columns, which the first assert of the test relies on.
        If Not IsDBNull(r("AICMS")) Then AGE.Fiscal.TributacaoItem(r, remet.Rows(0), adqui.Rows(0), "Qtde", 0D, difal)
        Return r
    End Function

    <Fact>
    Sub TributacaoItemTomaAliquotasDoParDeUFsIncentivoEAjuste()
        Assert.True(Login("admin", "admin"))
        Dim ncm = New Random().Next(10000000, 99999999).ToString
        Dim usoNr = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", Unico("Uso"))
        ' Clears both UFs' rates so the first call finds none. TIPI gets IPI at 10 %, and the CFOP
        ' rule 6102 gets CST 00, the DT flags, BRICMS 1 and PIS at 1.65.
        Consulta("Delete From ICMSUF Where UFR In ('RR','AP'); Insert Into TIPI (IPICodigo, Descricao, AIPI, TPAIPI) Values (@p0, 'NCM de teste', 10, '%');
                  Insert Into CFOP (MovimentoNr, CRTRNr, CRTANr, OperacaoNr, UsoNr, DestinoNr, Grupo, Codigo, CSTICMS, DTICMS, DTIPI, DTST, DTPIS, DIFALTem, BRICMS, APIS)
                  Values (1, 3, 3, 1, @p1, 2, 6, '102', '00', 1, 1, 1, 1, 1, 1, 1.65)", ncm, usoNr)
        Try
            Dim item = Tributa(ncm, usoNr, 1)
            ' With no RR to AP row, AICMS is null and TributacaoItem was skipped.
            Assert.True(IsDBNull(item("AICMS")))
            ' TributacaoItemValida receives one-row tables holding only the UFs. It must return
            ' False, and the first line of its message names the pair.
            Dim msg = Mensagens(Sub() Assert.False(AGE.Fiscal.TributacaoItemValida(item, Linha(New DataTable, "UFR", "RR"), Linha(New DataTable, "UFA", "AP"))))
            Assert.Equal("ICMS não definido de RR para AP.", msg.Single.Split(Chr(13))(0))

            ' RR to AP is 12 for contributors and 17 for others; RR's internal rate is 17 and AP's
            ' is 18.
            Consulta("Insert Into ICMSUF (UFR, UFA, AICMSC, AICMSN) Values ('RR', 'AP', 12, 17), ('RR', 'RR', 17, 17), ('AP', 'AP', 18, 18)")
            item = Tributa(ncm, usoNr, 1)
            Assert.Equal("6102", item("CFOP"))
            ' For a contributor: base 10 × 100 = 1000, ICMS 12% = 120, IPI 10% = 100, PIS 1.65% =
            ' 16.5. There is no ST without an MVA and no DIFAL for a contributor.
            Assert.Equal(1000D, CDec(item("BCICMS"))) : Assert.Equal(120D, CDec(item("VICMS")))
            Assert.Equal(100D, CDec(item("VIPI"))) : Assert.Equal(16.5D, CDec(item("VPIS")))
            Assert.Equal(0D, CDec(item("VICMSST"))) : Assert.Equal(0D, CDec(item("VDIFALDESTINO")))
            ' A non-contributor takes AICMSN 17, so 1000 × 17% = 170, while the DIFAL starts from
            ' AP's 18 less the interstate 12. The 60 passed here is the destination's share.
            item = Tributa(ncm, usoNr, 0, 60)
            Assert.Equal(170D, CDec(item("VICMS")))
            ' 18 - 12 points of the ICMS base, 60% to the destination.
            Assert.Equal(36D, CDec(item("VDIFALDESTINO"))) : Assert.Equal(24D, CDec(item("VDIFALORIGEM")))

            ' The incentive gives a 10% base reduction, 40 MVA and a 2% ICMS credit for regime 3,
            ' RR to AP, on this NCM.
            Consulta("Insert Into ICMSIncentivos (CRTNr, UFR, IPICodigo, UFA, RB, MVA, ICMSCRED) Values (3, 'RR', @p0, 'AP', 10, 40, 2)", ncm)
            item = Tributa(ncm, usoNr, 1)
            ' 1000 less 10% is 900, and 12% of 900 is 108.
            Assert.Equal(900D, CDec(item("BCICMS"))) : Assert.Equal(108D, CDec(item("VICMS")))
            ' The rule reduces the own ICMS base only (BRICMS 1, BRST 0): ST on 1000 + 40%, at AP's 18%, less the own 108.
            Assert.Equal(1400D, CDec(item("BCICMSST"))) : Assert.Equal(144D, CDec(item("VICMSST")))
            ' The 2% credit is taken on the reduced base: 900 × 2% = 18.
            Assert.Equal(18D, CDec(item("VICMSCRED")))

            ' The adjustment sets MVA 50, PIS 0.65 and CST 20 but no base reduction, so RB still
            ' comes from the incentive.
            Consulta("Insert Into AjusteTributacao (MovimentoNr, CRTRNr, CRTANr, UFR, UFA, IPICodigo, MVA, APIS, CSTICMS) Values (1, 3, 3, 'RR', 'AP', @p0, 50, 0.65, '20')", ncm)
            item = Tributa(ncm, usoNr, 1)
            Assert.Equal("20", item("CSTICMS"))
            ' 1000 × 1.5 = 1500 and 18% = 270, less the own ICMS of 108 (still 12% of 900), gives
            ' 162. PIS falls from 16.5 to 0.65% of 1000 = 6.5.
            Assert.Equal(1500D, CDec(item("BCICMSST"))) : Assert.Equal(162D, CDec(item("VICMSST")))
            Assert.Equal(6.5D, CDec(item("VPIS")))
        Finally
            ' Deletes the adjustment and incentive before the rates, and the rule before its Uso
            ' and NCM.
            Consulta("Delete From AjusteTributacao Where IPICodigo=@p0; Delete From ICMSIncentivos Where IPICodigo=@p0; Delete From ICMSUF Where UFR In ('RR','AP');
                      Delete From CFOP Where UsoNr=@p1; Delete From CFOPUso Where UsoNr=@p1; Delete From TIPI Where IPICodigo=@p0", ncm, usoNr)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-column, one-row table whose only value is the UF, so TributacaoItemValida
    ''' receives a DataRow without a real sender or buyer.
    ''' </summary>
    Private Shared Function Linha(t As DataTable, coluna As String, valor As Object) As DataRow
        t.Columns.Add(coluna) : t.Rows.Add(valor)
        Return t.Rows(0)
    End Function
End Class
