' Helpers for downloading a file over FTP, checking whether an FTP file exists, unpacking a ZIP
' archive into a folder, and sending HTML e-mail through SmtpClient. The support mail uses server
' data from My.Settings, while SendEmail and EmailAlerta read server and account data from the
' PVenda and usuarios tables through EXECSQL. Except FTPFileExist, each routine catches its own
' exceptions and reports them in a message box instead of rethrowing. The Integer functions return
' 1 on success and 0 on failure.
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Mail
Imports System.Windows

Module Infra
    ''' <summary>
    ''' Downloads URL/Arquivo into Destino under the same name and returns 1 or 0. With msg = 1, the
    ''' default, errors are shown to the user; any other value keeps failures silent, so the caller
    ''' relies on the return code.
    ''' </summary>
    Public Function DownFTP(ByVal URL As String, ByVal Arquivo As String, ByVal Destino As String, Optional msg As Integer = 1) As Integer
        Dim RC As Integer = 1
        Dim down As FtpWebResponse = Nothing
        Dim writer As FileStream = Nothing


        Try

            Dim usr = My.Settings.FTPUsuario
            Dim pwd = My.Settings.FTPSenha

            Dim request As FtpWebRequest = DirectCast(WebRequest.Create(New Uri(URL & "/" & Arquivo)), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.DownloadFile
            ' Binary mode copies the bytes unchanged rather than translating line endings.
            request.UseBinary = True
            request.Credentials = New NetworkCredential(usr, pwd)
            request.UsePassive = True

            down = DirectCast(request.GetResponse(), FtpWebResponse)

            ' The local file is created only after GetResponse succeeds, so a rejected request
            ' leaves no empty file; FileMode.Create truncates an existing file.
            writer = New FileStream(Path.Combine(Destino, Arquivo), FileMode.Create)

            Dim Stream As Stream = down.GetResponseStream()

            Dim FileSize As Long = down.ContentLength

            Dim buffer_length As Integer = 2048

            Dim buffer As Byte() = New Byte(buffer_length - 1) {}

            ' The loop copies in 2048-byte chunks until Read returns 0 at end of stream, writing
            ' only i bytes because the last read is usually shorter than the buffer.
            Dim i As Integer = Stream.Read(buffer, 0, buffer_length)


            While i > 0
                writer.Write(buffer, 0, i)
                i = Stream.Read(buffer, 0, buffer_length)
            End While

            Stream.Close()
            writer.Close()
            down.Close()

        Catch ex As WebException

            RC = 0
            If msg = 1 Then
                ' An FTP failure carries the server's status text, such as a 550 reply, which is
                ' shown in preference to the generic exception message.
                If TypeOf ex.Response Is FtpWebResponse Then
                    MessageBox.Show(DirectCast(ex.Response, FtpWebResponse).StatusDescription)
                Else
                    MessageBox.Show(ex.Message)
                End If
            End If

        Catch ex As Exception
            RC = 0
            If msg = 1 Then
                MessageBox.Show(ex.Message)
            End If

        Finally
            ' This closes the file and response when an exception interrupts the copy; on success
            ' they were already closed above.
            If writer IsNot Nothing Then
                writer.Close()
            End If
            If down IsNot Nothing Then
                down.Close()
            End If
        End Try
        Return RC
    End Function

    ''' <summary>
    ''' Unpacks every entry of Arquivo under Destino, or the current directory when Destino is
    ''' empty, overwriting existing files. It returns 0 after a message box when the archive is
    ''' missing or any entry fails, and entries written before the failure stay on disk.
    ''' </summary>
    Function ExtractZIP(Arquivo As String, Destino As String) As Integer
        Dim RC As Integer = 1
        Try

            If File.Exists(Arquivo) Then
                ' The base path is made absolute and given a trailing separator, so the prefix
                ' test cannot match a sibling folder: with base C:\out\, an entry resolving to
                ' C:\outside\x fails the test.
                Dim baseDir As String = Path.GetFullPath(If(String.IsNullOrEmpty(Destino), ".", Destino))
                If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                    baseDir &= Path.DirectorySeparatorChar
                End If
                Using archive As ZipArchive = ZipFile.OpenRead(Arquivo)
                    For Each entry As ZipArchiveEntry In archive.Entries
                        ' GetFullPath resolves .. segments, so an entry named ..\x.txt resolves
                        ' outside baseDir and is rejected before anything is written; the
                        ' IOException stops the whole extraction.
                        Dim newFile = Path.GetFullPath(Path.Combine(baseDir, entry.FullName))

                        If Not newFile.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                            Throw New IOException("Caminho inválido no arquivo compactado: " & entry.FullName)
                        End If

                        Dim directoryPath = Path.GetDirectoryName(newFile)

                        If Not Directory.Exists(directoryPath) Then
                            Directory.CreateDirectory(directoryPath)
                        End If

                        ' A name ending in a slash is a folder entry with an empty file name, so
                        ' only the directory created above is kept.
                        Dim filename As String = Path.GetFileName(newFile.Replace("/", "\"))

                        If Not String.IsNullOrEmpty(filename) Then
                            entry.ExtractToFile(newFile, True)
                        End If

                    Next
                End Using

            Else

                RC = 0
                MessageBox.Show("Arquivo não localizado", "AGE", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End If

        Catch ex As Exception
            RC = 0
            MessageBox.Show("Erro : " & ex.Message, "AGE", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return RC

    End Function

    ''' <summary>
    ''' Sends a high-priority HTML message to the fixed support address, with an optional CC and a
    ''' single attachment; an empty string skips either one. Host, port and SSL come from
    ''' My.Settings, and the sender account is fixed in code.
    ''' </summary>
    Public Function EmailSuporte(Assunto As String, Corpo As String, EmailCC As String, Anexo As String) As Integer
        Dim RC As Integer = 1
        Dim m As MailMessage = Nothing
        Dim s As SmtpClient = Nothing
        Try
            Cursor.Current = Cursors.WaitCursor

            Dim usr As String = "age@vendor.example"
            Dim pwd As String = "<SMTP_PASSWORD>"

            m = New MailMessage()
            s = New SmtpClient()
            s.Credentials = New System.Net.NetworkCredential(usr, pwd)
            s.Port = My.Settings.SMTPPorta
            s.Host = My.Settings.SMTPHost
            s.EnableSsl = My.Settings.SMTPSsl
            ' SmtpClient.Timeout is in milliseconds, so this is 50 s, against 10 s in SendEmail
            ' and 30 s in EmailAlerta.
            s.Timeout = 50 * 1000

            m.From = New MailAddress(usr, "AGE - Fornecedor")
            m.To.Add(New MailAddress("suporte@vendor.example"))      'Email do Suporte

            If EmailCC <> "" Then
                m.CC.Add(New MailAddress(EmailCC))
            End If

            Dim att As Attachment = Nothing
            If Anexo <> "" Then
                att = New Attachment(Anexo)
                m.Attachments.Add(att)
            End If

            m.Subject = Assunto
            m.Body = Corpo
            m.IsBodyHtml = True
            m.Priority = MailPriority.High
            m.DeliveryNotificationOptions = DeliveryNotificationOptions.OnFailure

            ' The attachment is disposed after Send so the file is released; setting m and s to
            ' Nothing keeps the Finally block from disposing them again.
            s.Send(m)
            m.Attachments.Clear()
            If Anexo <> "" Then
                m.Attachments.Clear()
            End If
            If att IsNot Nothing Then
                att.Dispose()
            End If
            m.Dispose()
            m = Nothing
            s.Dispose()
            s = Nothing

        Catch Ex As Exception
            RC = 0
            Cursor.Current = Cursors.Default
            MessageBox.Show("Erro : " & Ex.Message, "AGE", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If m IsNot Nothing Then
                m.Dispose()
            End If
            If s IsNot Nothing Then
                s.Dispose()
            End If
        End Try
        Cursor.Current = Cursors.Default
        Return RC
    End Function

    ''' <summary>
    ''' Sends HTML mail through the SMTP server of the PVenda row PVendaNr, using the mail account
    ''' of user EPC.UserNr. Returns 0 when no configuration row is found or sending fails.
    ''' </summary>
    Public Function SendEmail(PVendaNr As Integer, eMail As String, Assunto As String, Corpo As String, Anexo As String) As Integer
        Dim RC As Integer = 1
        Dim m As MailMessage = Nothing
        Dim s As SmtpClient = Nothing
        Try

            ' OUTER APPLY keeps the PVenda row even without a matching user row; an empty result
            ' from EXECSQL is treated as no row.
            Dim Dados As String = EXECSQL("select EP.SMTP,EP.PortaSMTP,EP.SMTPAutent,US.EMail,US.PWD,EP.NomeCurto from PVenda EP
                outer apply(select email,pwd from usuarios where usuarionr=" & DBNumber(EPC.UserNr) & ") US where EP.PVendaNr=" & PVendaNr)
            If Dados = "" Then
                MsgBox("Configuração para envio de e-mail não localizada.", vbInformation, "E-mail")
                Return 0
            End If

            ' The result is split on tabs and read by position in select order: 0 host, 1 port, 2
            ' SMTPAutent used as EnableSsl, 3 user e-mail as login and sender, 4 stored password
            ' passed through DeCodpwds, 5 NomeCurto as display name.
            Dim Par = Dados.Split(Chr(9))


            m = New MailMessage()
            s = New SmtpClient()

            AGEMDI.Controls.Item("CallFunctions").Text = "SendEmail"

            s.Credentials = New System.Net.NetworkCredential(Par(3), DeCodpwds(Par(4)))
            ' Port and EnableSsl rely on VB implicit conversion of the text fields, so values like
            ' 587 and True are needed; anything else throws into the Catch.
            s.Port = Par(1)
            s.Host = Par(0)
            s.EnableSsl = Par(2)
            s.Timeout = 10 * 1000

            m.From = New MailAddress(Par(3), Par(5))
            ' Recipients are split on semicolons without trimming: a;b gives two recipients, but a
            ' trailing semicolon yields an empty piece that MailAddress rejects, failing the send.
            Dim To1 = eMail.Split(";")

            For I = 0 To To1.Length - 1
                m.To.Add(New MailAddress(To1(I)))
            Next


            Dim att As Attachment = Nothing
            If Anexo <> "" Then
                att = New Attachment(Anexo)
                m.Attachments.Add(att)
            End If

            m.Subject = Assunto
            m.Body = Corpo
            m.IsBodyHtml = True
            m.Priority = MailPriority.Normal

            ' The header asks the recipient's client for a read receipt to the sender, and
            ' OnSuccess asks the server for a delivery notice.
            m.Headers.Add("Disposition-Notification-To", Par(3))
            m.DeliveryNotificationOptions = DeliveryNotificationOptions.OnSuccess

            s.Send(m)
            m.Attachments.Clear()
            If Anexo <> "" Then
                m.Attachments.Clear()
            End If
            If att IsNot Nothing Then
                att.Dispose()
            End If
            m.Dispose()
            m = Nothing
            s.Dispose()
            s = Nothing
        Catch Ex As Exception
            RC = 0
            MessageBox.Show("Erro : " & Ex.Message, "AGE", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If m IsNot Nothing Then
                m.Dispose()
            End If
            If s IsNot Nothing Then
                s.Dispose()
            End If
        End Try
        Return RC

    End Function

    ''' <summary>
    ''' Sends an edit alert built from HTML\HAlerta.html in the startup folder, using the alert
    ''' account columns of the PVenda row. Every failure, including a missing configuration or
    ''' template, is reported in a message box.
    ''' </summary>
    Public Sub EmailAlerta(Tabela As String, Registro As String, descricao As String, PVendaNr As Integer, destinatario As String)
        Dim m As MailMessage = Nothing
        Dim s As SmtpClient = Nothing
        Try
            Cursor.Current = Cursors.WaitCursor

            ' The result has the same positional layout as in SendEmail, but the account and
            ' password come from the PVenda alert columns.
            Dim Dados As String = EXECSQL("select SMTPA,PortaSMTPA,SMTPAutentA,EMailA,PWDEmailA,NomeCurto from PVenda where PVendaNr=" & DBNumber(PVendaNr))
            If Dados = "" Then
                MessageBox.Show("Configuração para envio de e-mail não localizada. Não será possível enviar alerta.", "Alerta", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            Dim Par = Dados.Split(Chr(9))
            m = New MailMessage()
            s = New SmtpClient()
            AGEMDI.Controls.Item("CallFunctions").Text = "EmailAlerta"
            s.Credentials = New NetworkCredential(Par(3), DeCodpwds(Par(4)))
            s.Host = Par(0)
            s.Port = Par(1)
            s.EnableSsl = Par(2)
            s.Timeout = 30 * 1000
            m.From = New MailAddress(Par(3), Par(5))
            Dim To1 = destinatario.Split(";")
            For I = 0 To To1.Length - 1
                m.To.Add(New MailAddress(To1(I)))
            Next

            Dim sDtIniHTML As String = System.Windows.Forms.Application.StartupPath & "\HTML\HAlerta.html"
            ' These early returns still pass through Finally, which disposes the message and
            ' client already created.
            If Not File.Exists(sDtIniHTML) Then
                MessageBox.Show("Não foi possível localizar layout de e-mail." & vbCr & vbCr & "Verifique se o arquivo " & sDtIniHTML & " existe e se você possui acesso ao mesmo.", "Alerta", MessageBoxButtons.OK, MessageBoxIcon.None)
                Return
            End If
            Dim sBr As String = File.ReadAllText(sDtIniHTML)
            If sBr = "" Then
                MessageBox.Show("Não foi possível ler layout de e-mail." & vbCr & vbCr & "Verifique se o arquivo " & sDtIniHTML & " existe e se você possui acesso ao mesmo.", "Alerta", MessageBoxButtons.OK, MessageBoxIcon.None)
                Return
            End If

            ' Replacements run in sequence over the whole text, so a value inserted earlier that
            ' contains a later token such as @Data is replaced as well.
            sBr = sBr.Replace("@Tabela", Tabela)
            sBr = sBr.Replace("@Registro", Registro)
            sBr = sBr.Replace("@Descricao", descricao)
            ' Date and time use the current culture's short formats.
            sBr = sBr.Replace("@Data", Now.ToShortDateString & " - " & Now.ToShortTimeString)
            sBr = sBr.Replace("@Usuario", EPC.UserNr & " - " & EPC.User)


            m.Subject = "Alerta de edição - AGE 3.1 - " & descricao
            m.Body = sBr
            m.IsBodyHtml = True
            m.Priority = MailPriority.High
            m.DeliveryNotificationOptions = DeliveryNotificationOptions.OnFailure

            s.Send(m)
            m.Dispose()
            m = Nothing
            s.Dispose()
            s = Nothing
        Catch ex As Exception
            Cursor.Current = Cursors.Default
            MessageBox.Show("Erro : " & ex.Message, "AGE", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If m IsNot Nothing Then
                m.Dispose()
            End If
            If s IsNot Nothing Then
                s.Dispose()
            End If
        End Try
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Probes for the file by requesting its size with the FTP settings account. Only a
    ''' WebException whose response has status 550 (file unavailable) returns False; success and any
    ''' other WebException return True, and other exception types reach the caller.
    ''' </summary>
    Public Function FTPFileExist(fileUri As String) As Boolean
        ' For FTP, connection using the correct credentials
        Dim response As FtpWebResponse = Nothing
        Dim usr As String = My.Settings.FTPUsuario
        Dim pwd As String = My.Settings.FTPSenha
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(fileUri), FtpWebRequest)
        request.Credentials = New NetworkCredential(usr, pwd)
        request.Method = WebRequestMethods.Ftp.GetFileSize

        Try
            response = DirectCast(request.GetResponse(), FtpWebResponse)
        Catch ex As WebException
            ' A failed FTP command carries the server response on the exception; that response is
            ' Nothing for connection errors, which then fall through to True.
            response = DirectCast(ex.Response, FtpWebResponse)
            If response IsNot Nothing AndAlso response.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
                Return False
            End If
        Finally
            ' The response is closed before either Return takes effect.
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try
        Return True

    End Function
End Module
