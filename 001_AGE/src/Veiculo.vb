' Implements a vehicle maintenance form whose fields are driven by an XML definition loaded under
' the form's name, with each control's TabIndex minus one selecting its XML row. Load checks
' access rights, loads the XML, then wires focus, validation, double-click and lookup handlers to
' each control named by a row's datafield. A shared lookup grid, fgBrowse, opens beneath a text
' box and remembers that box's name in vtControlCall(0) until the grid loses focus. Function keys
' F3, F5 and F7 clear, save or delete the record; saving updates first and inserts if no row
' changed, inside one transaction.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Xml.Serialization
Imports AGE.AGEForms
Public Class Veiculo
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    ''' <summary>
    ''' Slot 0 holds the name of the text box that opened fgBrowse; the key and lost-focus handlers
    ''' of the grid read it, and the grid's LostFocus resets all three slots to empty strings.
    ''' </summary>
    Private vtControlCall() As String = {"", "", ""}
    Private nLastCol As Integer = 0, nLastWidth As Integer = 0
    ''' <summary>
    ''' XML rows in control tab order: child node n describes the control whose TabIndex is n + 1,
    ''' so every lookup below subtracts one from TabIndex.
    ''' </summary>
    Private xmlForm As Xml.XmlElement
    Private dtGrade As DataTable
    Private clsCSource = New AGEClass.ACSource
    Private clsCtrls As New FormControls
    Private clsForm As New AGEForm
    Private clsXML As New XMLForm
    Private clsKeyb As New KeyBoard
    Private clsCellType As New Keyb.DGCellType
    Private drAcesso As DataRow
    ''' <summary>
    ''' Permission flags filled by FormAcessos; Ler must be above zero to open the form, and Gravar
    ''' and Excluir equal to 1 enable saving and deleting.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls
    Private clsSql As New QSQL.AGEDelete

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' Enable the WS_EX_COMPOSITED style to help reduce flicker.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' Cleared on every key so that only the Shift+Tab and Enter paths below leave a value for
        ' shared code to read.
        AGEDeclares.Mula.key = 0
        Dim Ctrl As Control
        ' The strict comparisons let only keys between F1 and F10, exclusive, reach TeclasAcao,
        ' which acts on F3, F5 and F7 alone.
        If (keyData) > System.Windows.Forms.Keys.F1 And (keyData) < System.Windows.Forms.Keys.F10 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = System.Windows.Forms.Keys.Delete Or keyData = System.Windows.Forms.Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = (System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Tab) Then
            AGEDeclares.Mula.key = Keys.Tab
            Return MyBase.ProcessCmdKey(msg, keyData)
        Else
            Ctrl = Control.FromHandle(msg.HWnd)
            Select Case Ctrl.GetType
                Case GetType(TextBox)
                    Dim Tb As TextBox = DirectCast(Ctrl, TextBox), bRet As Boolean
                    Select Case keyData
                        Case Keys.Tab, Keys.Enter
                            If Not Tb.Multiline Then
                                AGEDeclares.Mula.key = Keys.Enter
                                ' Enter and Tab both move to the next control in tab order,
                                ' wrapping at the end; multiline boxes fall through so Enter still
                                ' inserts a line break.
                                Ctrl.Parent.SelectNextControl(Tb, True, True, False, True)
                                Return True
                            End If
                        Case Keys.Down
                            ' Down arrow opens the lookup grid only when the field's XML row names
                            ' a brwcodigo; otherwise the key is handled normally.
                            If xmlForm.ChildNodes(Tb.TabIndex - 1).Attributes("brwcodigo").InnerText <> "" Then
                                ClickDown(Tb)
                            Else
                                Return MyBase.ProcessCmdKey(msg, keyData)
                            End If
                        Case Else
                            bRet = clsKeyb.KeybTxtBox(Tb, New KeyEventArgs(keyData))
                            ' KeybTxtBox returning True lets the key through to the base class;
                            ' False means it was consumed, so True is returned to stop further
                            ' handling.
                            Return If(bRet, MyBase.ProcessCmdKey(msg, keyData), True)
                    End Select
            End Select
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput()
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then UPDateForm()
            Case Keys.F7
                If clsAcesso.Excluir = 1 Then DeleteForm()
        End Select
    End Sub

    Private Sub ClickBrowse(Sender As Label, e As EventArgs)
        Dim tbBrowse As TextBox
        ' Lookup labels are named with a two-character prefix ("bw") before the text box name, as
        ' wired in Veiculo_Load, so stripping two characters finds the box.
        tbBrowse = Me.Controls.Item(Sender.Name.ToString.Substring(2, Sender.Name.ToString.Length - 2))
        ClickDown(tbBrowse)
    End Sub

    Private Sub ClickDown(sender As TextBox)
        vtControlCall(0) = sender.Name
        Dim xndSender As Xml.XmlNode
        xndSender = xmlForm.ChildNodes(sender.TabIndex - 1)
        ' Places the grid right after the caller in tab order so keyboard focus moves into it.
        fgBrowse.TabIndex = sender.TabIndex + 1
        ' Leave is detached while ShowBrowse moves focus into the grid, so the focus-lost
        ' processing does not run for the caller; it is reattached afterwards.
        RemoveHandler sender.Leave, AddressOf TextFocusLost
        Aplicacao.ShowBrowse(fgBrowse, sender, xndSender, "browse", "brwcodigo", 5)
        AddHandler sender.Leave, AddressOf TextFocusLost
    End Sub

    Private Sub ClickObject(sender As Object, e As EventArgs)
        Dim xndSender As Xml.XmlNode
        xndSender = xmlForm.ChildNodes(sender.TabIndex - 1)
        ' The callfunction attribute names a private instance method of this form, called with the
        ' sender and event args; a name matching no method leaves method Nothing, and the
        ' resulting exception is also reported by the message box below.
        Dim method As MethodInfo = Me.GetType().GetMethod(xndSender.Attributes("callfunction").InnerText, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod)
        Try
            method.Invoke(Me, {sender, e})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK)
        End Try
    End Sub

    Private Sub FocusGot(sender As Object, e As System.EventArgs)
        ' Draws LineFocus as a one-pixel underline directly beneath the focused control, same
        ' width; grids get no underline.
        LineFocus.Location = New Point(sender.Location.X + 0, sender.Location.Y + sender.Size.Height + 1)
        LineFocus.Size = New Point(sender.Size.Width - 0, 1)
        LineFocus.Visible = Not (TypeOf (sender) Is DataGridView)
    End Sub

    Private Sub TextFocusGot(sender As Object, e As EventArgs)
        Dim Tb As TextBox = sender
        Aplicacao.CtrlFocusGot(Tb, e, LineFocus, xmlForm.ChildNodes(Tb.TabIndex - 1))
    End Sub

    Private Sub TextFocusLost(Sender As Object, e As EventArgs)
        LineFocus.Visible = False
        Dim Tb As TextBox = Sender
        Aplicacao.CtrlFocusLost(Tb, xmlForm.ChildNodes(Tb.TabIndex - 1))
    End Sub

    Private Sub ValidControl(sender As Object, e As CancelEventArgs)
        Dim xndSender As Xml.XmlNode
        xndSender = xmlForm.ChildNodes(CType(sender, TextBox).TabIndex - 1)
        e.Cancel() = Not (Aplicacao.TextBoxValidating(sender, xndSender, "get", "getcodigo"))
    End Sub

    Private Sub TextDoubleClick(sender As TextBox, e As EventArgs)
        Dim xndSender As Xml.XmlNode
        xndSender = xmlForm.ChildNodes(sender.TabIndex - 1)
        ' Only fields whose lock attribute is "0" or "3" can be cleared by double-click.
        If "03".Contains(xndSender.Attributes("lock").InnerText) Then
            If xndSender.Attributes("relation").InnerText <> "" Then
                Dim xdlXNodes As Xml.XmlNodeList
                ' Clears every field whose XML row shares this row's relation value, so a code and
                ' its dependent description fields empty together.
                xdlXNodes = xmlForm.SelectNodes("//row[@relation='" & xndSender.Attributes("relation").InnerText & "']")
                Aplicacao.NodesMeClear(Me.Controls, xdlXNodes, {})
            Else
                sender.Text = ""
                sender.Tag = ""
            End If
            If xndSender.Attributes("callfunctionx").InnerText <> "" Then
                ' Unlike ClickObject, this lookup ignores case and passes only the text box as
                ' argument.
                Dim method As MethodInfo = Me.GetType().GetMethod(xndSender.Attributes("callfunctionx").InnerText, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod)
                Try
                    method.Invoke(Me, {sender})
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK)
                End Try
            End If
        End If
    End Sub

    Private Function CancelInput() As Integer
        Me.Controls.Item("ColaboradorNr").Focus()
        ' Clears every non-grid control whose TabIndex lies between ColaboradorNr and CapM3
        ' inclusive.
        ClearForm(Me.Controls.Item("ColaboradorNr"), Me.Controls.Item("CapM3"))
        Return 1
    End Function

    Private Sub ClearForm(sender As Control, senderx As Control)
        Dim nIniTab As Integer = sender.TabIndex, nEndTab As Integer = senderx.TabIndex
        ' Grids are excluded so fgBrowse keeps its state; ordering by TabIndex hands ClearControls
        ' the controls in screen order.
        Dim Ctrls = From Ctr In Me.Controls.OfType(Of Control).ToList
                    Where Ctr.TabIndex >= nIniTab And Ctr.TabIndex <= nEndTab And Not TypeOf (Ctr) Is DataGridView
                    Order By Ctr.TabIndex
        clsCtrls.ClearControls(Ctrls)
    End Sub

    Private Function SetComps() As Boolean
        Dim bRetorno As Boolean = False
        ' Without a database connection nothing is loaded and the method returns False without a
        ' message, which makes Load close the form.
        If AUTIOSQL.CheckBDConect() Then
            AUTIOSQL.SetDecimais()
            xmlForm = DGCodes.OpenXMLElement(Me.Name)
            bRetorno = (xmlForm IsNot Nothing)
            If Not bRetorno Then
                MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", MessageBoxButtons.OK)
            Else
                Aplicacao.XmlInitControls(Me, xmlForm.ChildNodes)
                ' Stores the grid's designed height in Tag before styling, so later code can
                ' restore it.
                fgBrowse.Tag = fgBrowse.Height
                Aplicacao.GradeStyle(fgBrowse, "Green")
            End If
        End If
        Return bRetorno
    End Function

    Private Sub Veiculo_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Uses the handle in the first row of the shared form table together with this form's
        ' handle.
        AGEDeclares.SetWindowText(DirectCast(AGEDeclares.tbForms.Rows(0)(0), IntPtr), Me.Handle)
        ' Menu buttons follow the access flags, so save and delete appear only when permitted.
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 0, 1, clsAcesso.Excluir, 0, 0)
    End Sub

    Private Sub Veiculo_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Only under a debugger, and only when prgActive is 0, the form name is written twice to
        ' the DDE text box.
        If System.Diagnostics.Debugger.IsAttached Then
            If AGEDeclares.Mula.prgActive = 0 Then
                ETL.Programador.DDE.Text = Me.Name & "," & Me.Name & ","
            End If
        End If
    End Sub

    Private Sub Veiculo_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Me.BackgroundImage = Nothing
        ' Passes this form's handle as an integer so the shared code can act on the matching
        ' entry.
        Aplicacao.ExitForm(Me.Handle.ToInt32())
        dtGrade = Nothing
        clsCSource = Nothing
        clsForm = Nothing
        clsCtrls = Nothing
        clsXML = Nothing
        clsKeyb = Nothing
        clsAcesso = Nothing
        clsSql = Nothing
        xmlForm = Nothing
    End Sub

    Private Sub Veiculo_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The handle is registered before any check, so a form closed by a failed check is still
        ' recorded.
        AGEDeclares.tbForms.Rows.Add(Me.Handle)
        Dim ctr As Control
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        ElseIf SetComps() = False Then
            Me.Close()
            Exit Sub
        Else
            ' Centres the form within the MDI area: with a 1000-wide area and an 800-wide form, X
            ' becomes 100.
            Me.Location = New Point((AGEDeclares.mdiRect.Width - Me.Width) / 2, (AGEDeclares.mdiRect.Height - Me.Height) / 2)
            For Each xndChild As Xml.XmlNode In xmlForm.ChildNodes
                ' Each XML row must have a control whose name equals its datafield, or the type
                ' test below fails on Nothing.
                ctr = Me.Controls(xndChild.Attributes("datafield").Value)
                Select Case ctr.GetType
                    Case GetType(TextBox)
                        AddHandler ctr.Enter, AddressOf TextFocusGot
                        AddHandler ctr.Leave, AddressOf TextFocusLost
                        AddHandler ctr.DoubleClick, AddressOf TextDoubleClick
                        AddHandler ctr.Validating, AddressOf ValidControl
                        If xndChild.Attributes("browse").InnerText <> "" Then
                            ' Rows with a browse attribute are expected to have a companion label
                            ' named "bw" plus the text box name.
                            AddHandler Me.Controls("bw" & ctr.Name).Click, AddressOf ClickBrowse
                        End If
                    Case GetType(Label)
                        If xndChild.Attributes("callfunction").Value <> "" Then
                            ' Clickable labels borrow lbClose's cursor to look actionable.
                            ctr.Cursor = lbClose.Cursor
                            AddHandler ctr.MouseClick, AddressOf ClickObject
                        End If
                    Case Else
                        AddHandler ctr.Enter, AddressOf FocusGot
                End Select
            Next
            lbCaption.SendToBack()
        End If
    End Sub

    Private Function FormAcessos() As Boolean
        Dim clsSql As New QSQL.UserApl
        drAcesso = clsSql.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, clsAcesso)
        ' Opening requires both an access row and a read permission greater than zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    Private Sub DeleteForm()
        ' Both key fields must be filled; otherwise focus goes to ChapaVeiculo and nothing is
        ' asked.
        If Me.Controls.Item("ColaboradorNr").Text <> "" And Me.Controls.Item("ChapaVeiculo").Text <> "" Then
            If MsgBox("Deseja realmente excluir o Veículo?", MsgBoxStyle.Question + vbYesNo, "Exclusão") = MsgBoxResult.Yes Then
                Dim strSql As String, ret As (String, String)
                Dim ParamX As New List(Of SqlClient.SqlParameter)
                ' CDec converts the carrier number, so non-numeric text raises an error before any
                ' query runs.
                ParamX.Add(New SqlParameter("@ColaboradorNr", CDec(Me.Controls.Item("ColaboradorNr").Text)))
                ParamX.Add(New SqlParameter("@ChapaVeiculo", CObj(Me.Controls.Item("ChapaVeiculo").Text)))
                Dim aSql As New ArrayList, strSqlX As String
                ' A check query that returns a message text when a sales order uses this carrier
                ' and plate; it is passed to DeleteRow with the delete statement and the same
                ' parameters.
                strSqlX = "Select Top 1 Concat('Pedido de Venda ',Serie,'-',PedidoNr,', possue esta Transportadora/Placa') ret" & vbCrLf &
                          "From PedidoVenda Where ColaboradorNr=@ColaboradorNr And ChapaVeiculo=@ChapaVeiculo"
                aSql.Add(strSqlX)
                ret = New ValueTuple(Of String, String)("", "")
                strSql = "Delete From Veiculos Where ColaboradorNr=@ColaboradorNr And ChapaVeiculo=@ChapaVeiculo"
                ret = DBSQL.Funcs.DeleteRow(aSql, strSql, ParamX)
                ' Select Case True takes the first matching case: ("", "") concatenates to "" and
                ' clears the form; a non-empty Item2 is logged and Item1 shown; Item1 alone is
                ' shown and focus returns to the active control.
                Select Case True
                    Case ret.Item1 + ret.Item2 = ""
                        Me.CancelInput()
                    Case ret.Item2 <> ""
                        DGCodes.AGESaveLog($"{Me.Name}-DeleteForm", ret.Item1, ret.Item2)
                        MessageBox.Show(ret.Item1, Text, MessageBoxButtons.OK)
                    Case ret.Item1 <> ""
                        MessageBox.Show(ret.Item1, Text, MessageBoxButtons.OK)
                        Me.ActiveControl.Focus()
                    Case Else
                        Me.CancelInput()
                End Select
            Else
                Me.ActiveControl.Focus()
            End If
        Else
            Me.Controls.Item("ChapaVeiculo").Focus()
        End If
    End Sub

    Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
        Aplicacao.GradeCellEnter(sender, e)
    End Sub

    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' Double-clicking the grid behaves exactly like pressing Enter on the current row.
        fgBrowse_KeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

    Private Sub fgBrowse_KeyDown(sender As Object, e As KeyEventArgs) Handles fgBrowse.KeyDown
        Dim bIsFrete As Integer = 0
        Select Case e.KeyCode
            Case Keys.Enter
                ' Copies the chosen row's values into the form controls before the caller's XML
                ' row is processed.
                DGCodes.DGRowToControls(Me, fgBrowse.CurrentRow)
                Dim tb As TextBox = Me.Controls.Item(vtControlCall(0))
                Dim xndSender As Xml.XmlNode
                xndSender = xmlForm.ChildNodes(tb.TabIndex - 1)
                ' Validating is detached while DGExitBrowseForm returns focus, so the copied value
                ' is not validated again; it is reattached afterwards.
                RemoveHandler tb.Validating, AddressOf ValidControl
                DGCodes.DGExitBrowseForm(tb, xndSender)
                ' When focusnfoundbw is "get", dependent fields are filled: from the box named by
                ' getcodigo if the get attribute is empty, else from the caller itself.
                If xndSender.Attributes("focusnfoundbw").InnerText.ToString.ToLower = "get" Then
                    Dim Tb1 As TextBox
                    If (xndSender.Attributes("get").InnerText = "") Then
                        Tb1 = Me.Controls.Item(xndSender.Attributes("getcodigo").InnerText)
                    Else
                        Tb1 = tb
                    End If
                    Aplicacao.XmlGetControls(Tb1, xmlForm.ChildNodes(Tb1.TabIndex - 1))
                End If
                AddHandler tb.Validating, AddressOf ValidControl
            Case Keys.Escape
                If vtControlCall(0) <> "" Then
                    Dim Tb As TextBox = Me.Controls.Item(vtControlCall(0))
                    vtControlCall(0) = ""
                    ' Escape restores the value kept in Tag before the lookup and returns focus to
                    ' the caller; with no caller, focus moves to the next control.
                    If Tb.Tag.ToString <> "" Then Tb.Text = Tb.Tag
                    Tb.Focus()
                Else
                    fgBrowse.SelectNextControl(fgBrowse, True, True, False, True)
                End If
            Case Else
                ' Other keys feed the grid's incremental search.
                DGCodes.DGFindKey(fgBrowse, e)
        End Select
    End Sub

    Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
        Aplicacao.GradeCellLeave(sender, e)
    End Sub

    Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
        Aplicacao.GradeCellPainting(sender, e)
    End Sub

    Private Sub fgBrowse_LostFocus(sender As Object, e As EventArgs) Handles fgBrowse.LostFocus
        Try
            ' Restores the caller's saved text; any error here, such as an empty caller name, is
            ' ignored so the cleanup below still runs.
            Dim Tb As TextBox = Me.Controls.Item(vtControlCall(0))
            If Tb.Tag.ToString <> "" Then Tb.Text = Tb.Tag
        Catch ex As Exception
        Finally
            ' Always hides and empties the grid and forgets the caller, whatever happened above.
            fgBrowse.DataSource = Nothing
            fgBrowse.Visible = False
            fgBrowse.TabIndex = 0
            vtControlCall = {"", "", ""}
        End Try
    End Sub

    Private Function UPDateForm() As Integer
        Dim nRetorno As Integer = 0
        ' Rows marked veiculos or veiculos.key make up the fields written; the key rows alone
        ' build the WHERE clause.
        Dim xndList As List(Of Xml.XmlNode) = xmlForm.SelectNodes("//row[@insert='veiculos' or @insert='veiculos.key']").Cast(Of Xml.XmlNode).ToList
        If VDUPDate(xndList) Then
            Dim xndKey As List(Of Xml.XmlNode) = xmlForm.SelectNodes("//row[@insert='veiculos.key']").Cast(Of Xml.XmlNode).ToList
            Using clsTrans As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
                ' FormSqlUpdate returns the SET list in element 0 and the WHERE condition in
                ' element 1.
                Dim ret As String() = AUTIOSQL.FormSqlUpdate(Me, xndList, xndKey)
                Dim strSQL As String = "UPDate Veiculos Set " & ret(0) & " where " & ret(1)
                nRetorno = DGCodes.moInsertSql(strSQL, clsTrans)
                ' Zero affected rows means the vehicle does not exist yet, so an insert follows in
                ' the same transaction; for a new plate the update returns 0, the insert 1, and
                ' the commit runs.
                If nRetorno = 0 Then
                    ret = AUTIOSQL.FormSqlInsert(Me, xndList)
                    strSQL = "Insert Into Veiculos(" & ret(0).ToString & ") Values(" & ret(1).ToString & ")"
                    nRetorno = DGCodes.moInsertSql(strSQL, clsTrans)
                End If
                If nRetorno > 0 Then
                    clsTrans.Commit()
                    ' After a save the range from ChapaVeiculo to CapM3 is cleared, keeping the
                    ' carrier so more vehicles can be entered for it.
                    ClearForm(Me.Controls.Item("ChapaVeiculo"), Me.Controls.Item("CapM3"))
                    Me.Controls.Item("ChapaVeiculo").Focus()
                Else
                    clsTrans.Rollback()
                    ' Shows the message left in the shared var field if any, else a default; var
                    ' is cleared after the transaction either way.
                    MessageBox.Show(IIf(AGEDeclares.Mula.var <> "", AGEDeclares.Mula.var, "Não foi possível gravar Veículos."), Me.Text, MessageBoxButtons.OK)
                    Me.Controls.Item("ColaboradorNr").Focus()
                End If
                clsTrans.Dispose()
            End Using
            AGEDeclares.Mula.var = ""
        End If
        Return nRetorno
    End Function

    Private Function VDUPDate(Nodes As List(Of Xml.XmlNode)) As Boolean
        Dim bRet As Boolean = True
        ' VDUPDateForm returns the name of the first control failing validation, or an empty
        ' string when all pass.
        Dim strFCtr As String = Aplicacao.VDUPDateForm(Me, Nodes)
        If strFCtr <> "" Then
            If Not Me.Controls.Item(strFCtr).Enabled Or Not Me.Controls.Item(strFCtr).Visible Then
                ' A disabled or hidden control cannot take focus, so its XML row's focusfound
                ' attribute names the control to focus instead.
                strFCtr = xmlForm.ChildNodes(Me.Controls.Item(strFCtr).TabIndex - 1).Attributes("focusfound").InnerText
            End If
            Me.Controls.Item(strFCtr).Focus()
            bRet = False
        End If
        Return bRet
    End Function

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        If TypeOf (Me.ActiveControl) Is TextBox Then
            ' Detaching these first keeps closing from running focus-lost or validation logic on
            ' the field being edited.
            RemoveHandler Me.ActiveControl.Leave, AddressOf TextFocusLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf ValidControl
        End If
        Me.Close()
    End Sub

    Private Sub XBrowse()
        ' Reloads the form's XML definition and reapplies it to the controls, replacing the
        ' current xmlForm.
        xmlForm = DGCodes.OpenXMLElement(Me.Name)
        Aplicacao.XmlInitControls(Me, xmlForm.ChildNodes)
    End Sub
End Class
