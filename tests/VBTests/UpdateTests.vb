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

    ''' <summary>
    ''' The update as AGE starts it: AGEUpdate in the program folder, which holds Temp (AGE's build puts it
    ''' there), downloads age3update.zip from the services' FTP server, unpacks it into the folder and starts
    ''' AGE again. Like the updater, this ends a running AGE first.
    ''' </summary>
    <Fact>
    Sub AtualizarDescompactaOPacoteNaPastaDoProgramaEReabreAGE()
        Dim pasta = Application.StartupPath, leiame = Path.Combine(pasta, "LEIAME.txt")
        Assert.True(Directory.Exists(Path.Combine(pasta, "Temp")))
        File.Delete(leiame)
        ' AGEUpdate's settings (AGEUpdate.exe.config, as ./age writes it) pointed at the services' FTP server.
        Dim cfg As Configuration.ApplicationSettingsBase = GetType(AGEUpdate.Update).Assembly.GetType("AGEUpdate.My.MySettings").GetProperty("Default").GetValue(Nothing)
        cfg("FTPUrl") = "ftp://127.0.0.1:" & Ambiente("AGE_FTP_PORT", "12121")
        cfg("FTPUser") = "update"
        cfg("FTPSenha") = "update"
        Dim vistas = Mensagens(Sub()
                                   Using u As New AGEUpdate.Update
                                       u.Show()
                                   End Using
                               End Sub)
        ' AGE started again (its command line is its own once the new process has run mono).
        Dim age As Process = Nothing, ate = Now.AddSeconds(10)
        Do While age Is Nothing AndAlso Now < ate
            Threading.Thread.Sleep(100)
            age = Process.GetProcesses().FirstOrDefault(Function(p) File.Exists($"/proc/{p.Id}/cmdline") AndAlso File.ReadAllText($"/proc/{p.Id}/cmdline").Contains(Path.Combine(pasta, "AGE.exe")))
        Loop
        age?.Kill()
        Dim extraido = File.Exists(leiame)
        File.Delete(leiame)
        Assert.Equal({"Atualização Concluída."}, vistas)
        Assert.True(extraido)
        Assert.NotNull(age)
    End Sub
End Class
