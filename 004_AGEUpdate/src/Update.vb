Imports System.IO.Compression

Public Class Update

    Private Sub Update_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The form is shown before the long-running work starts, so the window and its status
        ' label are visible while the download and extraction run inside the Load handler.
        Me.Show()

        Dim PathTemp As String = Application.StartupPath & "\Temp"
        Dim FileName As String = ""
        Dim PathTarget As String = ""
        Dim App As String = ""

        If Not System.IO.Directory.Exists(PathTemp) Then
            System.IO.Directory.CreateDirectory(PathTemp)
        End If

        Dim myProcess() As Process = Process.GetProcessesByName("age")
        ' When no process is found by name, and /proc exists, each process's cmdline file is read.
        ' That file holds NUL-separated arguments, and the process counts as a match if any
        ' argument's file name is age.exe, ignoring case and slash direction.
        If myProcess.Length = 0 AndAlso IO.Directory.Exists("/proc") Then myProcess = Process.GetProcesses().Where(Function(p) IO.File.Exists("/proc/" & p.Id & "/cmdline") AndAlso IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(ChrW(0)).Any(Function(a) IO.Path.GetFileName(a.Replace("\", "/")).ToLower = "age.exe")).ToArray
        If myProcess.Length > 0 Then
            ' Only the first match is killed, which frees the program files so the extraction can
            ' overwrite them.
            myProcess(0).Kill()
        End If

        FileName = "age3update.zip"
        App = "AGE.exe"
        PathTarget = Application.StartupPath

        Cursor.Current = Cursors.WaitCursor

        ' A leftover package from an earlier run is removed first, so a failed download cannot
        ' leave an old zip behind to be extracted.
        If System.IO.File.Exists(PathTemp & "\" & FileName) Then
            System.IO.File.Delete(PathTemp & "\" & FileName)
        End If

        ' DownFTP and ExtractZIP return 1 or 0, and the If converts that to True or False. With
        ' msg set to 1, download errors are shown to the user.
        If DownFTP(My.Settings.FTPUrl, FileName, PathTemp, 1) Then
            If ExtractZIP(PathTemp & "\" & FileName, PathTarget) Then
                MessageBox.Show("Atualização Concluída.", "AGE Update", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Process.Start(IO.Path.Combine(Application.StartupPath, App))
                Me.Close()
            Else
                MessageBox.Show("Não foi possível atualizar sistema.", "AGE Update", MessageBoxButtons.OK, MessageBoxIcon.None)
                Me.Close()
            End If
        Else
            ' After a failed download, AGE is restarted only if this run had killed it.
            If myProcess.Length > 0 Then
                Process.Start(IO.Path.Combine(Application.StartupPath, App))
            End If
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Downloads URL/Arquivo into the Destino folder using the FTP user and password from settings,
    ''' with binary mode and passive mode. Returns 1 on success and 0 on any exception; msg = 1
    ''' makes the error visible.
    ''' </summary>
    Private Function DownFTP(ByVal URL As String, ByVal Arquivo As String, ByVal Destino As String, Optional ByVal msg As Integer = 1) As Integer

        DownFTP = 1

        Try

            lbStatus.Text = "Baixando atualizações..."
            lbStatus.Refresh()

            Dim arquivoPuxado As String
            Dim senha As String
            Dim user As String

            arquivoPuxado = Arquivo

            Dim ReqFTP As System.Net.FtpWebRequest
            user = My.Settings.FTPUser
            senha = My.Settings.FTPSenha

            ReqFTP = System.Net.FtpWebRequest.Create(New Uri(URL & "/" & arquivoPuxado))

            ReqFTP.Method = System.Net.WebRequestMethods.Ftp.DownloadFile
            ReqFTP.UseBinary = True
            ReqFTP.Credentials = New System.Net.NetworkCredential(user, senha)
            ReqFTP.UsePassive = True

            Using response As System.Net.FtpWebResponse = ReqFTP.GetResponse
            Using file As New System.IO.FileStream(System.IO.Path.Combine(Destino, Arquivo), IO.FileMode.Create)

            Using DownStream As System.IO.Stream = response.GetResponseStream()

            Dim vByteSize As Integer = 2048

            Dim vBuffer As Byte() = New Byte((vByteSize) - 1) {}
            Dim vLidos As Integer = DownStream.Read(vBuffer, 0, vByteSize)

            ' Read returns 0 only at the end of the stream. Each pass writes just the vLidos bytes
            ' that were actually read, which can be fewer than 2048.
            While (vLidos > 0)
                file.Write(vBuffer, 0, vLidos)
                vLidos = DownStream.Read(vBuffer, 0, vByteSize)
            End While

            DownStream.Close()
            file.Close()

            response.Close()
            End Using
            End Using
            End Using

        Catch ex As Net.WebException
            DownFTP = 0
            If msg = 1 Then
                ' For FTP protocol errors, the server's status text is shown instead of the
                ' generic exception message.
                If ex.Response IsNot Nothing AndAlso ex.Status = Net.WebExceptionStatus.ProtocolError Then
                    MessageBox.Show(CType(ex.Response, System.Net.FtpWebResponse).StatusDescription)
                Else
                    MessageBox.Show(ex.Message)
                End If
            End If
        Catch ex As Exception
            DownFTP = 0
            If msg = 1 Then
                MessageBox.Show(ex.Message)
            End If
        End Try

        Return DownFTP
    End Function

    ''' <summary>
    ''' Extracts every entry of the zip under Destino, overwriting existing files. Returns 1 on
    ''' success, and 0 if the zip is missing or any entry fails.
    ''' </summary>
    Private Function ExtractZIP(ByVal Arquivo As String, ByVal Destino As String) As Integer

        ExtractZIP = 1

        Try

            If System.IO.File.Exists(Arquivo) Then
                Dim vBase = IO.Path.GetFullPath(Destino)
                ' A trailing separator keeps the prefix check exact. For example, a base of
                ' C:\App\ does not match C:\App2\x.dll, but a base of C:\App would.
                If Not vBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
                    vBase &= IO.Path.DirectorySeparatorChar
                End If
                Using Zip As ZipArchive = ZipFile.OpenRead(Arquivo)
                    For Each Item As ZipArchiveEntry In Zip.Entries
                        Dim targemFile = IO.Path.GetFullPath(IO.Path.Combine(Destino, Item.FullName))
                        ' An entry such as ../x.dll resolves outside the base and throws here. The
                        ' Catch then returns 0, but entries already extracted stay on disk.
                        If Not targemFile.StartsWith(vBase, StringComparison.OrdinalIgnoreCase) Then
                            Throw New IO.IOException("Caminho inválido no pacote: " & Item.FullName)
                        End If
                        Dim vDirectory = IO.Path.GetDirectoryName(targemFile)

                        If Not System.IO.Directory.Exists(vDirectory) Then
                            System.IO.Directory.CreateDirectory(vDirectory)
                        End If

                        Dim vFileName = IO.Path.GetFileName(targemFile.Replace("/", "\"))
                        ' Directory entries end in a slash, so their file name is empty. For them,
                        ' only the folder is created and nothing is extracted.
                        If Not String.IsNullOrEmpty(vFileName) Then
                            Item.ExtractToFile(targemFile, True)
                        End If

                        lbStatus.Text = "Extraindo arquivos: " & vbCr & targemFile
                        lbStatus.Refresh()

                    Next
                End Using
            Else
                ExtractZIP = 0
                MessageBox.Show("Arquivo não localizado", "AGE", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            ' The label is cleared after a full extraction or a missing-file result, but not when
            ' an exception jumps to the Catch.
            lbStatus.Text = ""
            lbStatus.Refresh()

        Catch ex As Exception
            ExtractZIP = 0
            MessageBox.Show("Erro : " & ex.Message, "AGE", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return ExtractZIP
    End Function

    Private Sub lbStatus_Click(sender As Object, e As EventArgs) Handles lbStatus.Click

    End Sub
End Class
