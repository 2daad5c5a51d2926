Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports AGE.AGEDeclares
Imports AGE.AGEAplicacao
Imports AGE.QSQL
Imports AGE.AGEForms
Imports AGE.AGETables
Imports ETL.Global
Imports System.Text

''' <summary>
''' Form that brings the local database up to date in two ways: it runs numbered SQL scripts fetched
''' by FTP, and it replaces the FormQuery, TableList and Aplicacao tables with rows read from a
''' second SQL Server connection built from an encoded resource. Load calls SetComps, which
''' positions the form from its background image, builds controls from the "fmupddb" XML definition,
''' reads the last script number and batch size, and allows only administrators. The update button
''' then calls UPEstru for the scripts and copies the checked tables in batches of tLote INSERT
''' statements. The caption label drags the form, and ProcessCmdKey drives keyboard navigation.
''' </summary>
Public Class UPDDB

    Private isMouseDown As Boolean = False
    ''' <summary>
    ''' Negative of the point clicked inside the caption label, added to the screen mouse position
    ''' while dragging so the grab point stays under the cursor.
    ''' </summary>
    Private mouseOffset As Point
    Private clsForm As New AGEForm
    Private clsCtrls As New FormControls
    Private clsKeyb As New KeyBoard
    Private clsRotina As New UserApl
    Private clsGetTable As New GetTables
    Private clsValue As New AGEValue
    ''' <summary>
    ''' Number of INSERT statements sent per EXECSQL call during table copies; defaults to 1 and is
    ''' replaced by personal setting "1" in SetComps.
    ''' </summary>
    Private tLote As Integer = 1

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' ORs a fixed extended-style bit into the window creation parameters before the handle
            ' is created.
            cp.ExStyle = cp.ExStyle Or 33554432
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' F1 through F9 are consumed here and routed to TeclasAcao; returning True keeps them from
        ' reaching any control.
        If keyData >= Keys.F1 And keyData < Keys.F10 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = Keys.Delete Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        Else
            ' Every other key is handled by the type of the control that owns the message window.
            Dim _ctrl As Control = FromHandle(msg.HWnd)
            Dim ctrlType As Type = _ctrl.GetType
            If ctrlType = GetType(TextBox) Then
                Dim txtbox As TextBox = _ctrl
                Select Case keyData
                    Case Keys.Tab, Keys.Enter
                        If Not txtbox.Multiline Then
                            ' Recording Enter in Mula.key lets UPDDB_Deactivate skip control
                            ' validation for this keystroke.
                            Mula.key = Keys.Enter
                            _ctrl.Parent.SelectNextControl(txtbox, True, True, False, True)
                            ' Multiline boxes fall through to the default handling so Tab and
                            ' Enter still work inside the text.
                            Return True
                        End If
                    Case Keys.Down
                        ' Down opens the browse list only when the keyboard helper flags that a
                        ' browse is available; otherwise the arrow is processed normally.
                        If Keyb.Num.Brw Then
                            clsCtrls.ClickBrowse(txtbox, New EventArgs)
                            Return True
                        End If
                        Return MyBase.ProcessCmdKey(msg, keyData)
                    Case Else
                        Dim Bandeira = clsKeyb.KeybTxtBox(txtbox, New KeyEventArgs(keyData))
                        ' KeybTxtBox returning False means the key was rejected or already
                        ' handled, so True is returned to swallow it.
                        Return If(Bandeira, MyBase.ProcessCmdKey(msg, keyData), True)
                End Select
            ElseIf ctrlType = GetType(CheckBox) Then
                If keyData = Keys.Enter Then
                    _ctrl.Parent.SelectNextControl(_ctrl, True, True, False, True)
                    Return True
                End If
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Only F1 has an action: it opens a help search in the default browser, using the
                ' form caption with spaces turned into "+" as the search term.
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Else
        End Select
    End Sub

    Private Sub UPDDB_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Sends this form's handle number as the window text of the window whose handle is stored
        ' in the first row of tbForms, then resets the main menu buttons with all zero flags.
        SetWindowText(CType(tbForms.Rows(0).Item(0), IntPtr), CType(Handle, Integer))
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
    End Sub

    Private Sub UPDDB_DoubleClick(sender As Object, e As EventArgs) Handles MyBase.DoubleClick
        If System.Diagnostics.Debugger.IsAttached Then
            ' Only under a debugger, a double click writes the form identifiers to the developer
            ' DDE control.
            Programador.DDE.Text = "fmupddb," & Me.Name & ","
        End If
    End Sub

    Private Sub UPDDB_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Clears state tied to this form before the handle is passed to ExitForm and the form is
        ' disposed.
        clsGetTable.DelFormQuery(Me.Name)
        Me.BackgroundImage = Nothing
        clsRotina = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing
        Aplicacao.ExitForm(Me.Handle.ToInt32)
        MyBase.Dispose()
    End Sub

    Private Sub UPDDB_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Registers this form's handle in tbForms before any setup runs; a failed SetComps closes
        ' the form right away.
        tbForms.Rows.Add(Me.Handle)
        If SetComps() = False Then
            Me.Close()
        Else
            lbCaption.SendToBack()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the database connection check passes, the background image is found,
    ''' the XML controls initialize and the user is an administrator; any failure leaves it False
    ''' and the Load handler closes the form.
    ''' </summary>
    Private Function SetComps() As Boolean
        SetComps = False
        If CheckBDConect() Then
            Dim pSize As New Size
            Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", pSize)
            ' A zero image width is taken as a missing image and ends setup with False.
            If pSize.Width = 0 Then Exit Function
            ' Centers the form in the MDI area: an area 1000 wide with a 600-wide image gives X =
            ' (1000 - 600) / 2 = 200.
            Me.Location = New Point((mdiRect.Width - pSize.Width) / 2, (mdiRect.Height - pSize.Height) / 2)
            lbClose.Location = New Point(pSize.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Point(2, 2)
            ' The caption label spans from the left edge up to 2 pixels before the close label, so
            ' its whole width can be used to drag the form.
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
            Me.Size = pSize
            SetComps = clsCtrls.InitXmlCtrls(Controls, "fmupddb", New Size(16, 16), 1)
            If SetComps Then

                Dim clsPers = New Personal
                ' Personal setting -2000 holds the number of the last structure script applied,
                ' shown in vAtual and read by UPEstru; setting 1 holds the batch size.
                Dim RowPers = clsPers.NPersonal("-2000,1")
                If RowPers IsNot Nothing Then
                    Me.Controls("vAtual").Text = RowPers("-2000").ToString
                    tLote = RowPers("1")
                End If

                Dim cmdText = "select Administrador from Usuarios where usuarionr=" & EPC.UserNr
                ' A missing or zero Administrador value is treated as not an administrator.
                Dim isVExp As Integer = Val(EXECSQL(cmdText, Nothing, ""))
                If isVExp = 0 Then
                    MessageBox.Show("Operação permitida apenas para usuário Administrador.", "Permissão", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    SetComps = False
                End If

                ' All four update options start checked.
                CType(Me.Controls("upEstrutura"), CheckBox).Checked = True
                CType(Me.Controls("UpConsultas"), CheckBox).Checked = True
                CType(Me.Controls("upListas"), CheckBox).Checked = True
                CType(Me.Controls("upMenu"), CheckBox).Checked = True
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Function

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Double clicking the caption recenters the form with the same formula used in SetComps.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            ' Example: a click at (30, 5) in the label gives offset (-30, -5), so a cursor at
            ' (400, 300) moves the form to (370, 295).
            Me.Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' Detaches the lost-focus and validating handlers from an active text box so they do not
        ' fire on it while the form closes.
        If Me.ActiveControl.GetType = GetType(TextBox) Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If
        Me.Close()
    End Sub

    Private Sub UPDDB_Deactivate(sender As Object, e As EventArgs) Handles MyBase.Deactivate
        ' Validation of the active control is skipped when the last key recorded was F5 or Enter,
        ' and after FormClosed has released clsCtrls.
        If Mula.key = Keys.F5 Or Mula.key = Keys.Enter Then Exit Sub
        If Me.ActiveControl Is Nothing Then Exit Sub
        If clsCtrls Is Nothing Then Exit Sub
        clsCtrls.VDActiveCtrl(Me.ActiveControl)
    End Sub

    Private Sub XBrowse()
        ' Rebuilds the controls from the same XML definition used at load.
        clsCtrls.InitXmlCtrls(Controls, "fmupddb", New Size(16, 16), 1)
    End Sub

    ''' <summary>
    ''' Downloads a text resource over TLS 1.2 with caching disabled and UTF-8 decoding; any failure
    ''' shows a message and returns an empty string.
    ''' </summary>
    Private Function GetDownLoadString(URL As String) As String
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Try
            Using client As New WebClient()
                ServicePointManager.[Expect100Continue] = True
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                client.CachePolicy = New System.Net.Cache.HttpRequestCachePolicy(System.Net.Cache.HttpRequestCacheLevel.BypassCache)
                client.Headers.Add("Cache-Control", "no-cache")
                client.Encoding = System.Text.Encoding.UTF8
                Return client.DownloadString(URL)
            End Using
        Catch ex As Exception
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            MessageBox.Show("Arquivo de configuração não encontrado." & Chr(13) &
                    ex.Message, "Servidor de Atualização", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal; Nothing and DBNull
    ''' both give an empty string.
    ''' </summary>
    Private Function SqlTexto(ByVal Valor As Object) As String
        Return Convert.ToString(Valor).Replace("'", "''")
    End Function

    Private Sub cmdAtualizar_Click(sender As Object, e As EventArgs) Handles cmdAtualizar.Click
        Dim ackmsg

        ' The update is refused when the current connection string names either of these two
        ' databases.
        If InStr(SQLConnect.ConnectionString, "LandeDorolvimento", vbTextCompare) > 0 Or InStr(SQLConnect.ConnectionString, "AGEProducao", vbTextCompare) > 0 Then
            Exit Sub
        End If
        ' Structure scripts run first, even if none of the table options is checked.
        If CType(Me.Controls("upEstrutura"), CheckBox).Checked Then UPEstru()
        If CType(Me.Controls("UpConsultas"), CheckBox).Checked = False And
            CType(Me.Controls("UpListas"), CheckBox).Checked = False And
            CType(Me.Controls("UpMenu"), CheckBox).Checked = False Then
            Exit Sub
        End If
        Dim cmdText = "select count(Ativo) from Usuarios where ativo=1"
        Dim Dt As Integer = Val(AUTIOSQL.EXECSQL(cmdText, Nothing, ""))
        ' Table copies are refused while any user besides this one is marked active.
        If Dt > 1 Then
            MessageBox.Show("Existem " & CStr(Dt) & " usuários conectados." & Chr(13) & Chr(13) &
                            "Para efetuar essa operação, somente o administrador deve estar conectado.",
                            "Atualizar Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ackmsg = MessageBox.Show("Confirma a atualização do Banco de Dados?",
                                 "Atualizar Banco de Dados", MessageBoxButtons.YesNo, MessageBoxIcon.None)
        If ackmsg = DialogResult.No Then Exit Sub
        '_______________________________________
        Dim JsonParam = My.Resources.Posição.ToString
        If JsonParam = "" Then Exit Sub
        Owner.Controls("CallFunctions").Text = CStr(CType(Handle, Integer))
        ' The resource text is decoded and split on tabs; item 0 names a configured connection
        ' string, items 1 and 2 fill its user and password placeholders, and a later item fills
        ' the data source.
        Dim dc = DeCodpwds(JsonParam)

        Dim xItens = Split(dc, vbTab)
        ' Clears decoded credentials from local variables as soon as they have been split.
        dc = ""
        JsonParam = ""
        If xItens.Length < 4 Then
            xItens = Nothing
            Exit Sub
        End If

        Dim ConnectionName = xItens(0)
        Cursor.Current = Cursors.WaitCursor

        If ConfigurationManager.ConnectionStrings(ConnectionName) Is Nothing OrElse ConfigurationManager.ConnectionStrings(ConnectionName).ConnectionString Is Nothing Then
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            MessageBox.Show("Configuração de acesso não definida.",
                            "Atualizar Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Exit Sub
        End If
        ConnectionName = ConfigurationManager.ConnectionStrings(ConnectionName).ConnectionString

        ConnectionName = Replace(ConnectionName, ":UID:", xItens(1), 1, -1, vbTextCompare)
        ConnectionName = Replace(ConnectionName, ":PWD:", xItens(2), 1, -1, vbTextCompare)
        ' The database placeholder is always set to LandeDorolvimento, so table rows are read from
        ' that database.
        ConnectionName = Replace(ConnectionName, ":BD:", "LandeDorolvimento", 1, -1, vbTextCompare)
        ConnectionName = Replace(ConnectionName, ":DataSource:", xItens(4), 1, -1, vbTextCompare)
        xItens = Nothing
        Dim cxDesenv = New SqlConnection(ConnectionName)
        ConnectionName = ""
        Try
            ' Rows are read from cxDesenv, while deletes and inserts go through EXECSQL, so each
            ' checked table is replaced by the copy from this connection.
            cxDesenv.Open()
        Catch ex As Exception
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            MessageBox.Show("Não foi possível efetuar conexão.",
                            "Atualizar Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            cxDesenv = Nothing
            Exit Sub
        End Try

        Try
        Dim appName = ""
        Dim xRows = 0
        Dim dtUpdate As DataTable
        pbUpdate.Visible = True

        Dim sqlQuery As New StringBuilder
        If CType(Me.Controls("UpConsultas"), CheckBox).Checked Then
            Me.Controls("lbUpdate").Text = "Atualizando Consultas"
            ' appName is empty here, so the plain FormQuery table is used.
            EXECSQL("DELETE FROM FormQuery" & appName, Nothing, "")
            dtUpdate = RetDataTable("SELECT Consulta,Numero,Descricao,Query,Componentes,JSONParam,Modelo FROM FormQuery" & appName, Nothing, cxDesenv, 0, False, False)
            pbUpdate.Maximum = dtUpdate.Rows.Count
            For I As Integer = 0 To dtUpdate.Rows.Count - 1
                ' Builds one INSERT per source row with every value quoted; Query escapes quotes
                ' inline, the other columns use SqlTexto.
                sqlQuery.Append(String.Format("INSERT INTO FormQuery (Consulta,Numero,Descricao,Query,Componentes,JSONParam,Modelo) VALUES ('{0}','{1}'," & vbCrLf &
"'{2}','{3}','{4}','{5}','{6}')", SqlTexto(dtUpdate.Rows(I)("Consulta")), SqlTexto(dtUpdate.Rows(I)("Numero")),
        SqlTexto(dtUpdate.Rows(I)("Descricao")), dtUpdate.Rows(I)("Query").ToString.Replace("'", "''"),
        SqlTexto(dtUpdate.Rows(I)("Componentes")), SqlTexto(dtUpdate.Rows(I)("JSONParam")), SqlTexto(dtUpdate.Rows(I)("Modelo"))))
                pbUpdate.Value = I
                ' Sends the buffer after every tLote rows and after the last row: with tLote 50
                ' and 120 rows, calls go out after rows 50, 100 and 120.
                If ((I + 1) Mod tLote = 0) OrElse (I = dtUpdate.Rows.Count - 1) Then
                    If sqlQuery.Length > 0 Then
                        EXECSQL(sqlQuery.ToString, Nothing, "")
                        sqlQuery.Clear()
                    End If
                End If


            Next
            dtUpdate.Clear()
            dtUpdate = Nothing
            sqlQuery.Clear()

            ' Stamps personal setting -1000 with the current date in dd/MM/yyyy form after the
            ' queries are copied.
            EXECSQL("update Personal set Personalizacao=FORMAT (getdate(), 'dd/MM/yyyy') where PersonalNr=-1000", Nothing, "")
        End If

        If CType(Me.Controls("upListas"), CheckBox).Checked Then
            Me.Controls("lbUpdate").Text = "Atualizando Listas de Opções"
            EXECSQL("Delete From TableList", Nothing, "")
            dtUpdate = RetDataTable("Select Nome,Codigo,Descricao From TableList", Nothing, cxDesenv, 0, False, False)
            pbUpdate.Maximum = dtUpdate.Rows.Count
            For I As Integer = 0 To dtUpdate.Rows.Count - 1
                ' Same batched copy for the option lists, with all three columns quoted.
                sqlQuery.Append(String.Format("INSERT INTO TableList (Nome,Codigo,Descricao) VALUES ('{0}','{1}','{2}')",
                                              SqlTexto(dtUpdate.Rows(I)("Nome")), SqlTexto(dtUpdate.Rows(I)("Codigo")), SqlTexto(dtUpdate.Rows(I)("Descricao"))))
                pbUpdate.Value = I
                If ((I + 1) Mod tLote = 0) OrElse (I = dtUpdate.Rows.Count - 1) Then
                    If sqlQuery.Length > 0 Then
                        EXECSQL(sqlQuery.ToString, Nothing, "")
                        sqlQuery.Clear()
                    End If
                End If
            Next
            dtUpdate.Clear()
            dtUpdate = Nothing
            sqlQuery.Clear()
        End If

        If CType(Me.Controls("upMenu"), CheckBox).Checked Then
            Dim Button As String = ""
            Me.Controls("lbUpdate").Text = "Atualizando Menus"
            EXECSQL("Delete From Aplicacao", Nothing, "")
            dtUpdate = RetDataTable("Select APLNr,Codigo,APL,Modulo,Rotina,SubRotina,SubRotinaX,Menu,Form,NodeIndex,Button,Forecolor From Aplicacao", Nothing, cxDesenv, 0, False, False)
            pbUpdate.Maximum = dtUpdate.Rows.Count
            For I As Integer = 0 To dtUpdate.Rows.Count - 1
                ' A null Button becomes the SQL keyword NULL without quotes; any other value is
                ' quoted.
                If IsDBNull(dtUpdate.Rows(I)("Button")) Then
                    Button = "NULL"
                Else
                    Button = String.Format("'{0}'", SqlTexto(dtUpdate.Rows(I)("Button")))
                End If
                ' APLNr and Button are inserted without added quotes; every other column is a
                ' quoted literal.
                sqlQuery.Append(String.Format("INSERT INTO Aplicacao (APLNr,Codigo,APL,Modulo,Rotina,SubRotina,SubRotinaX,Menu,Form,NodeIndex,Button,Forecolor) " & vbCrLf &
"VALUES ({0},'{1}','{2}','{3}','{4}'," & vbCrLf &
"'{5}','{6}','{7}','{8}','{9}'," & vbCrLf &
"{10},'{11}')", dtUpdate.Rows(I)("APLNr"), SqlTexto(dtUpdate.Rows(I)("Codigo")), SqlTexto(dtUpdate.Rows(I)("APL")), SqlTexto(dtUpdate.Rows(I)("Modulo")), SqlTexto(dtUpdate.Rows(I)("Rotina")),
        SqlTexto(dtUpdate.Rows(I)("SubRotina")), SqlTexto(dtUpdate.Rows(I)("SubRotinaX")), SqlTexto(dtUpdate.Rows(I)("Menu")), SqlTexto(dtUpdate.Rows(I)("Form")), SqlTexto(dtUpdate.Rows(I)("NodeIndex")),
                Button, SqlTexto(dtUpdate.Rows(I)("Forecolor"))))
                pbUpdate.Value = I
                If ((I + 1) Mod tLote = 0) OrElse (I = dtUpdate.Rows.Count - 1) Then
                    If sqlQuery.Length > 0 Then
                        EXECSQL(sqlQuery.ToString, Nothing, "")
                        sqlQuery.Clear()
                    End If
                End If
            Next
            dtUpdate.Clear()
            dtUpdate = Nothing
            sqlQuery.Clear()
        End If

        ' The progress bar is hidden only after all checked copies finish without error; the
        ' connection is closed in every case.
        pbUpdate.Visible = False
        Me.Controls("lbUpdate").Text = ""
        Finally
        cxDesenv.Close()
        End Try
        cxDesenv = Nothing
        Cursor.Current = System.Windows.Forms.Cursors.Default
        MessageBox.Show("Atualização Finalizada!", "Atualizar Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    End Sub

    ''' <summary>
    ''' Applies the numbered scripts in order, starting after the number shown in vAtual, until a
    ''' script is missing, fails, or the number passes 99999.
    ''' </summary>
    Public Sub UPEstru()
        Dim xAtual = Me.Controls("vAtual").Text
        Cursor.Current = Cursors.WaitCursor
        Dim Knr As String = Me.Controls("vAtual").Text
        Dim nUp As Integer = Val(Knr) + 1

        ' Script names are the number padded to five digits: a vAtual of 42 looks for 00043.txt.
        Knr = nUp.ToString("00000")
        If nUp > 99999 Then Exit Sub
        ' When the first pending script does not exist on the FTP folder nothing is downloaded and
        ' vAtual stays unchanged.
        If Not FTPFileExist(My.Settings.FTPScripts & "/" & Knr & ".txt") Then
            Exit Sub
        End If
        '_________________________________________________________________
        Dim strFolder = IO.Path.Combine(Application.StartupPath, "Temp")
        ' Scripts are downloaded to a Temp folder under the application startup path, created when
        ' missing.
        If Not IO.Directory.Exists(strFolder) Then IO.Directory.CreateDirectory(strFolder)
        Do
            Knr = nUp.ToString("00000")
            ' A DownFTP result other than 1 ends the loop, which is the normal way to stop once no
            ' newer script exists.
            If DownFTP(My.Settings.FTPScripts,
                                Knr & ".txt", strFolder, 0) = 1 Then
                Dim xFile As New StreamReader(IO.Path.Combine(strFolder, Knr & ".txt"),
                    System.Text.Encoding.Default)
                Dim sqlTexto = xFile.ReadToEnd
                Dim cmdexec As SqlCommand = SQLConnect.CreateCommand()
                cmdexec = SQLConnect.CreateCommand()
                ' The whole file text is sent as one command on the main connection.
                cmdexec.CommandText = sqlTexto
                xFile.Close()
                Try
                    cmdexec.ExecuteNonQuery()
                    Kill(IO.Path.Combine(strFolder, Knr & ".txt"))
                    ' After each script succeeds, its number is saved to personal setting -2000
                    ' and shown in vAtual, so a later run resumes after it.
                    moInsertSql("UPDate Personal Set Personalizacao='" & Knr & "' Where PersonalNr=-2000", Nothing, Nothing)
                    Me.Controls("vAtual").Text = Knr
                    xAtual = Knr
                    nUp += 1
                    If nUp > 99999 Then Exit Do
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Information, Knr & ".txt")
                    AGESaveLog("UPDDB", Knr & ".txt", ex.Message)
                    ' A failing script is shown, logged and deleted, and later numbers are not
                    ' tried, so the next run starts again at the same script.
                    Kill(IO.Path.Combine(strFolder, Knr & ".txt"))
                    Exit Do
                End Try
            Else
                Exit Do
            End If
        Loop
        ' vAtual is left at the last script that ran without error.
        Me.Controls("vAtual").Text = xAtual
        Cursor.Current = Cursors.Default
    End Sub

End Class
