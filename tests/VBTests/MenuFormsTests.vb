Public Class MenuFormsTests
    ''' <summary>
    ''' Every form the menu (Modelo.Menu) names is created and shown up to its Load; what its Load then
    ''' needs (its dictionary and tables) comes with its area.
    ''' </summary>
    <Fact>
    Sub CadaFormularioDoMenuAbreAteOLoad()
        Assert.True(Login("admin", "admin"))
        Dim menu = XElement.Parse(Consulta("Select Menu From Modelo"))
        Dim nomes = menu.Descendants("Menu").Select(Function(m) m.@form).Where(Function(f) f <> "me").Distinct().ToList()
        Assert.True(nomes.Count > 100)
        Dim falhas As New List(Of String)
        For Each nome In nomes
            Dim carregou As Boolean = False
            Mensagens(Sub()
                          Try
                              Using f As Form = Activator.CreateInstance(Type.GetType("AGE." & nome & ", AGE"))
                                  carregou = f.IsHandleCreated
                                  AddHandler f.HandleCreated, Sub() carregou = True
                                  f.Show(MainWindow())
                              End Using
                          Catch ex As Exception
                              If Not carregou Then falhas.Add(nome & ": " & ex.Message)
                          End Try
                      End Sub)
            If Not carregou AndAlso Not falhas.Any(Function(x) x.StartsWith(nome & ":")) Then falhas.Add(nome)
        Next
        Assert.Empty(falhas)
    End Sub
End Class
