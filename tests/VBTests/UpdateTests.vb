Imports System.IO.Compression
Imports System.Reflection

Public Class UpdateTests
    <Fact>
    Sub ExtractZIPGravaEntradaERecusaCaminhoForaDaPasta()
        Dim d = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()), alvo = Path.Combine(d, "prog"), zip = Path.Combine(d, "u.zip")
        Directory.CreateDirectory(alvo)
        File.WriteAllText(Path.Combine(alvo, "dados.txt"), "velho")
        Using z As New ZipArchive(File.Create(zip), ZipArchiveMode.Create)
            Using w As New StreamWriter(z.CreateEntry("dados.txt").Open()) : w.Write("novo") : End Using
            z.CreateEntry("..\fora.txt")
        End Using
        ' ExtractZIP reports the refused entry in a message box: close it.
        Dim t As New Timer With {.Interval = 200, .Enabled = True}
        AddHandler t.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f.Text = "AGE").ToList().ForEach(Sub(f) f.Close())
        Using u As New AGEUpdate.Update
            Assert.Equal(0, GetType(AGEUpdate.Update).GetMethod("ExtractZIP", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(u, {zip, alvo}))
        End Using
        t.Dispose()
        Assert.Equal("novo", File.ReadAllText(Path.Combine(alvo, "dados.txt")))
        Assert.False(File.Exists(Path.Combine(d, "fora.txt")))
    End Sub
End Class
