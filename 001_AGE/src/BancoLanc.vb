Imports System.Windows.Forms.VisualStyles
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports AGEDeclares.AGETables
Imports ETL

''' <summary>
''' Borderless data-entry form for bank account entries (BancoLanc): its fields are built from XML
''' in SetComps, checked by the Pos* handlers and VDUPDate, and written in a single SQL transaction
''' by InserirForm, which uses ContarOperacao and LancarTarifa.
''' </summary>
Public Class BancoLanc
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            'https://msdn.microsoft.com/en-us/library/system.windows.forms.createparams(v=vs.110).aspx
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Intercepts keys before the focused control sees them. Returning True consumes the key, and
    ''' passing it to MyBase lets normal processing continue.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim ActCtrl As Control

        'Tecla de Função
        Select Case True
            ' Modifier keys are stored in the high bits of keyData, so Shift+F5 or Ctrl+F5 falls
            ' outside this range. Only the plain keys F2 to F10 are sent to TeclasAcao.
            Case keyData >= Keys.F2 And keyData <= Keys.F10
                TeclasAcao(keyData)
                Return True

            ' Backspace and Delete skip the clsKeyb filter below and always reach the control
            ' unchanged.
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)

            Case keyData = Keys.Delete
                Return MyBase.ProcessCmdKey(msg, keyData)

            Case Else
        End Select

        ' The target control is found from the window handle of the message, not from
        ' ActiveControl, so keys are routed to the control that actually received them.
        ActCtrl = Control.FromHandle(msg.HWnd)
        Select Case ActCtrl.GetType()
            Case GetType(TextBox)
                Dim ActTxt As TextBox = CType(ActCtrl, TextBox)

                Select Case keyData
                    ' Tab and Enter both move forward through the tab stops, with wrap-around and
                    ' no nested containers. Mula.Key records Enter so shared code can tell that
                    ' the field was left by keyboard.
                    Case Keys.Tab, Keys.Enter
                        Mula.Key = Keys.Enter
                        ActCtrl.Parent.SelectNextControl(ActTxt, True, True, False, True)

                        Return True

                    ' The case value is the bitwise And of Keys.Down and Keyb.Num.Brw. A keyData
                    ' equal to that value opens the browse attached to the textbox instead of
                    ' moving the caret.
                    Case Keys.Down And Keyb.Num.Brw
                        clsCtrls.ClickBrowse(ActTxt, New EventArgs())
                        Return True

                    Case Else
                        ' Mula.Key is reset for any other key. KeybTxtBox decides whether the key
                        ' is passed on (True) or swallowed (False).
                        Mula.Key = 0
                        If clsKeyb.KeybTxtBox(ActTxt, New System.Windows.Forms.KeyEventArgs(keyData)) Then
                            Return MyBase.ProcessCmdKey(msg, keyData)
                        Else
                            Return True
                        End If
                End Select

            Case GetType(CheckBox)
                Select Case keyData
                    Case Keys.Enter
                        ActCtrl.Parent.SelectNextControl(ActCtrl, True, True, False, True)

                        Return True
                End Select

            Case GetType(DataGridView)
                ' Keys.Tab + Keys.Shift equals Shift+Tab because the two values occupy separate
                ' bits.
                If keyData = Windows.Forms.Keys.Tab Or keyData = Windows.Forms.Keys.Tab + Windows.Forms.Keys.Shift Then
                    Select Case ActCtrl.Name.ToLower
                        ' Leaving the browse grid by Tab copies the "tag" attribute of the bound
                        ' textbox's XML tag into its Text. The grid's own Tag names that textbox
                        ' in its "datafield" attribute.
                        Case "fgbrowse"
                            'Force Display Value of Browse Control Field

                            Dim TagBrows As XElement = XElement.Parse(ActCtrl.Tag)
                            Select Case True
                                Case TypeOf Me.Controls(TagBrows.Attribute("datafield").Value) Is TextBox
                                    Dim txtBrw As TextBox = Me.Controls(TagBrows.Attribute("datafield").Value)
                                    Dim TagCtrl As XElement = XElement.Parse(txtBrw.Tag)
                                    txtBrw.Text = TagCtrl.Attribute("tag").Value
                            End Select

                    End Select
                End If

            Case Else

        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Handles the function keys that ProcessCmdKey forwards: F3 clears the entry and F5 saves it,
    ''' but only when the user's access allows writing (Gravar = 1).
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)

        Select Case Tecla
            Case Keys.F1
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))

            Case Keys.F3
                    CancelInput()

            Case Keys.F5
                    If clsAcesso.Gravar = 1 Then UPDateForm()

        End Select

    End Sub


    ''' <summary>
    ''' Each time the form is activated it publishes its window handle to the MDI parent and sets
    ''' the toolbar. CInt of a True comparison is -1 in VB, so the first argument is -1 when writing
    ''' is allowed and 0 otherwise.
    ''' </summary>
    Private Sub BancoLanc_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        AGEMDI.DDE.Text = CInt(Me.Handle)

        MenuBotoes(CInt(clsAcesso.Gravar <> 0), False, 1, 0, 0, 0)
        Call SetCurDecimal(0)
    End Sub

    '    'Programador Only (ver origem do objeto)
    Private Sub BancoLanc_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Only when a debugger is attached does a double-click send the form name twice,
        ' comma-separated, to Programador.DDE.
        If Debugger.IsAttached Then Programador.DDE.Text = Me.Name & "," & Me.Name & ","
    End Sub

    ''' <summary>
    ''' Cleanup on close, in this order: the stored form query is deleted, the clipboard is cleared,
    ''' the grid is unbound, the helpers are released, the toolbar is reset, and the form is
    ''' disposed before ExitForm runs.
    ''' </summary>
    Private Sub BancoLanc_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        My.Computer.Clipboard.Clear()

        fgBrowse.DataSource = Nothing  'gera erro no Dispose ?

        clsCtrls = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsAcesso = Nothing
        MenuBotoes(0, 0, 0, 0, 0, 0)

        Me.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    ''' <summary>
    ''' SetComps must succeed before the access check runs, and the form closes if either step
    ''' fails. On success, the search control is raised above the caption label.
    ''' </summary>
    Private Sub BancoLanc_Load(sender As Object, e As EventArgs) Handles Me.Load
        If SetComps() = False Then
            Me.Close()
        ElseIf FormAcessos() = False Then
            Me.Close()
        Else
            Me.VisualFind.BringToFront()
            Me.lbCaption.SendToBack()
        End If
    End Sub

    ''' <summary>
    ''' drAcesso holds the access row returned by FormAcessos. A form that opened successfully
    ''' always has a non-Nothing value here.
    ''' </summary>
    Dim drAcesso As DataRow
    Dim clsCtrls As AGE.AGEForms.FormControls = New AGE.AGEForms.FormControls
    Dim clsForm As AGE.AGEForms.AGEForm = New AGE.AGEForms.AGEForm
    Dim clsKeyb As AGE.AGEForms.KeyBoard = New AGE.AGEForms.KeyBoard
    ''' <summary>
    ''' No instance is created for clsAcesso here. Its Gravar value is read later by TeclasAcao and
    ''' the Activated handler.
    ''' </summary>
    Dim clsAcesso As AGEClass.Acessocls
    Dim clsGetTable As AGE.AGETables.GetTables = New AGE.AGETables.GetTables
    Dim clsValue As AGE.AGEForms.AGEValue = New AGE.AGEForms.AGEValue


    ''' <summary>
    ''' Returns False when GetAcesso finds no access row for this application, form name and user,
    ''' which makes the Load handler close the form.
    ''' </summary>
    Private Function FormAcessos() As Boolean

        Dim clsAce As AGE.QSQL.UserApl = New AGE.QSQL.UserApl
        Me.drAcesso = clsAce.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)

        Return Me.drAcesso IsNot Nothing

    End Function

    ''' <summary>
    ''' Resets the entry after a cancel or a successful save. Every non-grid control whose TabIndex
    ''' lies between BancoNr's TabIndex and the control count is cleared in tab order, so controls
    ''' placed before BancoNr keep their values.
    ''' </summary>
    Private Sub CancelInput()

        Dim TabIni As Integer = Me.Controls("BancoNr").TabIndex
        Dim TabFim As Integer = Me.Controls.Count
        Dim ListOfControls = (From Ctr In Controls.OfType(Of Windows.Forms.Control)().ToList() Where Ctr.TabIndex >= TabIni And Ctr.TabIndex <= TabFim And Not TypeOf Ctr Is DataGridView Order By Ctr.TabIndex)
        clsCtrls.ClearCtrls(ListOfControls)

        ' Controls tagged with "mcve" values V and E are shown and enabled again, which undoes any
        ' hiding or disabling done during the previous entry.
        clsCtrls.VisibleControls(clsForm.SelectCtrls(Me.Controls, "mcve", "V"), True)
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "mcve", "E"), True)
        ' The user number is restored after the clear because the tab-range clear can blank it.
        Me.Controls("UsuarioNr").Text = EPC.UserNr

        Me.Controls("BancoNr").Focus()

    End Sub

    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus
        Dim TagBrows As XElement = XElement.Parse(sender.tag)
        Select Case True
            Case TypeOf Me.Controls(TagBrows.Attribute("datafield").Value) Is TextBox
                ' Removing the handler before adding it keeps exactly one TxtLost handler on the
                ' bound textbox, however many times the grid gains focus. RemoveHandler does
                ' nothing when the handler is not attached.
                RemoveHandler Me.Controls(TagBrows.Attribute("datafield").Value).Leave, AddressOf clsCtrls.TxtLost
                AddHandler Me.Controls(TagBrows.Attribute("datafield").Value).Leave, AddressOf clsCtrls.TxtLost

        End Select
    End Sub

    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' A double-click on the grid is treated as Enter, so picking a row with the mouse follows
        ' the same path as the keyboard.
        clsCtrls.DGVNavKeyDown(sender, New System.Windows.Forms.KeyEventArgs(Keys.Enter))

    End Sub

    ''' <summary>
    ''' After the bank changes, the account fields chosen by SelectControls with these arguments are
    ''' cleared so that an account from the previous bank cannot remain. The function always returns
    ''' True, so the new bank value is accepted.
    ''' </summary>
    Private Function PosBancoNr(sender As TextBox, Elem As XElement) As Boolean
        Const ok As Boolean = True

        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls,"ContaBancaria","BancoContaNr","notify",9))
        Return ok
    End Function

    ''' <summary>
    ''' Same clearing as PosBancoNr, but for the fields of the counterpart (cp) account used by
    ''' transfers.
    ''' </summary>
    Private Function posbanconrcp(sender As TextBox, Elem As XElement) As Boolean
        Const ok As Boolean = True

        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls,"ContaBancariacp","BancoContaNrcp","notify",9))
        Return ok
    End Function

    ''' <summary>
    ''' Company, cost centre, bank and account must all be filled before an operation is applied.
    ''' The first empty one stops the handler without changing any D/C control.
    ''' </summary>
    Private Sub posOperacao(sender As TextBox, Elem As XElement)

        If Me.Controls("PVendaNr").Text = "" Then
            MessageBox.Show("Necessário Informar Empresa.",Me.Text,MessageBoxButtons.OK,MessageBoxIcon.Exclamation)
            Return
        End If

        If Me.Controls("CDCNr").Text = "" Then
            MessageBox.Show("Necessário Informar Centro de Custo.",Me.Text,MessageBoxButtons.OK,MessageBoxIcon.Exclamation)
            Return
        End If

        If Me.Controls("BancoNr").Text = "" Then
            MessageBox.Show("Necessário Informar Banco.",Me.Text,MessageBoxButtons.OK,MessageBoxIcon.Exclamation)
            Return
        End If

        If Me.Controls("ContaBancaria").Text = "" Then
            MessageBox.Show("Necessário Informar Conta Bancária.",Me.Text,MessageBoxButtons.OK,MessageBoxIcon.Exclamation)
            Return
        End If

        ' DC selects which value group is open. With 2 the D group is enabled and made mandatory,
        ' the C group is closed, and RECPAG is blanked.
        If Me.Controls("DC").Text = 2 Then
            Me.Controls("RECPAG").Text = ""
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "D"), True)
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "C"), False)
            ' nullvalue 0 marks a control as mandatory for VDUPDate, which collects texts with
            ' nullvalue "0". A value of 1 releases it.
            clsCtrls.AtribTagValue(clsForm.SelectCtrls(Me.Controls, "notify", "D"),"nullvalue",0)
            clsCtrls.AtribTagValue(clsForm.SelectCtrls(Me.Controls, "notify", "C"),"nullvalue",1)
        ElseIf Me.Controls("DC").Text = 0 Then
            Me.Controls("RECPAG").Text = 1
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "D"), False)
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "C"), True)
            clsCtrls.AtribTagValue(clsForm.SelectCtrls(Me.Controls, "notify", "D"),"nullvalue",1)
            clsCtrls.AtribTagValue(clsForm.SelectCtrls(Me.Controls, "notify", "C"),"nullvalue",0)
        Else
            Me.Controls("RECPAG").Text = 2
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "D"), False)
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "C"), True)
            clsCtrls.AtribTagValue(clsForm.SelectCtrls(Me.Controls, "notify", "D"),"nullvalue",1)
            clsCtrls.AtribTagValue(clsForm.SelectCtrls(Me.Controls, "notify", "C"),"nullvalue",0)
        End If
        ' Whatever DC is, the O group is disabled and the fields from Lancamento to OPCompensacao
        ' are cleared, so the dates and numbers of the previous entry are not reused.
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "O"), False)
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls,"Lancamento","OPCompensacao","notify",9))
    End Sub

    ''' <summary>
    ''' Reverses posOperacao: D and C are disabled, O is enabled, and the same date and number range
    ''' is cleared.
    ''' </summary>
    Private Sub posXOperacao(sender As TextBox, Elem As XElement)

        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "D"), False)
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "C"), False)
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "O"), True)
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls,"Lancamento","OPCompensacao","notify",9))
    End Sub

    ''' <summary>
    ''' The tag is parsed before the empty check, but it is written back only when a payment form is
    ''' set. An empty sender leaves FormaPagtoDoc's requirement unchanged.
    ''' </summary>
    Private Sub posFormaPagto(sender As TextBox, Elem As XElement)
        Dim TagBrows As XElement = XElement.Parse(Me.Controls("FormaPagtoDoc").Tag)

        If sender.Text="" Then Exit Sub

        ' When ExigeDoc is 1 the document field becomes mandatory (nullvalue 0); otherwise it is
        ' released (1).
        If Val(Me.Controls("ExigeDoc").Text)=1 Then
            TagBrows.SetAttributeValue("nullvalue",0)
        Else
            TagBrows.SetAttributeValue("nullvalue",1)
        End If
        ' XElement.Parse works on a parsed copy, so the edited XML must be stored back into Tag
        ' for the change to take effect.
        Me.Controls("FormaPagtoDoc").Tag = TagBrows.ToString

    End Sub

    Private Function PosLancamento(sender As TextBox, elem As XElement) As Boolean


        ' Now.ToShortDateString drops the time part, so the entry date is compared by day. A date
        ' of today passes, and tomorrow's date is rejected with focus kept on the field.
        If CDate(sender.Text) > CDate(Now.ToShortDateString) Then
            MessageBox.Show("Data de Lançamento não deve ser maior do que Hoje.",Me.Text,MessageBoxButtons.OK,MessageBoxIcon.Information)
            Return False
        End If

        Return True
    End Function

    Private Function PosFormaPagtoDoc(sender As TextBox, elem As XElement) As Boolean
        Const ok As Boolean = True

        If sender.Text="" Then Return ok
        ' By default a failed lookup moves focus to Tarifa. The attribute is changed back to the
        ' field itself only when the document is a duplicate.
        elem.SetAttributeValue("focusnfound","Tarifa")

        ' After a successful lookup, a non-empty OPBancariaX in the first row of dtTeclado means
        ' the document already belongs to another bank operation. In that case the field is
        ' rejected and keeps focus.
        If Mula.Sucesso Then
            If Not dtTeclado Is Nothing Then
                If dtTeclado.Rows.Count > 0 Then
                    If dtTeclado.Rows(0).Item("OPBancariaX").ToString <> "" Then
                        MessageBox.Show("Documento já lançado na Operação " & dtTeclado.Rows(0).Item("OPBancariaX").ToString,Me.Text,MessageBoxButtons.OK,MessageBoxIcon.warning)
                        elem.SetAttributeValue("focusnfound",sender.Name)
                        Return False
                    End If
                End If
            End If
        End If
        Return ok

    End Function

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Centers the form inside the MDI area. For example, with mdiRect.Width = 1000 and Width =
        ' 600 the left edge is set to 200.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub

    Dim isMouseDown As Boolean = False
    Dim mouseOffset As Point
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' The offset stores the negated click position inside the caption label, so MouseMove can
        ' keep that point under the cursor.
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            ' The new location is the cursor's screen position minus the stored offset. For
            ' example, a click at (10,5) with the cursor at (300,200) places the form at
            ' (290,195).
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    ''' <summary>
    ''' Builds the form from its background image and XML definition. It returns False when the
    ''' database connection check fails, when no image size is obtained, or when InitXmlCtrls fails.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim CompOk As Boolean = False

        If CheckBDConect() = False Then Return False

        Dim formSize As Drawing.Size = New Drawing.Size
        Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png",formSize)
        ' A width of 0 after FormImage means no usable image was loaded for this form name, so
        ' setup stops.
        If formSize.Width = 0 Then
            Return CompOk
        End If
        Me.Location = New Point((mdiRect.Width - formSize.Width) / 2, (mdiRect.Height - formSize.Height) / 2)

        ' The close label sits in the top-right corner with a 2-pixel margin, and the caption
        ' label fills the width from the left edge up to the close label. That caption label is
        ' the drag handle.
        lbClose.Location = New Point(formSize.Width - lbClose.Width - 2, 2)
        lbCaption.Location = New Point(2, 2)
        lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
        Me.Size = formSize

        CompOk = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)

        If CompOk Then
            GradeStyle(fgBrowse, "blue")
            SetDecimais()
            ' Both value groups start disabled. Only posOperacao enables the one that matches the
            ' chosen DC.
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "D"), False)
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "C"), False)
            Me.Controls("UsuarioNr").Text = EPC.UserNr
        End If

        Return CompOk
    End Function

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click

        ' The Leave and Validating handlers are detached from the active textbox before closing,
        ' so closing the form does not run field validation or lost-focus logic.
        If TypeOf Me.ActiveControl Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, New System.EventHandler(AddressOf Me.clsCtrls.TxtLost)
            RemoveHandler Me.ActiveControl.Validating, New System.ComponentModel.CancelEventHandler(AddressOf Me.clsCtrls.TextValidating)
        End If

        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks that must pass before saving: the active control must be valid, a tariff operation
    ''' (OperacaoTR) must be defined, and no mandatory text may be empty.
    ''' </summary>
    Private Function VDUPDate() As Boolean
        Const Ok As Boolean = True

        If Not clsCtrls.VDActiveCtrl(Me.ActiveControl) Then Return Not Ok
        If Me.Controls("OperacaoTR").Text = "" Then
            MessageBox.Show("Operação Bancária de Tarifa não definida." & Chr(13) & Chr(13) &
                    "Acesse menu Financeiro -> Banco -> Cadastro e defina a Operação Padrão dessa Conta bancária.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Not Ok
        End If

        ' TextNullValue returns the first empty control among those with nullvalue "0", or Nothing
        ' when every mandatory control is filled.
        Dim Focus As Control = clsCtrls.TextNullValue(clsForm.SelectTexts(Me.Controls, "nullvalue", "0"))

        If Not Focus Is Nothing Then
            ' A hidden or disabled empty control cannot take focus, so focus goes to the control
            ' named in its "focusfound" attribute. When that attribute is missing, the control's
            ' own name is used.
            If Not Focus.Visible Or Not Focus.Enabled Then
                Dim nFocus As XElement = XElement.Parse(Focus.Tag)
                If nFocus.Attribute("focusfound") Is Nothing Then nFocus.SetAttributeValue("focusfound", Focus.Name)
                Me.Controls(nFocus.Attribute("focusfound").Value).Focus()
            Else
                Focus.Focus()
            End If
            Return Not Ok
        End If

        Return Ok
    End Function

    ''' <summary>
    ''' Returns 1 after a successful save, otherwise 0, because Not True converted to Integer is 0.
    ''' </summary>
    Private Function UPDateForm() As Integer
        Const Ok As Boolean = True
        Dim UpOk As Integer = Not Ok


        If Not VDUPDate() Then Return UpOk

        ' A non-compensated entry needs explicit confirmation, and answering No cancels the save
        ' without touching the database.
        If Not CType(Me.Controls("Compensada"), CheckBox).Checked Then
            If MsgBox("Confirma lançamento não compensado?", vbQuestion + vbYesNo, "Lançamento Bancário") = vbNo Then
                Return UpOk
            End If
        End If

        If InserirForm() > 0 Then
            UpOk = 1
            CancelInput()
        Else
            ' Mula.Var can carry a specific error text; otherwise a generic message is shown. It
            ' is cleared on both the success and the failure path.
            MessageBox.Show(IIf(Mula.Var <> "", Mula.Var, "Não foi possível gravar Lançamento."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        Mula.Var = ""
        Return UpOk
    End Function

    ''' <summary>
    ''' Draws the next value of the named counter through the command text built by
    ''' CreateParamContadores, inside the caller's transaction. Item1 is the new number, or 0 on
    ''' failure; Item2 is a user message; Item3 is log detail.
    ''' </summary>
    Private Function ContarOperacao(Trans As SqlTransaction, Contador As String) As (Item1 As Integer, Item2 As String, Item3 As String)
        Dim Res = (Item1:=0, Item2:="", Item3:="")
        Dim lstpms = New List(Of SqlParameter)
        Dim lsFiels = DBSQL.Funcs.CreateParamContadores(New String() {"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"}, New Object() {0, 0, Contador, 1, 0}, lstpms)
        Try
            Dim Cmd As New SqlCommand() With {.CommandText = lsFiels, .Connection = SQLConnect, .Transaction = Trans}
            Using cmd
                cmd.Parameters.AddRange(lstpms.ToArray())
                cmd.ExecuteNonQuery()
                ' @Contador is read back as an output parameter after execution. It is converted
                ' through Decimal because the returned value may be a decimal type.
                Dim xCont = cmd.Parameters.Item("@Contador").Value

                If xCont Is Nothing Then
                    Res.Item2 = "Falha na contagem de Movimento Bancário."
                Else
                    Res.Item1 = Convert.ToInt32(Convert.ToDecimal(xCont))
                End If

            End Using
        Catch ex As Exception
            Res.Item2 = "Não foi possível Contar Movimento Bancário"
            Res.Item3 = String.Format("Contador Operação Bancária-{0}", ex.Message)
        End Try

        Return Res

    End Function

    ''' <summary>
    ''' Posts one entry, or a two-row transfer when DC = 2, together with balance updates and an
    ''' optional tariff, all in one transaction. Any failure rolls back everything and returns 0.
    ''' </summary>
    Private Function InserirForm() As Integer
        Dim Opr As String = ""
        Dim xOpr As String = ""
        Dim Tarifa As Decimal
        Dim WBC As String = ""
        Dim DC As Double
        Dim Comp As Boolean

        DC = Val(Me.Controls("DC").Text)
        Comp = CType(Me.Controls("Compensada"), CheckBox).Checked
        ' The tariff is always treated as a debit. For example, "5,00" becomes "-5,00" and parses
        ' to -5. An empty field becomes "-", which fails TryParse, so Tarifa stays 0 and no tariff
        ' is posted.
        If Not Me.Controls("Tarifa").Text.StartsWith("-") Then Me.Controls("Tarifa").Text = "-" & Me.Controls("Tarifa").Text
        Decimal.TryParse(Me.Controls("Tarifa").Text, Tarifa)

        ' The where clause for the source account is kept for LancarTarifa, which charges the
        ' tariff to that account.
        WBC = " Where BancoContaNr=" & DBNumber(Me.Controls("BancoContaNr").Text)
        Dim kv As String() = New String() {"", ""}
        Dim lsCtrls = clsForm.SelectCtrls(Me.Controls, "insert", "B")
        Dim lstpms As New List(Of SqlParameter)
        Dim Contar = (Item1:=0, Item2:="", Item3:="")

        ' A transfer is first posted as a debit (DC 1) on the source account. The form's DC is
        ' restored from the local DC variable if anything fails.
        If DC = 2 Then Me.Controls("DC").Text = "1"

        lstpms.Add(New SqlParameter("@BancoContaNr", CDec(Me.Controls("BancoContaNr").Text)))
        lstpms.Add(New SqlParameter("@Dia", CDate(Me.Controls("Lancamento").Text)))
        Using Trans As SqlTransaction = SQLConnect.BeginTransaction

            Try
                ' Every row needs its own operation number. A transfer draws a second number
                ' (xOpr) for the destination row, so the two rows can reference each other through
                ' OPOrigem.
                Contar = ContarOperacao(Trans, "OPBancariaNr")
                If Contar.Item1 = 0 Then Throw New AGEClass.DataException(Contar.Item2)
                Opr = Contar.Item1
                If DC = 2 Then
                    Contar = ContarOperacao(Trans, "OPBancariaNr")
                    If Contar.Item1 = 0 Then Throw New AGEClass.DataException(Contar.Item2)
                    xOpr = Contar.Item1
                End If

                Me.Controls("Vencimento").Text = Me.Controls("Lancamento").Text
                Me.Controls("OPBancariaNr").Text = Opr
                Me.Controls("OPOrigem").Text = xOpr
                ' Compensated entries and transfers are dated as compensated on the entry day and
                ' carry their own number as OPCompensacao. Other entries leave both fields empty.
                If Comp Or DC = 2 Then
                    Me.Controls("Compensacao").Text = Me.Controls("Lancamento").Text
                    Me.Controls("OPCompensacao").Text = Opr
                Else
                    Me.Controls("Compensacao").Text = ""
                    Me.Controls("OPCompensacao").Text = ""
                End If
                ' The value's sign follows DC. Credits (0) lose a leading minus, and debits gain
                ' one; for example, "150,00" with DC 1 becomes "-150,00".
                If Val(Me.Controls("DC").Text)=0 Then
                    If Decimal.Parse(Me.Controls("Valor").Text) < 0 Then Me.Controls("Valor").Text = Me.Controls("Valor").Text.Substring(1, Me.Controls("Valor").Text.Length - 1)
                Else
                    If Decimal.Parse(Me.Controls("Valor").Text) > 0 Then
                        Me.Controls("Valor").Text = "-" & Me.Controls("Valor").Text
                    End If
                End If
                kv = clsForm.ControlsInsert(lsCtrls, 2)



                ' The insert is wrapped in a batch that first looks for a reconciliation on or
                ' after @Dia for this account. If one exists, the batch returns a text message
                ' instead of inserting.
                Dim lsCmd As String = "Insert Into BancoMV (" & kv(0).ToString & ") Values(" & kv(1).ToString & ")"

                'NOTA: 
                'Where sem o Exists necessário retorna todos os registros. WbC do If irá deixar de detectar a inserção
                'ó 1° registro da tabela original não retornará Numeros de registros inseridos e sim o numero de registros da tabela
                Dim fdRet As String = String.Format("Declare @xDia as Date;
select Top 1 @xDia=Dia from BancoConciliacao where BancoContaNr=@BancoContaNr and Dia>=@Dia order by Dia Desc
if Not @xDia is Null begin
        select Concat('Período fechado! Não são permitidos novos lançamentos com data inferior ou igual a ', Format(@xDia,'dd/MM/yyyy')) ret
    end
else Begin
    {0}
    Select @@ROWCOUNT ret
end", lsCmd)

                Dim cmd As New SqlCommand() With {.CommandText = fdRet, .Connection = SQLConnect, .Transaction = Trans}

                Using cmd

                    cmd.Parameters.AddRange(lstpms.ToArray())

                    Dim dr = cmd.ExecuteScalar()
                    If dr Is Nothing Then Throw New AGEClass.DataException("Não foi possível efetuar lançamento.")

                    ' A numeric result is the @@ROWCOUNT of the insert, and 0 means nothing was
                    ' written. A non-numeric result is the closed-period message, which is raised
                    ' as the error.
                    If OForm.Funcs.IsNumeric(CStr(dr)) Then
                        If CDec(dr) = 0 Then Throw New AGEClass.DataException("Não foi possível efetuar lançamento.")
                        Contar.Item1 = Convert.ToInt32(CDec(dr))
                    Else
                        Throw New AGEClass.DataException(dr.ToString)
                    End If

                    Dim fdPes As String = ""
                    'nota: update Conta Corrente
                    If Val(Me.Controls("DC").Text) = 0 Then
                        fdPes = "UPDate BancoConta Set " & IIf(Comp Or DC = 2, "Saldo=IsNull(Saldo,0)+ ", "Vinculado=IsNull(Vinculado,0)+") & ":Valor: Where BancoContaNr=:BancoContaNr:"
                    Else
                        fdPes = "UPDate BancoConta Set " & IIf(Comp Or DC = 2, "Saldo=IsNull(Saldo,0)+ ", "Emitidos=IsNull(Emitidos,0)- ") & ":Valor: Where BancoContaNr=:BancoContaNr:"
                    End If
                    ' ReplaceCtrlString fills the :Valor: and :BancoContaNr: placeholders with the
                    ' current texts of those controls.
                    fdPes = clsValue.ReplaceCtrlString(Me.Controls, fdPes, "Valor,BancoContaNr", 1, ":")
                    cmd.CommandText = fdPes

                    Contar.Item1 = cmd.ExecuteNonQuery()

                    If Contar.Item1 = 0 Then
                        Me.Controls("OPBancariaNr").Text = ""
                        Me.Controls("OPOrigem").Text = ""
                        Throw New AGEClass.DataException("Não foi possível atualizar saldo.")
                    Else
                        ' For a transfer, the form is rebuilt as the destination row. The numbers
                        ' are swapped, DC becomes 0, and the value is made positive, so the
                        ' destination receives a credit.
                        If DC = 2 Then
                            Me.Controls("OPBancariaNr").Text = xOpr
                            Me.Controls("OPOrigem").Text = Opr

                            Me.Controls("DC").Text = 0
                            If Comp Then
                                Me.Controls("Compensacao").Text = Me.Controls("Lancamento").Text
                                Me.Controls("OPCompensacao").Text = xOpr
                            Else
                                Me.Controls("Compensacao").Text = ""
                                Me.Controls("OPCompensacao").Text = ""
                            End If

                            If Decimal.Parse(Me.Controls("Valor").Text) < 0 Then Me.Controls("Valor").Text = Me.Controls("Valor").Text.Substring(1, Me.Controls("Valor").Text.Length - 1)
                            ' The two account fields are swapped only while the insert text is
                            ' built and are restored right after. This keeps the form showing the
                            ' source account.
                            Dim wrets As String() = New String() {Me.Controls("BancoContaNr").Text, Me.Controls("BancoContaNrcp").Text}
                            Me.Controls("BancoContaNr").Text = wrets(1)
                            Me.Controls("BancoContaNrcp").Text = wrets(0)
                            kv = clsForm.ControlsInsert(lsCtrls, 2)
                            lsCmd = "Insert Into BancoMV (" & kv(0).ToString & ") Values(" & kv(1).ToString & ")"
                            Me.Controls("BancoContaNr").Text = wrets(0)
                            Me.Controls("BancoContaNrcp").Text = wrets(1)
                            cmd.CommandText = lsCmd

                            Contar.Item1 = cmd.ExecuteNonQuery()

                            If Contar.Item1 = 0 Then
                                Me.Controls("OPBancariaNr").Text = ""
                                Me.Controls("OPOrigem").Text = ""
                                Me.Controls("DC").Text = DC
                                Throw New AGEClass.DataException("Não foi possível gravar lançamento, Conta Destino.")
                            End If


                            ' The destination balance goes to Saldo only when Compensada is
                            ' checked, otherwise to Vinculado.
                            fdPes = "UPDate BancoConta Set " & IIf(Comp, "Saldo=IsNull(Saldo,0)+ ", "Vinculado=IsNull(Vinculado,0)+") & ":Valor: Where BancoContaNr=:BancoContaNrcp:"
                            fdPes = clsValue.ReplaceCtrlString(Me.Controls, fdPes, "Valor,BancoContaNrcp", 1, ":")
                            cmd.CommandText = fdPes

                            Contar.Item1 = cmd.ExecuteNonQuery()

                            If Contar.Item1 = 0 Then
                                Me.Controls("OPBancariaNr").Text = ""
                                Me.Controls("OPOrigem").Text = ""
                                Me.Controls("DC").Text = DC
                                Throw New AGEClass.DataException("Não foi possível atualizar saldo banco destino.")
                            End If

                            ' The tariff is posted once, after the transfer rows, and always
                            ' against the source account through WBC.
                            If Tarifa < 0 Then
                                Contar.Item1 = LancarTarifa(Trans, Me.Controls("Lancamento").Text, Tarifa, WBC)
                                If Contar.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível lançar Tarifa.")
                            End If
                        Else
                            If Tarifa < 0 Then
                                Contar.Item1 = LancarTarifa(Trans, Me.Controls("Lancamento").Text, Tarifa, WBC)
                                If Contar.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível lançar Tarifa.")
                            End If
                        End If
                    End If
                End Using

                ' Commit only happens once every statement has succeeded. The numbers shown are
                ' then cleared because CancelInput follows in UPDateForm.
                Trans.Commit()
                Me.Controls("OPBancariaNr").Text = ""
                Me.Controls("OPOrigem").Text = ""

            Catch ex As AGEClass.DataException
                Trans.Rollback()
                Contar.Item1 = 0
                Contar.Item2 = ex.Message
            Catch ex As Exception
                Trans.Rollback()
                Contar.Item1 = 0
                Contar.Item2 = "Não foi possível efetuar lançamento."
                Contar.Item3 = ex.Message
            End Try
        End Using

        ' A failed transfer gets its original DC of 2 back so the user can retry without selecting
        ' the operation again.
        If DC = 2 And Contar.Item1 = 0 Then Me.Controls("DC").Text = DC

        If Contar.Item3 <> "" Then
            AGESaveLog(String.Format("{0}-InserirForm", Me.Name), Contar.Item2, Contar.Item3)
        End If

        If Contar.Item2 <> "" Then
            MessageBox.Show(Contar.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Return Contar.Item1
    End Function

    ''' <summary>
    ''' Posts the tariff as its own compensated debit row with a new operation number. It returns 0
    ''' if the counter or the insert fails, otherwise the row count of the balance update.
    ''' </summary>
    Private Function LancarTarifa(Trans As SqlTransaction, DTVencimento As String, vTarifa As Decimal, WBC As String) As Integer
        Dim lOpr As (Item1 As Integer, Item2 As String, Item3 As String)

        lOpr = ContarOperacao(Trans, "OPBancariaNr")
        If lOpr.Item1 = 0 Then Return 0

        Dim xOpr As String = lOpr.Item1

        ' The bank name is copied into Favorecido before the insert values are read, so the tariff
        ' row shows the bank as payee.
        Me.Controls("Favorecido").Text = Me.Controls("Banco").Text
        Dim lsCtrls = clsForm.SelectCtrls(Me.Controls, "insert", "TRF.")
        Dim kv() As String = clsForm.ControlsInsert(lsCtrls, 2)

        ' The columns that are fixed for a tariff are appended: OPOrigem 0, the new number as both
        ' OPBancariaNr and OPCompensacao, the entry date in yyyyMMdd for Lancamento and
        ' Compensacao, and DC 1.
        kv(0) &= ",OPOrigem,OPBancariaNr,Lancamento,Compensacao,OPCompensacao,DC"
        kv(1) &= ",0," & xOpr & ",'" & CDate(DTVencimento).ToString("yyyyMMdd") & "'"
        kv(1) &= ",'" & CDate(DTVencimento).ToString("yyyyMMdd") & "'," & xOpr & ",1"

        Dim lsCmd As String = "Insert Into Bancomv (" & kv(0) & ") Values(" & kv(1) & ")"
        Dim cmd As New SqlCommand() With {.CommandText = lsCmd, .Connection = SQLConnect, .Transaction = Trans}

        Using cmd
            lOpr.Item1 = cmd.ExecuteNonQuery()

            If lOpr.Item1 > 0 Then
                ' Lançamento Conta Corrente
                Dim lsSaldo As String = "UPDate BancoConta Set " & "Saldo=IsNull(Saldo,0) +" & DBNumber(vTarifa) & WBC
                cmd.CommandText = lsSaldo
                lOpr.Item1 = cmd.ExecuteNonQuery()

            End If
        End Using
        Return lOpr.Item1
    End Function

    ''' <summary>
    ''' Reruns the XML control initialisation that SetComps performs, discarding its result.
    ''' </summary>
    Private Sub XBrowse()

        ' NOTA: Inicializa os controles do formulário a partir do arquivo xml
        clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Drawing.Size(16, 16), 1)

    End Sub

End Class
