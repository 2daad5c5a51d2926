' Handles the Importar button: after a connection-text guard and a Yes/No prompt, it decodes a
' resource value into tab-separated fields. It builds a SQL Server connection string from a named
' configuration entry plus the form's DB and Server boxes, then fills a DataTable from
' AjusteTributacao.
Imports System.Configuration

Public Class ImportDB
    Private Sub ImportDB_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Importar_Click(sender As Object, e As EventArgs) Handles Importar.Click
        ' Stops with no message when the current global connection string contains either text,
        ' matched case-insensitively.
        If (InStr(ETL.[Global].SQLConnect.ConnectionString, "LandeDorolvimento", CompareMethod.Text) > 0 Or
            InStr(ETL.[Global].SQLConnect.ConnectionString, "AGEProducao", CompareMethod.Text) > 0) Then
            Exit Sub
        End If

        If MessageBox.Show("Confirma a importação dos dados?", "Importar Banco de Dados", MessageBoxButtons.YesNo) = DialogResult.No Then
            Exit Sub
        End If
        Dim aPosicao As String = My.Resources.Posição.ToString
        If aPosicao = "" Then Exit Sub

        Owner.Controls("CallFunctions").Text = CStr(CInt(Handle))

        ' The decoded text must hold at least four tab-separated fields: field 0 names the
        ' configuration entry, and fields 1 and 2 fill the user and password placeholders.
        Dim aTexto As String = AUTIOSQL.DeCodpwds(aPosicao)
        Dim aVetor() As String = Split(aTexto, vbTab)
        aTexto = ""
        aPosicao = ""

        If aVetor.Length < 4 Then
            aVetor = Nothing : Exit Sub : End If

        Dim aServer As String = aVetor(0)  ' Codigo do Banco
        Cursor.Current = Cursors.WaitCursor
        If ConfigurationManager.ConnectionStrings(aServer) Is Nothing OrElse ConfigurationManager.ConnectionStrings(aServer).ConnectionString Is Nothing Then
            Cursor.Current = Cursors.Default
            MessageBox.Show("Configuração de acesso não definida.", "Atualizar Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        aServer = ConfigurationManager.ConnectionStrings(aServer).ConnectionString
        ' Each Replace swaps every case-insensitive occurrence (count -1), so ":bd:" and ":BD:"
        ' both take the same value.
        aServer = Replace(aServer, ":UID:", aVetor(1), 1, -1, CompareMethod.Text)
        aServer = Replace(aServer, ":PWD:", aVetor(2), 1, -1, CompareMethod.Text)

        aServer = Replace(aServer, ":BD:", DB.Text, 1, -1, CompareMethod.Text)
        aServer = Replace(aServer, ":DataSource:", Server.Text, 1, -1, CompareMethod.Text)

        aVetor = Nothing

        Dim aTable As DataTable
        Dim aSQL As String
        Dim aConnect As String = aServer

        aTable = New DataTable("AjusteTributacao")
        aSQL = "Select * from AjusteTributacao"

        Using aAdapter As New SqlClient.SqlDataAdapter(aSQL, New SqlClient.SqlConnection(aConnect))
            ' Fill opens the connection itself and closes it again afterwards.
            aAdapter.Fill(aTable)
        End Using

    End Sub
End Class
