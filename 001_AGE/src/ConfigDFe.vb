' Shows and saves the electronic fiscal document settings held in the docseconfig table, with
' access checks and a borderless window that the user drags by its caption label. Loading adds the
' form's handle to tbForms, checks the user's read right and then builds the controls from their
' XML definitions. Building also asks SQL Server for its edition to decide whether the
' save-XML-in-database boxes may be used. F5 saves only when the write right equals 1, after
' validation, inside one transaction on the shared connection. Folder text boxes are normalised to
' a trailing backslash and checked on disk by the Pos* functions.
Imports System.Xml.Linq
Imports System.Drawing.Point
Imports DGCodes
Imports AGEDeclares
Imports AGEClass
Imports AGE.QSQL
Imports AGE.AGEForms
Imports AGE.AGETables
Imports AGE.AGEGrid
Imports ETL

Public Class ConfigDFe

    ''' <summary>
    ''' Set by MouseDown and cleared by MouseUp on the caption label, so MouseMove only drags the
    ''' form while the button is held.
    ''' </summary>
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point

    Private clsQuery As New AGEQuery
    Private clsCtrls As New FormControls
    Private clsForm As New AGEForm
    Private clsDGV As New DGV
    Private clsGetTable As New GetTables
    Private clsKeyb As New AGEForms.KeyBoard

    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos, which also fills clsAcesso's Ler and Gravar values that
    ''' gate loading, saving and the menu buttons.
    ''' </summary>
    Private drAcesso As DataRow
    Private clsAcesso As New Acessocls

    ''' <summary>
    ''' Created only after the XML controls initialise, so the edition check in SetComps is the
    ''' first code to use it.
    ''' </summary>
    Private TTipForm As ToolTip

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' Adds one fixed extended-style bit to the creation parameters and keeps every flag
            ' the base class already set.
            cp.ExStyle = (cp.ExStyle Or 33554432)
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Dim Sender As Control

        ' F1 through F9 are always consumed here, even though TeclasAcao acts only on F5, so those
        ' keys never reach the focused control.
        If keyData >= Keys.F1 And keyData < Keys.F10 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = Keys.Delete Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        Else
            Sender = Control.FromHandle(msg.HWnd)
            Select Case Sender.GetType
                Case GetType(System.Windows.Forms.TextBox)
                    Dim txt As System.Windows.Forms.TextBox = Sender
                    Select Case keyData
                        Case Keys.Enter, Keys.Tab
                            ' For a multiline box, Enter and Tab leave this Select and reach the
                            ' base handling at the end, so they still type inside the box.
                            If Not txt.Multiline Then
                                Mula.key = Keys.Enter
                                Sender.Parent.SelectNextControl(txt, True, True, False, True)
                                Return True
                            End If
                        Case Keys.Down
                            ' With the browse flag set, Down opens the box's browse list and the
                            ' key is consumed; otherwise the control handles the arrow itself.
                            If Keyb.Num.Brw Then
                                clsCtrls.ClickXBrowse(txt, New EventArgs)
                                Return True
                            Else
                                Return MyBase.ProcessCmdKey(msg, keyData)
                            End If

                        Case Else
                            Dim retbase As Boolean = clsKeyb.KeybTxtBox(txt, New KeyEventArgs(keyData))
                            ' KeybTxtBox returning True passes the key on to the base handler;
                            ' False means it was handled and the key is consumed.
                            Return If(retbase, MyBase.ProcessCmdKey(msg, keyData), True)
                    End Select

                Case GetType(System.Windows.Forms.CheckBox)
                    Dim box As System.Windows.Forms.CheckBox = Sender
                    Dim retbase As Boolean = clsKeyb.KeybCheckBox(box, New KeyEventArgs(keyData))
                    Return If(retbase, MyBase.ProcessCmdKey(msg, keyData), True)

            End Select

            Return MyBase.ProcessCmdKey(msg, keyData)
        End If

    End Function

    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F5
                ' Saving needs Gravar to equal exactly 1; any other value makes F5 do nothing.
                If clsAcesso.Gravar = 1 Then UPDateForm()
        End Select
    End Sub

    Private Sub ConfigDFe_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetWindowText(tbForms.Rows(0).Item(0), Me.Handle)
        ' Passes the absolute value of the write right and zeros for the other button arguments
        ' each time the form becomes active.
        Call MenuBotoes(Math.Abs(clsAcesso.Gravar), 0, 0, 0, 0, 0)
    End Sub

    Private Sub ConfigDFe_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If System.Diagnostics.Debugger.IsAttached Then
            Programador.DDE.Text = Me.Name & "," & Me.Name & ","
        End If
    End Sub

    Private Sub ConfigDFe_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        ' Teardown runs in order: the form's query registration goes first, then the shared
        ' actPoint, then the window handle, then the helper references.
        clsGetTable.DelFormQuery(Me.Name)
        Mula.actPoint = Nothing

        ExitForm(Me.Handle.ToInt32)

        clsCtrls = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsDGV = Nothing
        clsQuery = Nothing
        clsGetTable = Nothing

        Me.BackgroundImage = Nothing

        MyBase.Dispose()
    End Sub

    Private Sub ConfigDFe_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Registers the handle before the access and setup checks, so the row is added even when
        ' the form then closes itself.
        tbForms.Rows.Add(Me.Handle)

        Cursor.Current = Cursors.WaitCursor

        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
        ElseIf Not SetComps() Then
            Me.Close()
        Else

        End If

        Cursor.Current = Cursors.Default
    End Sub

    Private Function FormAcessos() As Boolean
        Dim clsQuery As New UserApl
        drAcesso = clsQuery.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        ' Both parts are required: a missing access row or a read right of 0 or below both deny
        ' the form.
        Return (drAcesso IsNot Nothing) And clsAcesso.Ler > 0
    End Function

    Private Function SetComps() As Boolean
        Dim sucesso As Boolean = False

        If CheckBDConect() Then
            Dim imgSize As Size
            Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", imgSize)
            ' A zero width means no background image was found; sucesso stays False and the form
            ' closes with no message.
            If imgSize.Width <> 0 Then
                ' Centres the form in the MDI area; e.g. a 1000x700 area and a 600x400 image give
                ' a location of (200, 150).
                Me.Location = New Point((mdiRect.Width - imgSize.Width) / 2, (mdiRect.Height - imgSize.Height) / 2)

                ' The close label sits 2 px from the top-right corner and the caption fills the
                ' strip before it; e.g. a 600 px image with a 20 px close label puts the close
                ' label at x=578 and makes the caption 576 px wide.
                Me.lbClose.Location = New System.Drawing.Point(imgSize.Width - Me.lbClose.Width - 2, 2)
                Me.lbCaption.Location = New System.Drawing.Point(2, 2)
                Me.lbCaption.Size = New System.Drawing.Point(Me.lbClose.Left - 2, Me.lbClose.Height)

                Me.Size = imgSize

                sucesso = clsCtrls.InitXmlCtrls(Controls, Name, New Size(16, 16), 10)

                If sucesso Then
                    TTipForm = New ToolTip With {.AutoPopDelay = 5000, .InitialDelay = 1000, .ReshowDelay = 500, .ShowAlways = True, .IsBalloon = True}
                    ' The Config control's Tag must hold an XML string, as XElement.Parse throws
                    ' on anything else.
                    clsCtrls.TextGetCodigo(Controls.Item("Config"), XElement.Parse(Controls.Item("Config").Tag))

                    Dim sqlQuery As String = "SELECT SERVERPROPERTY('Edition') AS 'sqlEdicao'"
                    Dim tbConfig As New DataTable
                    Using sqlTable As New SqlClient.SqlDataAdapter(sqlQuery, [Global].SQLConnect)
                        sqlTable.Fill(tbConfig)
                    End Using
                    ' An empty result from the edition query also fails the setup, and the form
                    ' then closes without a message.
                    sucesso = tbConfig.Rows.Count > 0
                    If sucesso Then
                        ' Matches "express" anywhere in the edition name, ignoring case; in that
                        ' case both database-save boxes are cleared, locked and given an
                        ' explanatory tooltip.
                        If tbConfig.Rows(0).Item("sqlEdicao").ToString.ToLower().Contains("express") Then
                            CType(Controls.Item("SalvarBDNFe"), CheckBox).Checked = False
                            Controls.Item("SalvarBDNFe").Enabled = False
                            CType(Controls.Item("SalvarBDMDFe"), CheckBox).Checked = False
                            Controls.Item("SalvarBDMDFe").Enabled = False
                            TTipForm.SetToolTip(Controls.Item("SalvarBDNFe"), "Opção não disponível para o banco de dados SQL Server versão Express.")
                            TTipForm.SetToolTip(Controls.Item("SalvarBDMDFe"), "Opção não disponível para o banco de dados SQL Server versão Express.")
                        Else
                            Controls.Item("SalvarBDNFe").Enabled = True
                            Controls.Item("SalvarBDMDFe").Enabled = True
                            TTipForm.SetToolTip(Controls.Item("SalvarBDNFe"), "Define se o XML deve ser gravado dentro do banco de dados. Converse com seu departamento de T.I. antes de marcar essa opção!")
                            TTipForm.SetToolTip(Controls.Item("SalvarBDMDFe"), "Define se o XML deve ser gravado dentro do banco de dados. Converse com seu departamento de T.I. antes de marcar essa opção!")

                        End If
                    End If

                Else
                    MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", MessageBoxButtons.OK, MessageBoxIcon.None)
                End If
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If

        Return sucesso
    End Function

    Private Function UPDateForm() As Integer
        UPDateForm = 0
        If VDUPDate() Then
            Using Tran As SqlClient.SqlTransaction = [Global].SQLConnect.BeginTransaction
                Dim update() As String = {"", ""}
                ' Only controls whose insert attribute is "DF" feed the UPDATE and INSERT column
                ' lists below.
                Dim Ctrls As IEnumerable(Of Control) = clsForm.SelectCtrls(Controls, "insert", {"DF"})
                Dim ctrlsCheck As IEnumerable(Of Control) = clsForm.SelectCtrls(Controls, "insert", {"ck"})

                update(0) = clsForm.ControlsUpdate(Ctrls, 0)

                ' The UPDATE has no WHERE clause, so it rewrites every row of docseconfig; on an
                ' empty table it affects none and the INSERT below runs instead.
                Dim sql As String = "UPDate docseconfig Set " & update(0)

                UPDateForm = moInsertSql(sql, Tran, Nothing)

                ' A result of 0 from the UPDATE is taken as no existing row, so the same controls
                ' are turned into a column list and value list for an INSERT.
                If UPDateForm = 0 Then
                    update = clsForm.ControlsInsert(Ctrls, 0)
                    sql = "Insert Into docseconfig(" & update(0).ToString & ") Values(" & update(1).ToString & ")"
                    UPDateForm = moInsertSql(sql, Tran, Nothing)
                End If

                If UPDateForm > 0 Then
                    Tran.Commit()
                    MessageBox.Show("Configurações gravadas com sucesso.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else 'Desfaz as alterações
                    Tran.Rollback()
                    ' Shows the message left in Mula.var if there is one, else a generic failure
                    ' text; Mula.var is cleared afterwards so it does not carry into the next
                    ' save.
                    MessageBox.Show(IIf(Mula.var <> "", Mula.var, "Não foi possível gravar Configurações."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Tran.Dispose()
            End Using
            Mula.var = ""
        End If
    End Function

    Private Function VDUPDate() As Boolean
        VDUPDate = True
        ' Select Case True tries the cases in order, so the connection and empty-field checks run
        ' only when Mula.Sucesso is set.
        Select Case True
            Case Not Mula.Sucesso
                Return False
            Case Not CheckBDConect()
                Return False
            Case Else
                Return VDNullValue()
        End Select
    End Function

    Private Function VDNullValue() As Boolean
        VDNullValue = True
        Dim Controls As IEnumerable(Of Control)
        ' Picks the text controls whose nullvalue attribute is "0" as the fields that must not be
        ' left empty.
        Controls = clsForm.SelectTexts(Me.Controls, "nullvalue", {"0"})
        Dim CtrlFocus As Control = clsCtrls.TextNullValue(Controls)

        If CtrlFocus IsNot Nothing Then
            ' A hidden or disabled control cannot take focus, so focus goes to the control named
            ' in the focusfound attribute of its Tag XML.
            If CtrlFocus.Visible = False Or CtrlFocus.Enabled = False Then
                Dim elem As XElement = XElement.Parse(CtrlFocus.Tag)

                Me.Controls.Item(elem.@focusfound).Focus()
            Else
                CtrlFocus.Focus()
            End If
            VDNullValue = False
        End If
    End Function

#Region "Caption"

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' Detaching the Leave and Validating handlers first means closing does not run them on the
        ' text box being left.
        If TypeOf Me.ActiveControl Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If
        Me.Close()
    End Sub

    Private Function PosPastaConfigNFe(ByVal sender As TextBox, elem As XElement) As Boolean
        PosPastaConfigNFe = True
        ' Normalises to exactly one trailing backslash, e.g. "C:\DFe" and "C:\DFe\\" both become
        ' "C:\DFe\"; the text changes even when the folder check then fails.
        sender.Text = sender.Text.TrimEnd("\"c) & "\"
        If Not PastaInfo(sender.Text) Then Return False

    End Function

    Private Function PosPastaSaidaNFe(ByVal sender As TextBox, elem As XElement) As Boolean
        PosPastaSaidaNFe = True
        sender.Text = sender.Text.TrimEnd("\"c) & "\"
        If PastaInfo(sender.Text) Then
            ' Derives both subfolders from the output folder, e.g. "D:\Saida\" sets
            ' "D:\Saida\XML\" and "D:\Saida\WS\"; they are written only when the folder exists.
            Me.Controls.Item("XMLNFe").Text = sender.Text & "XML\"
            Me.Controls.Item("WSNFe").Text = sender.Text & "WS\"
        Else
            Return False
        End If

    End Function

    Private Function PosLogPathNFe(ByVal sender As TextBox, elem As XElement) As Boolean
        PosLogPathNFe = True
        sender.Text = sender.Text.TrimEnd("\"c) & "\"
        If Not PastaInfo(sender.Text) Then Return False

    End Function

    Private Function PosPastaEntradaNFe(ByVal sender As TextBox, elem As XElement) As Boolean
        PosPastaEntradaNFe = True
        sender.Text = sender.Text.TrimEnd("\"c) & "\"
        If Not PastaInfo(sender.Text) Then Return False

    End Function

    Private Function PosPastaConfigMDFe(ByVal sender As TextBox, elem As XElement) As Boolean
        PosPastaConfigMDFe = True
        sender.Text = sender.Text.TrimEnd("\"c) & "\"
        If Not PastaInfo(sender.Text) Then Return False

    End Function

    Private Function PosPastaSaidaMDFe(ByVal sender As TextBox, elem As XElement) As Boolean
        PosPastaSaidaMDFe = True
        sender.Text = sender.Text.TrimEnd("\"c) & "\"
        If PastaInfo(sender.Text) Then
            ' Same derivation as for NFe: the XML and WS subfolders are placed under the checked
            ' MDFe output folder.
            Me.Controls.Item("XMLMDFe").Text = sender.Text & "XML\"
            Me.Controls.Item("WSMDFe").Text = sender.Text & "WS\"
        Else
            Return False
        End If

    End Function

    Private Function PosLogPathMDFe(ByVal sender As TextBox, elem As XElement) As Boolean
        PosLogPathMDFe = True
        sender.Text = sender.Text.TrimEnd("\"c) & "\"
        If Not PastaInfo(sender.Text) Then Return False

    End Function

    Private Function PastaInfo(Pasta As String) As Boolean
        PastaInfo = True

        ' A relative folder (the seeded "DFe\NFe\") is taken under the startup path, as the DF-e
        ' engines (AGENFe, AGEMDFe) take it.
        Dim info As New System.IO.DirectoryInfo(IO.Path.Combine(Application.StartupPath, Pasta))
        Try
            Select Case True
                Case Not info.Exists
                    MessageBox.Show("Pasta não encontrada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
                Case info.Attributes = IO.FileAttributes.ReadOnly
                    MessageBox.Show("Pasta somente leitura.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
            End Select

        Catch ex As Exception
            ' Any error while reading the folder's state makes the check fail without a message to
            ' the user.
            Return False
        End Try
    End Function

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Stores the negated click point inside the label, so each move places the form at the
        ' cursor minus that point; e.g. a click at (30, 5) with the cursor at (500, 300) moves the
        ' form to (470, 295).
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp

        isMouseDown = False

    End Sub
#End Region

    Private Sub XBrowse()
        ' Re-runs the XML control initialisation with 1 as the last argument, where loading passes
        ' 10.
        clsCtrls.InitXmlCtrls(Controls, Name, New Size(16, 16), 1)
    End Sub


End Class
