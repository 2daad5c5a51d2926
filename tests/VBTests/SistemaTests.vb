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
End Class
