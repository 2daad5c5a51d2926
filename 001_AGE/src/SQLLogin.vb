Imports System.Data.SqlClient

''' <summary>
''' Login: connects to the server and database of the settings with their SQL user, checks the user
''' and password in Usuarios (Senha holds Codpwds of the password) and opens the session that
''' CheckUserOn keeps checking (Ativo, Device). Mula.Sucesso tells AGEMDI whether it may go on.
''' </summary>
Public Class SQLLogin
    Inherits Form

    Public Sub New()
        Name = "SQLLogin"
        Text = "AGE - Login"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(300, 150)
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
    End Sub

    Private Sub SQLLogin_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Sucesso starts False on every load, so every way out other than a successful Entrar
        ' (Cancelar, the window's close box, a failed XESeletor) tells the caller not to go on.
        Mula.Sucesso = False
        ' When XESeletor returns False the dialog closes while it is still loading, so the user
        ' never sees it.
        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name) Then Close()
    End Sub

    ''' <summary>
    ''' False keeps the dialog open for another try. True is returned only after the form has
    ''' closed.
    ''' </summary>
    Private Function Entrar(sender As Galdenix.Button) As Boolean
        Dim Usuario As String = Controls("Usuario").Text.Trim
        If Usuario = "" Then
            Controls("Usuario").Focus()
            Return False
        End If
        ' The shared connection is opened on the first attempt and reused by later ones, so after
        ' a connection failure the user can press the button again to retry.
        If ETL.Global.SQLConnect.State <> ConnectionState.Open Then
            ETL.Global.CurDB = "sqlserver"
            ETL.Global.keyPass = My.Settings.SenhaSQL
            ' The stored SQL password is decrypted only into the connection string. On failure the
            ' method returns before it reads any user data.
            If Not DBSQL.Funcs.SQLConn($"Data Source={My.Settings.Servidor};Initial Catalog={My.Settings.BancoDados};User ID={My.Settings.UsuarioSQL};pwd={OForm.Funcs.DecriptoMessage(ETL.Global.keyPass)}") Then
                MessageBox.Show("Não foi possível se conectar ao Banco de Dados.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End If

        Owner.Controls("CallFunctions").Text = Me.Handle
        ' The typed password goes through Codpwds and is compared as text with the stored Senha,
        ' so both sides must use the same transform.
        Dim Senha As String = Codpwds(Controls("Senha").Text)
        Dim dt As New DataTable
        ' IsNull counts a Null Excluido as not excluded. A user marked as excluded reads the same
        ' as an unknown one.
        Using da As New SqlDataAdapter("Select UsuarioNr,Nome,Senha,Administrador,DashboardNr From Usuarios Where Usuario=@Usuario And IsNull(Excluido,0)=0", ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.AddWithValue("@Usuario", Usuario)
            da.Fill(dt)
        End Using
        ' An unknown user and a wrong password give the same message, and only the password field
        ' is cleared.
        If dt.Rows.Count = 0 OrElse dt.Rows(0)("Senha").ToString <> Senha Then
            MessageBox.Show("Usuário ou senha inválidos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Controls("Senha").Text = ""
            Controls("Senha").Focus()
            Return False
        End If

        Dim dr As DataRow = dt.Rows(0)
        ' The row is marked active with this machine's host name before any session global is set.
        Using cmd As New SqlCommand("Update Usuarios Set Ativo=1,Device=@Device Where UsuarioNr=@UsuarioNr", ETL.Global.SQLConnect)
            cmd.Parameters.AddWithValue("@Device", Net.Dns.GetHostName)
            cmd.Parameters.AddWithValue("@UsuarioNr", dr("UsuarioNr"))
            cmd.ExecuteNonQuery()
        End Using
        EPC.User = Usuario
        EPC.UserNr = dr("UsuarioNr")
        EPC.UserName = dr("Nome").ToString
        EPC.Computer = Net.Dns.GetHostName
        ' Val reads an empty or non-numeric value as 0.
        EPC.Adm = Val(dr("Administrador").ToString)
        EPC.DashboardNr = Val(dr("DashboardNr").ToString)
        ETL.Global.keyUserNr = dr("UsuarioNr")
        ETL.Global.keyUser = Usuario
        SetDecimais()
        ETL.Global.drDecimal = RetDataTable("Select STotal ST,SUnitario SU,ETotal ET,EUnitario EU,Desconto D,Comissao C,Frete F,Tributo T,Qtde Q,Peso P From Decimais")?.Rows(0)
        ' This is set just before closing, once every step above has succeeded.
        Mula.Sucesso = True
        Close()
        Return True
    End Function

    Private Function Cancelar(sender As Galdenix.Button) As Boolean
        Close()
        Return True
    End Function
End Class
