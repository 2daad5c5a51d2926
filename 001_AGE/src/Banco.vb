Imports Galdenix
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports System.ComponentModel
Imports AGE.AGEForms
Imports AGEClass
Imports VB = Microsoft.VisualBasic
Imports AGE.AGEDeclares
Imports AGE.QSQL
''' <summary>
''' Maintains a bank (Banco table) and its bank accounts (BancoConta table) in a borderless form
''' whose size and background come from an image, with its fields set up from XML kept in each
''' control's Tag. Load first checks access through FormAcessos, and the permissions it stores in
''' clsAcesso later decide whether F5 (save) and F7 (delete) do anything. Keys are routed through
''' ProcessCmdKey: Enter and Tab move between fields, and F1, F3, F5 and F7 run TeclasAcao. Saving
''' always upserts the Banco row before it inserts or updates the BancoConta row, and F3, a
''' successful save and a delete all reset the inputs through CancelInput. The account number is
''' changed on its own through EditContaBancaria, which checks for duplicates and updates the row in
''' one SQL batch.
''' </summary>
Public Class Banco
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    Private xmlForm As System.Xml.XmlElement
    Private TTForm As ToolTip
    Private clsCtrls As New FormControls
    Private clsForm As New AGEForm
    Private clsKeyb As New KeyBoard
    Private drAcesso As DataRow
    Private clsAcesso As Acessocls
    Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' WS_EX_COMPOSITED makes Windows paint the form and all its child controls
            ' double-buffered, which stops the image-backed layout from flickering while it
            ' redraws.
            cp.ExStyle = cp.ExStyle Or &H2000000 'WS_EX_COMPOSITED
            Return cp
        End Get
    End Property
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim FC As Control
        Select Case True
            ' F1 is 112 and F10 is 121, so only F1 to F9 with no modifier fall in this range,
            ' because modifier bits push keyData above it. Only F1, F3, F5 and F7 have actions,
            ' but F2, F4, F6, F8 and F9 are also consumed here and never reach the controls.
            Case keyData >= Keys.F1 And keyData < Keys.F10
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = Keys.Delete
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else
                ' Every key not handled above is dispatched on the type of the control that has
                ' focus.
                FC = Control.FromHandle(msg.HWnd)
                Select Case FC.GetType
                    Case GetType(TextBox)
                        Dim TB As TextBox = DirectCast(FC, TextBox)
                        Select Case keyData
                            Case Keys.Enter, Keys.Tab
                                ' Enter and Tab are both recorded as Enter in Mula.key before
                                ' focus moves on, so any code that reads it cannot tell the two
                                ' apart.
                                Mula.key = Keys.Enter
                                FC.Parent.SelectNextControl(TB, True, True, False, True)
                                Return True
                            Case Keys.Down And Keyb.Num.Brw
                                clsCtrls.ClickBrowse(TB, New EventArgs)
                                Return True
                            Case Else
                                ' KeybTxtBox decides what happens to the key: True lets the
                                ' default processing run, False consumes the key.
                                Dim ok As Boolean = clsKeyb.KeybTxtBox(TB, New KeyEventArgs(keyData))
                                Return If(ok, MyBase.ProcessCmdKey(msg, keyData), True)
                        End Select
                    Case GetType(CheckBox)
                        If keyData = Keys.Enter Then
                            FC.Parent.SelectNextControl(FC, True, True, False, True)
                            Return True
                        End If
                    Case GetType(DataGridView)
                        ' Keys.LButton (1) Or Keys.Back (8) gives 9, which is the value of
                        ' Keys.Tab, so the second test matches Shift+Tab.
                        If keyData = Keys.Tab Or keyData = (Keys.LButton Or Keys.Back Or Keys.Shift) Then
                            Select Case FC.Name.ToLower
                                Case Is = "fgbrowse"
                                    ' The grid's Tag XML names its bound field in the datafield
                                    ' attribute. When the user tabs out, that TextBox gets back
                                    ' the value kept in the "tag" attribute of its own Tag XML.
                                    Dim ele As XElement = XElement.Parse(FC.Tag)
                                    Select Case True
                                        Case TypeOf Me.Controls(ele.@datafield) Is TextBox
                                            Dim TXB As TextBox = Me.Controls(ele.@datafield)
                                            Dim eez As XElement = XElement.Parse(TXB.Tag)
                                            TXB.Text = eez.@tag
                                    End Select
                            End Select
                        End If
                End Select
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' The form's caption is used as the search term, with spaces turned into "+", so a
                ' caption of "Cadastro de Banco" searches for "Cadastro+de+Banco".
                Dim fmt As String = "https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+")
                Process.Start(fmt)
            Case Keys.F3
                CancelInput()
            Case Keys.F7
                ' Save and delete act only when the stored permission is exactly 1.
                If clsAcesso.Excluir = 1 Then DeleteForm()
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then UPDateForm()
        End Select
    End Sub
    Private Sub Banco_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetWindowText(tbForms.Rows(0)(0), Me.Handle)
        ' Math.Abs turns the Gravar and Excluir permission values into the state of the menu
        ' buttons each time the form comes to the front.
        Aplicacao.MenuBotoes(Math.Abs(clsAcesso.Gravar), 1, 1, Math.Abs(clsAcesso.Excluir), 0, 0)
        AUTIOSQL.SetCurDecimal(0)
    End Sub
    Private Sub Banco_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If Debugger.IsAttached Then Programador.DDE.Text = "banco," & Me.Name & ","
    End Sub
    Private Sub Banco_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Teardown clears the clipboard, detaches the grid's data source and drops the helper
        ' objects. The window handle is then passed to ExitForm as an Int32.
        My.Computer.Clipboard.Clear()
        Me.fgBrowse.DataSource = Nothing
        clsCtrls = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsAcesso = Nothing
        TTForm = Nothing
        Me.BackgroundImage = Nothing
        Aplicacao.ExitForm(Me.Handle.ToInt32)
    End Sub
    Private Sub Banco_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The handle row is added before the access check, so a form that is refused still has a
        ' row in tbForms.
        tbForms.Rows.Add(Me.Handle)
        ' Access is checked before the components are built. Either failure closes the form, and a
        ' failed SetComps shows no message of its own.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        ElseIf Not SetComps() Then
            Me.Close()
            Exit Sub
        End If
        TTForm = New ToolTip With {
            .AutoPopDelay = 5000,
            .InitialDelay = 1000,
            .ReshowDelay = 500,
            .ShowAlways = True,
            .IsBalloon = True
        }
        ' The tooltip on lContaBancaria points to the dialog that edits the account number.
        TTForm.SetToolTip(Me.Controls("lContaBancaria"), "Editar Conta Bancária")

        Me.lbCaption.SendToBack()
    End Sub
    Private Function FormAcessos() As Boolean
        Dim QUSER As New UserApl
        ' clsAcesso is read right after this call and by every later permission check, so the form
        ' depends on GetAcesso having filled it.
        drAcesso = QUSER.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        ' Access needs an access row and a Ler (read) permission above zero.
        Return If(drAcesso IsNot Nothing And clsAcesso.Ler > 0, True, False)
    End Function
    Private Function PosBancoNr(sender As TextBox, ele As XElement) As Boolean
        Dim ok As Boolean = True
        Dim ctrls As Integer = Me.Controls.Count
        ' Picks controls through SelectControls, starting at ContaBancaria and matching the
        ' "notify" attribute value "9", and clears them, so account fields do not stay on screen
        ' after the bank number changes.
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "ContaBancaria", ctrls, "notify", "9"))
        Return ok
    End Function
    Private Function PosXContaBancaria(sender As TextBox, ele As XElement) As Boolean
        Dim ok As Boolean = False
        Dim ctrls As Integer = Me.Controls.Count
        ' Works the same way as PosBancoNr but starts at ContaDAC, and it always returns False.
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "ContaDAC", ctrls, "notify", "9"))
        Return ok
    End Function
    Private Sub CancelInput()
        Dim ctrls As Integer = Me.Controls.Count
        ' Clears the input fields from BancoNr onward and puts the cursor back on BancoNr, ready
        ' for the next bank.
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "BancoNr", ctrls, "notify", "9"))
        Me.Controls("BancoNr").Focus()
    End Sub
    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus
        Dim ele As XElement = XElement.Parse(sender.tag)
        If TypeOf Me.Controls(ele.@datafield) Is TextBox Then
            ' The handler is removed before it is added, so focusing the grid many times still
            ' leaves exactly one TxtLost subscription on the bound TextBox.
            RemoveHandler Me.Controls(ele.@datafield).Leave, AddressOf clsCtrls.TxtLost
            AddHandler Me.Controls(ele.@datafield).Leave, AddressOf clsCtrls.TxtLost
        End If
    End Sub
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' A double-click is handled as if Enter had been pressed in the grid's key navigation.
        clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub
    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Centers the form in mdiRect. For example, a rectangle 1000 wide and a form 600 wide
        ' gives a left edge of 200.
        Me.Location = New Point(CInt((mdiRect.Width - Me.Width) / 2), CInt((mdiRect.Height - Me.Height) / 2))
    End Sub
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Keeps the negated click point inside the label. MouseMove adds it to the screen cursor
        ' position, so a click at (30,5) with the cursor at (500,300) moves the form to (470,295)
        ' and the grabbed point stays under the cursor.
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
    Private Function PosUF(sender As TextBox, Elem As XElement) As Boolean
        Dim ok As Boolean = True
        ' Address fields clear in a cascade: a new state (UF) clears everything from Municipio up
        ' to CodLog and blanks CEP, and PosMunicipio and PosLogradouro below do the same from
        ' further down the chain.
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "Municipio", "CodLog", "notify", "9"))
        Me.Controls("CEP").Text = ""
        Return ok
    End Function
    Private Function PosMunicipio(sender As TextBox, Elem As XElement) As Boolean
        Dim ok As Boolean = True
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "Logradouro", "CodLog", "notify", "9"))
        Me.Controls("CEP").Text = ""
        Return ok
    End Function
    Private Function ShowEditControl(sender As Control) As Boolean
        Dim clsEdit As New EditControl With {
            .ShowInTaskbar = False
        }
        clsEdit.ShowForm(sender, "")
        ' The dialog reports its outcome through the "return" attribute it writes into the
        ' sender's Tag XML, and only the text "true" counts as success.
        Return OForm.XETag.Attribute(sender, "return") = "true"
    End Function
    Private Sub SetUSer()
        Dim ary() As String = {"UserCad", "UserAlt"}
        For Each fld As String In ary
            ' The current user number becomes the default value for both the creating-user and
            ' last-changing-user fields, and both timestamps are filled with the same moment down
            ' to the millisecond.
            OForm.XETag.SetAttribute(Me.Controls(fld), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    Private Function UpContaBancaria(sender As Control, elem As XElement) As Boolean
        ' The account number can only be edited when an account is loaded, which is shown by a
        ' non-empty BancoContaNr.
        If Me.Controls("BancoContaNr").Text = "" Then Return False
        Return ShowEditControl(sender)
    End Function
    Private Function EditContaBancaria(sender As Galdenix.Button) As Boolean
        ' Stops at once if there is no database connection.
        If Not DBSQL.Funcs.CheckConnect() Then Return False

        Dim resultado As (iRet As Integer, oMsg As String, errMsg As String) = (0, "", "")
        Dim lParms As New List(Of SqlParameter) From {
                New SqlParameter("@ContaBancaria", sender.ParentForm.Controls("NewValue").Text),
                New SqlParameter("@BancoContaNr", CDec(Me.Controls("BancoContaNr").Text)),
                New SqlParameter("@BancoNr", CDec(Me.Controls("BancoNr").Text))
            }
        Dim strUpdate As String = "Update BancoConta Set ContaBancaria=@ContaBancaria Where BancoContaNr=@BancoContaNr"
        ' One batch sets @ret to a message if another account of the same bank already has the new
        ' number. If there is no duplicate it runs the update and returns @@ROWCOUNT, otherwise it
        ' returns the message text.
        Dim strCmd As String = String.Format("Declare @ret as varchar(250);{0} " &
                                                 "Select @ret='Já existe uma Conta com este número' From BancoConta" & vbCrLf &
                                                 " Where BancoNr=@BancoNr And ContaBancaria=@ContaBancaria And Not BancoContaNr=@BancoContaNr{1} " &
                                                 "if @ret Is null begin {2}{3} SELECT @@ROWCOUNT ret end {4} else Select @ret ret ", vbCr, vbCr, vbCr, strUpdate, vbCr)
        Using trans As SqlTransaction = Global.ETL.Global.SQLConnect.BeginTransaction
            Try
                Dim command As New SqlCommand With {
                        .CommandText = strCmd,
                        .Connection = Global.ETL.Global.SQLConnect,
                        .Transaction = trans
                    }
                Using Cmd As SqlCommand = command
                    Cmd.Parameters.AddRange(lParms.ToArray())
                    Dim result As Object = Cmd.ExecuteScalar()
                    ' A numeric result is the row count from the update. A text result is the
                    ' duplicate message, which is thrown as a DataException so that the shared
                    ' catch rolls the update back and shows that message.
                    Select Case CBool(IsNumeric(result))
                        Case True
                            resultado.iRet = CInt(result)
                            resultado.oMsg = "Conta Bancária editada com sucesso."
                        Case Else
                            Throw New AGEClass.DataException(result.ToString())
                    End Select
                End Using
                trans.Commit()
            Catch e As AGEClass.DataException
                trans.Rollback()
                resultado.iRet = 0
                resultado.oMsg = e.Message
            Catch ex As Exception
                trans.Rollback()
                resultado.iRet = 0
                ' Any other failure shows a generic message and keeps the exception text, and a
                ' non-empty errMsg is what causes the log entry after the transaction.
                resultado.oMsg = "Não foi possível Editar Conta Bancária."
                resultado.errMsg = ex.Message
            End Try
        End Using
        If resultado.errMsg <> "" Then DGCodes.AGESaveLog(String.Format("{0}-{1}", Me.Name, "EditContaBancaria"), resultado.oMsg, resultado.errMsg)
        If resultado.oMsg <> "" Then MessageBox.Show(resultado.oMsg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Only after at least one row changed is the new value copied into ContaBancaria, with its
        ' "tag" attribute synced to the same value. Focus then moves on to AgenciaNr through
        ' GoFocus.
        If resultado.iRet > 0 Then
            Me.Controls("ContaBancaria").Text = sender.ParentForm.Controls("NewValue").Text
            OForm.XETag.SetAttribute(Me.Controls("ContaBancaria"), "tag", Me.Controls("ContaBancaria").Text)
            sender.GoFocus = Me.Controls("AgenciaNr").Handle
        End If
        Return resultado.iRet > 0
    End Function
    Private Function PosLogradouro(sender As TextBox, Elem As XElement) As Boolean
        Dim ok As Boolean = True
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, "Endereco", "CodLog", "notify", "9"))
        Me.Controls("CEP").Text = ""
        Return ok
    End Function
    Private Function SetComps() As Boolean
        Dim Success As Boolean = False
        If AUTIOSQL.CheckBDConect() Then
            Dim ImWH As New Size
            ' FormImage reports the image size through ImWH. A width of 0 means no image was
            ' found, and Load then closes the form.
            Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", ImWH)
            If ImWH.Width = 0 Then Return Success

            Me.Location = New Point(CInt((mdiRect.Width - ImWH.Width) / 2), CInt((mdiRect.Height - ImWH.Height) / 2))
            ' Layout follows the image. With an image 800 wide and lbClose 20 wide, lbClose sits
            ' at x=778, and lbCaption runs from x=2 to lbClose's left edge minus 2, which gives a
            ' width of 776.
            Me.lbClose.Location = New Point(ImWH.Width - Me.lbClose.Width - 2, 2)
            Me.lbCaption.Location = New Point(2, 2)
            Me.lbCaption.Size = New Point(Me.lbClose.Left - 2, Me.lbClose.Height)
            Me.Size = ImWH
            Success = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
            If Success Then
                Aplicacao.GradeStyle(Me.fgBrowse, "Green")
                AUTIOSQL.SetDecimais()
            End If
            ' RecPag is set to "2" whenever the database check passes, even if InitXmlCtrls
            ' failed.
            Me.Controls("RecPag").text = "2"
        End If
        Return Success
    End Function
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        If TypeOf (Me.ActiveControl) Is TextBox Then
            ' The Leave and Validating handlers are detached from the active TextBox first, so
            ' closing the form does not run that field's leave and validation logic.
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If
        Me.Close()
    End Sub
    Private Sub XBrowse()
        clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
    End Sub
    Private Function UPDateForm() As Integer
        Dim iRet As Integer = 0

        Dim sSql As String = ""
        ' Select Case True checks the cases in order and stops at the first one that is True. A
        ' failed active-field check or a missing required field ends the save with nothing
        ' written, and InsBanco, which writes the Banco row, only runs after both checks pass.
        Select Case True
            Case Not clsCtrls.VDActiveCtrl(Me.ActiveControl)
            Case (Not VDUPDate())
            Case InsBanco()
                Dim sParam() As String = {"", ""}
                ' The "insert" attribute marks which controls take part: values starting with "c."
                ' are columns to write, and values starting with "ck" build the WHERE clause.
                Dim Items As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", New String() {"c."})
                Dim Where As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", New String() {"ck"})
                sParam(0) = clsForm.ControlsUpdate(Items, 1)
                sParam(1) = clsForm.ControlsWhere(Where, 0)
                ' No account number means a new account. The insert path rebuilds the column and
                ' value lists and starts the balance columns at zero.
                If Me.Controls("BancoContaNr").Text = "" Then
                    Items = clsForm.SelectCtrls(Me.Controls, "insert", New String() {"c."})
                    sParam = clsForm.ControlsInsert(Items, 1)
                    sSql = "Insert Into BancoConta(" & sParam(0).ToString & ",Saldo,Vinculado,Emitidos,Disponivel) Values(" & sParam(1).ToString & ",0,0,0,0)"
                    Using vTrans As SqlTransaction = Global.ETL.Global.SQLConnect.BeginTransaction
                        iRet = DGCodes.moInsertSql(sSql, vTrans, Nothing)
                        If iRet = 0 Then
                            vTrans.Rollback()
                            MessageBox.Show("Não foi possível gravar conta bancária.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else
                            vTrans.Commit()
                        End If
                    End Using
                Else
                    sSql = "UPDate BancoConta Set " & sParam(0) & " where " & sParam(1)
                    Using vTrans As SqlTransaction = Global.ETL.Global.SQLConnect.BeginTransaction
                        iRet = DGCodes.moInsertSql(sSql, vTrans, Nothing)
                        If iRet = 0 Then
                            vTrans.Rollback()
                            MessageBox.Show("Não foi possível gravar conta bancária", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else
                            vTrans.Commit()
                        End If
                    End Using
                End If
        End Select
        ' After a successful insert or update the inputs are reset, and the caller gets the number
        ' of affected rows.
        If iRet > 0 Then CancelInput()
        Return iRet
    End Function
    Private Function VDUPDate() As Boolean
        Dim ok As Boolean = True
        ' Picks the controls whose "nullvalue" attribute is "0", and TextNullValue returns the
        ' first of them that needs input, or Nothing.
        Dim ctrls As IEnumerable(Of Control) = clsForm.SelectTexts(Me.Controls, "nullvalue", New String() {"0"})
        Dim focus As Control = clsCtrls.TextNullValue(ctrls)
        If focus IsNot Nothing Then
            ' A hidden or disabled control cannot take focus, so focus goes to the control named
            ' in its "focusfound" attribute, or to the control itself when that attribute is
            ' empty. The attribute is only set on a parsed copy, so the control's Tag is not
            ' changed.
            If Not focus.Visible Or Not focus.Enabled Then
                Dim eF As XElement = XElement.Parse(focus.Tag)
                If String.IsNullOrEmpty(eF.@focusfound) Then eF.@focusfound = focus.Name
                Me.Controls(eF.@focusfound).Focus()
            Else
                focus.Focus()
            End If
            ok = False
        End If
        Return ok
    End Function
    Private Function InsBanco() As Boolean
        Dim Retorno As Boolean
        Dim Ok As Boolean = True
        ' Single quotes in the bank name are doubled so they stay inside the SQL string literal.
        Dim sSql As String = "UPDate Banco Set Banco='" & Replace(Me.Controls("Banco").Text, "'", "''") & "' Where BancoNr=" & Aplicacao.DBNumber(Me.Controls("BancoNr").Text)
        Using trans = Global.ETL.Global.SQLConnect.BeginTransaction
            ' Tries an update first. If no row changed, or Mula.var holds text, it falls back to
            ' an insert in the same transaction.
            If DGCodes.moInsertSql(sSql, trans, Nothing) <> 0 And Mula.var = "" Then
                trans.Commit()
                Retorno = True
            Else
                sSql = "Insert Into Banco (" &
                    "BancoNr," &
                    "Banco" &
                    ") Values(" &
                    Aplicacao.DBNumber(Me.Controls("BancoNr").Text) & "," &
                    "'" & Replace(Me.Controls("Banco").Text,
                       "'", "''") & "'" &
                    ")"
                If DGCodes.moInsertSql(sSql, trans, Nothing) <> 0 And Mula.var = "" Then
                    trans.Commit()
                Else
                    trans.Rollback()
                    If Mula.var <> "" Then Mula.var = "Não foi possível gravar Banco."
                    Ok = False
                End If
            End If
            ' Any text left in Mula.var is shown and then cleared, so the next database call
            ' starts with it empty.
            If Mula.var <> "" Then MessageBox.Show(Mula.var, "Banco", MessageBoxButtons.OK)
            Mula.var = ""
        End Using
        ' The result is Ok, so the method returns False only when the insert fallback fails.
        Retorno = Ok
        Return Retorno
    End Function
    Private Sub DeleteForm()
        ' Nothing is deleted until a bank is loaded.
        If Me.Controls("BancoNr").Text = "" Then Exit Sub
        Dim sSql As String
        Dim Rows As Integer
        Dim QDEL As New AGEDelete
        ' A loaded account number means only that account is deleted. Without one, the whole bank
        ' is deleted.
        If Me.Controls("BancoContaNr").Text <> "" Then
            If Not MessageBox.Show("Confirma a exclusão da Conta Bancária?", "Exclusão Conta Bancária",
                                   MessageBoxButtons.YesNo) = DialogResult.Yes Then Exit Sub
            Dim PrimKey As String = Aplicacao.DBNumber(Me.Controls("BancoContaNr").Text)
            Cursor.Current = Cursors.WaitCursor
            ' The delete statement runs only when TBDelete returns a positive count, and it runs
            ' without a transaction.
            If QDEL.TBDelete(Me, "BancoConta", "DeleteConta", PrimKey) > 0 Then
                sSql = "Delete From BancoConta Where BancoContaNr=" & PrimKey
                Rows = DGCodes.moInsertSql(sSql, Nothing, Nothing)
                If Mula.var <> "" Then
                    MessageBox.Show(Mula.var, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    Mula.var = ""
                End If
                CancelInput()
            End If
            Cursor.Current = Cursors.Default
        Else
            If Not MessageBox.Show("Confirma a exclusão do Banco?",
                                   "Exclusão Banco",
                                   MessageBoxButtons.YesNo) = DialogResult.Yes Then Exit Sub
            Dim PrimKey As String = Aplicacao.DBNumber(Me.Controls("BancoNr").Text)
            Cursor.Current = Cursors.WaitCursor
            ' Uses the same TBDelete step as the account branch but with "DeleteBanco" and the
            ' bank's key, before the Banco row itself is removed.
            If QDEL.TBDelete(Me, "BancoConta", "DeleteBanco", PrimKey) > 0 Then
                sSql = "Delete From Banco Where BancoNr=" & PrimKey
                Rows = DGCodes.moInsertSql(sSql, Nothing, Nothing)
                If Mula.var <> "" Then
                    MessageBox.Show(Mula.var, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    Mula.var = ""
                End If
                CancelInput()
            End If
            Cursor.Current = Cursors.Default
        End If
    End Sub
End Class
