''' <summary>
''' The stock screens through their own handlers: locations, label types, movements, transfers,
''' counts, requisitions, assembly and disassembly, the stock management search and label printing,
''' and the balance and cost rules they rest on.
''' </summary>
Public Class EstoqueTests
    Private Shared Function Unico(prefixo As String) As String
        Return prefixo & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    Private Shared Function Abre(Of T As {Form, New})() As T
        Dim f As New T
        f.Show(MainWindow())
        Return f
    End Function

    Private Shared Function LinhaGrade(f As Form, coluna As String, valor As Object) As DataGridViewRow
        Return CType(f.Controls("dgdados"), DataGridView).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells(coluna).Value.ToString = valor.ToString)
    End Function

    <Fact>
    Sub LocalIncluiRecusaVazioEDuplicadoENaoExcluiComSaldo()
        Assert.True(Login("admin", "admin"))
        Dim nome = Unico("Local")
        Using f = Abre(Of AGE.EstoqueLocal)()
            Dim grava = Function(texto As String)
                            f.Controls("Local").Text = texto
                            Return Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns")))
                        End Function
            Assert.Equal({"Necessário informar."}, grava(""))
            Assert.Empty(grava(nome))
            Dim nr = Consulta("Select LocalNr From EstoqueLocal Where Local=@p0", nome)
            Assert.NotNull(LinhaGrade(f, "Local", nome))
            Assert.Equal({"Local de Estoque já cadastrado com o nº " & nr}, grava(nome))
            Consulta("Insert Into Estoque (PVendaNr, Ano, ProdutoNr, LocalNr, nLote, EstoqueFisico) Values (1, 0, -1, @p0, '', 0)", nr)
            f.ActiveControl = f.Controls("dgdados")
            Assert.Equal({"Confirma exclusão do local de estoque?", "Existe movimentação de estoque nesse Local"},
                         Mensagens(Sub() Chama(f, "RemoveRow", LinhaGrade(f, "Local", nome)), DialogResult.Yes))
            Consulta("Delete From Estoque Where LocalNr=@p0", nr)
            Mensagens(Sub() Chama(f, "RemoveRow", LinhaGrade(f, "Local", nome)), DialogResult.Yes)
            Assert.Null(Consulta("Select LocalNr From EstoqueLocal Where LocalNr=@p0", nr))
        End Using
    End Sub
End Class
