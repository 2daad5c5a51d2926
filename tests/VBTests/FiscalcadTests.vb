''' <summary>
''' The Fiscal registers through their own handlers (save buttons, F5 saves, grid double-clicks,
''' look-ups as the user leaves a field) and the item tax calculation of the orders
''' (Fiscal.TributacaoItem) on the rules these registers hold.
''' </summary>
Public Class FiscalcadTests
    Private Shared Function Abre(Of T As {Form, New})() As Form
        Assert.True(Login("admin", "admin"))
        Dim f As New T
        Mensagens(Sub() f.Show(MainWindow()))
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

    Private Shared Function Linha(f As Form, grade As String, coluna As String, valor As String) As DataGridViewRow
        Return CType(f.Controls(grade), DataGridView).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells(coluna).FormattedValue.ToString = valor)
    End Function

    <Fact>
    Sub UsosIncluiRecusaDuplicadoEEdita()
        Dim nome = Unico("Uso"), novo = nome & "B"
        Using f = Abre(Of AGE.Usos)()
            Assert.Empty(Grava(f, "Uso", nome))
            Dim nr = Consulta("Select UsoNr From CFOPUso Where Uso=@p0", nome)
            Assert.NotNull(Linha(f, "dgdados", "Uso", nome))
            Assert.Null(Linha(f, "dgdados", "Uso", "Todos"))
            Assert.Equal({"Uso já cadastrad0 com o nº " & nr}, Grava(f, "Uso", nome))
            Chama(f, "DG_DblClick", Linha(f, "dgdados", "Uso", nome))
            Assert.Equal(nr.ToString, f.Controls("UsoNr").Text)
            Assert.Empty(Grava(f, "Uso", novo))
            Assert.Equal(novo, Consulta("Select Uso From CFOPUso Where UsoNr=@p0", nr))
            Consulta("Delete From CFOPUso Where UsoNr=@p0", nr)
        End Using
    End Sub
End Class
