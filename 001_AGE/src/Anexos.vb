''' <summary>
''' Attachments of one record. On Load the owner's RequestAnexo fills lbCaption, Form (the owner's
''' name), ChaveSerie and ChaveNr; the files are kept in table Anexos under that key.
''' </summary>
Public Class Anexos

    Private Sub Anexos_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' RequestAnexo is looked up as a non-public instance method of the owner. It must set
            ' the caption, form name and key before ListaAnexos queries with them. An owner
            ' without it makes the call fail, and the Catch handles that.
            Owner.GetType().GetMethod("RequestAnexo", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Owner, Nothing)
            ListaAnexos()
        Catch ex As Exception
            ' Exceptions thrown inside RequestAnexo arrive wrapped by reflection, so the inner
            ' exception's message is shown when there is one.
            MessageBox.Show(If(ex.InnerException, ex).Message, "Anexo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Close is posted with BeginInvoke so it runs after Load has returned rather than
            ' inside it.
            BeginInvoke(New MethodInvoker(AddressOf Close))
        End Try
    End Sub

    ''' <summary>A command on the shared connection with the record's key as parameters.</summary>
    Private Function Comando(sql As String) As SqlClient.SqlCommand
        ' The command is built on the shared connection and handed to the caller, whose Using
        ' disposes it. The key values always come from the controls filled by RequestAnexo.
        Dim cmd As New SqlClient.SqlCommand(sql, SQLConnect)
        cmd.Parameters.AddWithValue("@Form", lbForm.Text)
        cmd.Parameters.AddWithValue("@ChaveSerie", ChaveSerie.Text)
        cmd.Parameters.AddWithValue("@ChaveNr", ChaveNr.Text)
        ' @AnexoNr exists only while a grid row is current. The open and delete handlers return
        ' early without one, and the listing query does not use it.
        If dgAnexos.CurrentRow IsNot Nothing Then cmd.Parameters.AddWithValue("@AnexoNr", dgAnexos.CurrentRow.Cells("AnexoNr").Value)
        Return cmd
    End Function

    Private Sub ListaAnexos()
        Dim dt As New DataTable
        Using da As New SqlClient.SqlDataAdapter(Comando("Select AnexoNr, Arquivo, Data From Anexos Where Form=@Form And ChaveSerie=@ChaveSerie And ChaveNr=@ChaveNr Order By AnexoNr"))
            da.Fill(dt)
        End Using
        dgAnexos.DataSource = dt
        ' AnexoNr stays in the grid, only hidden, because Comando reads it from the current row.
        dgAnexos.Columns("AnexoNr").Visible = False
    End Sub

    Private Sub btAnexar_Click(sender As Object, e As EventArgs) Handles btAnexar.Click
        Using dlg As New OpenFileDialog With {.Multiselect = True, .Title = "Anexar arquivos"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Files are inserted one at a time with no transaction. If one fails, those before
                ' it stay stored, the loop stops and the list is not reloaded.
                For Each arq In dlg.FileNames
                    Using cmd = Comando("Insert Into Anexos (Form, ChaveSerie, ChaveNr, Arquivo, Conteudo) Values (@Form, @ChaveSerie, @ChaveNr, @Arquivo, @Conteudo)")
                        cmd.Parameters.AddWithValue("@Arquivo", IO.Path.GetFileName(arq))
                        ' Size -1 makes the parameter varbinary(max), so the whole file goes in
                        ' whatever its length. Only the file name, not its folder, is kept in
                        ' Arquivo.
                        cmd.Parameters.Add("@Conteudo", SqlDbType.VarBinary, -1).Value = IO.File.ReadAllBytes(arq)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                ListaAnexos()
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Anexo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>The file is written to the temp folder under its own name and opened with its program.</summary>
    Private Sub btAbrir_Click(sender As Object, e As EventArgs) Handles btAbrir.Click, dgAnexos.CellDoubleClick
        If dgAnexos.CurrentRow Is Nothing Then Return
        Try
            Dim arq As String
            Using cmd = Comando("Select Arquivo, Conteudo From Anexos Where AnexoNr=@AnexoNr"), rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return
                ' The temp copy is named by the stored file name alone, so two attachments with
                ' the same name write to the same temp file.
                arq = IO.Path.Combine(IO.Path.GetTempPath(), rd("Arquivo").ToString)
                IO.File.WriteAllBytes(arq, CType(rd("Conteudo"), Byte()))
            End Using
            Process.Start(arq)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Anexo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub btExcluir_Click(sender As Object, e As EventArgs) Handles btExcluir.Click
        If dgAnexos.CurrentRow Is Nothing Then Return
        If MessageBox.Show("Excluir o anexo " & dgAnexos.CurrentRow.Cells("Arquivo").Value.ToString & "?", "Anexo", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Return
        Try
            ' The record key is matched as well as AnexoNr, so only an attachment listed for this
            ' record can be deleted.
            Using cmd = Comando("Delete From Anexos Where AnexoNr=@AnexoNr And Form=@Form And ChaveSerie=@ChaveSerie And ChaveNr=@ChaveNr")
                cmd.ExecuteNonQuery()
            End Using
            ListaAnexos()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Anexo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
