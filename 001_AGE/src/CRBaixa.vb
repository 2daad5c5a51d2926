' Runs a dialog for settling receivable titles. On load it takes one data row handed over in
' dtTeclado, fills the controls from it and sets the screen up according to the row's callBy
' value. Totals flow from CalcMulta to CalcVCorrigido to CalcDif, which fills Diferenca and
' decides whether a balance title may be created. The settlement itself is done by the owner form:
' cmdBaixar_Click validates through VDUPDate, then calls one of the owner's non-public methods by
' name through reflection, passing this form, and closes only when that call returns True. The
' helper objects built in SetComps are used throughout and are dropped when the form closes.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel
Imports System.Xml.Linq

Public Class CRBaixa
    ''' <summary>
    ''' Is True only between a MouseDown and a MouseUp on lbCaption, so MouseMove drags the form
    ''' only while the button is held.
    ''' </summary>
    Private isMouseDown As Boolean = False
    ''' <summary>
    ''' Holds the negated press point inside lbCaption; adding it to the screen cursor position in
    ''' lbCaption_MouseMove keeps the grabbed point under the cursor.
    ''' </summary>
    Private mouseOffset As Point
    ''' <summary>
    ''' Holds the row describing the title being settled, taken from dtTeclado in Load; the
    ''' calculations and checks read Valor, Emissao, Parcela, Titulos and callBy from it.
    ''' </summary>
    Private drCom As DataRow
    Private clsCtrls As AGEForms.FormControls
    Private clsForm As AGEForms.AGEForm
    Private clsKeyb As AGEForms.KeyBoard
    Private clsGetTable As AGETables.GetTables

    'criar e inserir mais uma propriedade CreateParams no nível do sistema
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' Composited painting applies to the whole form, so child controls are drawn
            ' double-buffered over the background image, which reduces flicker.
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = (cp.ExStyle Or &H2000000) 'WS_EX_COMPOSITED
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Intercepts keys before the focused control sees them. Returning True consumes the key, while
    ''' handing it to MyBase lets normal processing go on.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            ' Backspace and Delete go straight to default handling, so the per-control rules below
            ' never see them.
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = Keys.Delete
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else
                Dim parentCtrl As Control = Control.FromHandle(msg.HWnd)
                ' Select Case compares exact types here, so a control derived from TextBox,
                ' CheckBox or DataGridView does not match its case.
                Select Case parentCtrl.GetType()
                    Case GetType(TextBox)
                        Dim textCtrl As TextBox = CType(parentCtrl, TextBox)
                        Select Case keyData
                            Case Keys.Enter, Keys.Tab
                                ' Enter or Tab on a single-line box moves to the next control in
                                ' the same parent and is consumed. On a multiline box the If
                                ' fails, control falls through to the final MyBase call and Enter
                                ' reaches the box.
                                If Not textCtrl.Multiline Then
                                    AGEDeclares.Mula.key = Keys.Enter
                                    parentCtrl.Parent.SelectNextControl(textCtrl, True, True, False, True)
                                    Return True
                                End If
                            Case Keys.Down And Keyb.Num.Brw
                                clsCtrls.ClickBrowse(textCtrl, New System.EventArgs)
                                Return True
                            Case Else
                                ' If KeybTxtBox returns True the key still goes through default
                                ' processing; if it returns False the key is consumed.
                                Return (
                           If(clsKeyb.KeybTxtBox(textCtrl, New System.Windows.Forms.KeyEventArgs(keyData)),
                           MyBase.ProcessCmdKey(msg, keyData), True))
                        End Select

                    Case GetType(CheckBox)
                        Select Case keyData
                            Case Keys.Enter
                                parentCtrl.Parent.SelectNextControl(parentCtrl, True, True, False, True)
                                Return True
                        End Select

                    Case GetType(DataGridView)
                        Select Case keyData
                            Case Keys.Tab, Keys.Tab Or Keys.Shift
                                Select Case parentCtrl.Name.ToLower
                                    Case "fgbrowse"
                                        ' The grid's Tag holds XML whose datafield attribute names
                                        ' the form control it fills. On Tab or Shift+Tab that text
                                        ' box gets back the value kept in the tag attribute of its
                                        ' own Tag XML.
                                        Dim XDoc As XElement = XElement.Parse(parentCtrl.Tag)
                                        Select Case True
                                            Case TypeOf Me.Controls(XDoc.@datafield) Is TextBox
                                                Dim tx As TextBox = CType(Me.Controls(XDoc.@datafield), TextBox)
                                                Dim xText As XElement = XElement.Parse(tx.Tag)
                                                tx.Text = xText.@tag
                                        End Select
                                End Select
                        End Select
                End Select
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    Private Sub CRBaixa_Activated(sender As System.Object, e As EventArgs) Handles Me.Activated
        ' Uses the first cell of the first tbForms row as the window text target and the form
        ' handle as the text.
        SetWindowText(tbForms.Rows(0)(0), CStr(CInt(Handle)))
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        SetCurDecimal(0)
    End Sub

    Private Sub CRBaixa_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If Debugger.IsAttached Then
            ' Only when a debugger is attached; puts the form name twice, comma-separated, into
            ' Programador.DDE.
            Programador.DDE.Text = Me.Name & "," & Me.Name & ","
        End If
    End Sub

    ''' <summary>
    ''' Runs on every Diferenca change once Load has attached it. CriarSaldo is enabled only for a
    ''' negative difference and only when Parcela's fractional part is not 0.99; for example, a
    ''' difference of -25 with Parcela 2 enables it, while Parcela 3.99 keeps it disabled. Empty and
    ''' zero text leave CriarSaldo False.
    ''' </summary>
    Private Sub DiferencaChanged(sender As Object, e As System.EventArgs)
        Dim txCtrl As Control = CType(sender, Control)
        Dim CriarSaldo As Boolean = False

        Select Case True
            Case txCtrl.Text = ""
            Case CDec(txCtrl.Text) = 0
            Case CDec(txCtrl.Text) < 0
                CriarSaldo = True
        End Select

        Me.Controls("CriarSaldo").Enabled =
            CriarSaldo And
            Not ((drCom!Parcela - Int(drCom!Parcela)) = 0.99)

        ' A disabled CriarSaldo must not stay checked, and the new title's dates are cleared with
        ' it so no stale balance data remains.
        If Not Me.Controls("CriarSaldo").Enabled Then
            CType(Controls("CriarSaldo"), CheckBox).Checked = False
            Me.Controls("EmissaoSaldo").Text = ""
            Me.Controls("LancarPara").Text = ""
        End If

        Me.Controls("EmissaoSaldo").Enabled = CriarSaldo
        Me.Controls("LancarPara").Enabled = CriarSaldo

    End Sub

    Private Sub CRBaixa_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Hides the form before the cleanup steps, then hands the handle to Aplicacao.ExitForm as
        ' the last step.
        Opacity = 0
        clsGetTable.DelFormQuery(Name)
        My.Computer.Clipboard.Clear()
        fgBrowse.DataSource = Nothing

        clsCtrls = Nothing
        clsForm = Nothing
        clsKeyb = Nothing

        BackgroundImage = Nothing
        drCom = Nothing

        Aplicacao.ExitForm(Handle.ToInt32)
    End Sub

    Private Sub CRBaixa_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Registers the handle in tbForms before setup; if SetComps fails the form closes at once.
        tbForms.Rows.Add(Handle)
        If Not SetComps() Then
            Close()
            Exit Sub
        End If

        VisualFind.BringToFront()
        lbCaption.SendToBack()

        ' Takes the first row and then drops the shared reference, so the row is handed to this
        ' form only once.
        drCom = dtTeclado.Rows(0)
        dtTeclado = Nothing

        ' Runs before the mode-specific assignments below, so those assignments win over whatever
        ' DRCtrls puts in the same controls.
        clsForm.DRCtrls(Me.Controls, drCom)

        Me.Controls("LancarPara").Text = ""
        ' callBy chooses the layout. For "receber" the received and due dates both start at the
        ' title's due date and ValorRecebido is locked. For "cobranca" the adjusted value is Valor
        ' + OutrosAcrescimos - Abatimento, for example 1000 + 50 - 30 = 1020. Any other value only
        ' enables the controls tagged notify "C".
        Select Case drCom!callBy.ToString.ToLower
            Case "receber"
                clsCtrls.EnabledControls(clsForm.SelectCtrls(Controls, "notify", "R"), False)
                Me.Controls("RecebidoEm").Text = drCom!Vencimento
                Me.Controls("Vencimento").Text = drCom!Vencimento
                Me.Controls("ValorRecebido").Enabled = False
                clsCtrls.TextGetCodigo(CType(Me.Controls("FormaPagtoNr"), TextBox), XElement.Parse(Me.Controls("FormaPagtoNr").Tag))
                clsCtrls.TextGetCodigo(CType(Me.Controls("PVendaNr"), TextBox), XElement.Parse(Me.Controls("PVendaNr").Tag))
                clsCtrls.TextGetCodigo(CType(Me.Controls("ContaBancaria"), TextBox), XElement.Parse(Me.Controls("ContaBancaria").Tag))
                CalcMulta()
            Case "cobranca"
                Me.Controls("Vencimento").Text = ""
                Me.Controls("ValorReajustado").Text = FormatNumber(drCom!Valor + drCom!OutrosAcrescimos - drCom!Abatimento, SDec.Total)
                CalcVCorrigido(CType(Me.Controls("ValorReajustado"), TextBox), XElement.Parse(Me.Controls("ValorReajustado").Tag))
                clsCtrls.EnabledControls(clsForm.SelectCtrls(Controls, "notify", "C"), True)
                Me.Controls("vTaxa").Enabled = False
                clsCtrls.TextGetCodigo(CType(Me.Controls("FormaPagtoNr"), TextBox), XElement.Parse(Me.Controls("FormaPagtoNr").Tag))
                clsCtrls.TextGetCodigo(CType(Me.Controls("PVendaNr"), TextBox), XElement.Parse(Me.Controls("PVendaNr").Tag))
                clsCtrls.TextGetCodigo(CType(Me.Controls("ContaBancaria"), TextBox), XElement.Parse(Me.Controls("ContaBancaria").Tag))

                ' Trims Historico to the box's MaxLength in both the row and the box, so the two
                ' stay equal.
                If drCom!Historico.ToString.Length > CType(Me.Controls("Historico"), TextBox).MaxLength Then
                    drCom!Historico = drCom!Historico.ToString.Substring(0, CType(Me.Controls("Historico"), TextBox).MaxLength)
                    Me.Controls("Historico").Text = drCom!Historico
                End If

                ' With more than one title, controls from tab index 2 up to just before FormaPagto are
                ' locked, but those tagged notify "9" (the receipt date, fee and compensated).
                If drCom!Titulos > 1 Then
                    clsCtrls.EnabledControls(clsForm.SelectControls(Controls, 2, Me.Controls("FormaPagto").TabIndex - 1, "notify", "9"), False)
                End If

            Case Else
                clsCtrls.EnabledControls(clsForm.SelectCtrls(Controls, "notify", "C"), True)
        End Select

        ' Whatever the mode, the balance-title controls (notify "V") start disabled, together with
        ' Diferenca, EmissaoSaldo and LancarPara. CriarSaldo opens them later.
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Controls, "notify", "V"), False)

        Me.Controls("Diferenca").Enabled = False
        Me.Controls("EmissaoSaldo").Enabled = False
        Me.Controls("LancarPara").Enabled = False

        ' Attached only after the initial calculations above, so the CalcMulta or CalcVCorrigido
        ' run inside Load does not trigger DiferencaChanged.
        AddHandler Me.Controls("Diferenca").TextChanged, AddressOf DiferencaChanged

    End Sub

    ''' <summary>
    ''' Removing before adding keeps exactly one TxtLost subscription on the linked text box's Leave
    ''' event, however often the grid gets focus; RemoveHandler does nothing when no subscription
    ''' exists.
    ''' </summary>
    Private Sub fgBrowse_GotFocus(sender As Object, e As System.EventArgs) Handles fgBrowse.GotFocus
        Dim xFrom As XElement = XElement.Parse(sender.tag)
        Select Case True
            Case TypeOf Me.Controls(xFrom.@datafield) Is TextBox
                RemoveHandler Me.Controls(xFrom.@datafield).Leave, AddressOf clsCtrls.TxtLost
                AddHandler Me.Controls(xFrom.@datafield).Leave, AddressOf clsCtrls.TxtLost
        End Select
    End Sub

    Private Sub fgBrowse_DoubleClick(sender As Object, e As System.EventArgs) Handles fgBrowse.DoubleClick
        ' A double click on the grid is handled the same way as pressing Enter in it.
        clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub


    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Centres the form in mdiRect; for example, a width of 1000 and a form of 400 gives X =
        ' 300. The Double result is converted to Integer for the Point.
        Location = New Drawing.Point((mdiRect.Width - Width) / 2, (mdiRect.Height - Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseDown
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub


    Private Sub lbCaption_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    ''' <summary>
    ''' Returns False, and Load closes the form, if the database check fails, no background image is
    ''' found, InitXmlCtrls fails or no "depósito" operation exists. Otherwise it returns the result
    ''' of InitXmlCtrls.
    ''' </summary>
    Private Function SetComps() As Boolean

        SetComps = False
        clsForm = New AGEForms.AGEForm
        clsCtrls = New AGEForms.FormControls
        clsKeyb = New AGEForms.KeyBoard
        clsGetTable = New AGETables.GetTables

        If CheckBDConect() Then
            Dim rdPic As Size
            ' FormImage returns the size through rdPic; a width of 0 means no image, and the form
            ' then fails to load.
            BackgroundImage = clsForm.FormImage(Name & ".png", rdPic)

            If rdPic.Width = 0 Then
                Exit Function
            End If

            SetDecimais()

            Location = New Drawing.Point((mdiRect.Width - rdPic.Width) / 2,
                                        (mdiRect.Height - rdPic.Height) / 2)

            ' The form takes the image's size. The close label sits 2 pixels in from the top-right
            ' corner, and the caption label runs from the left edge up to it.
            lbClose.Location = New Drawing.Point(rdPic.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Drawing.Point(2, 2)
            lbCaption.Size = New Drawing.Point(lbClose.Left - 2, lbClose.Height)

            Size = rdPic

            SetComps = clsCtrls.InitXmlCtrls(Controls, Name, New Drawing.Size(16, 16), 1)

            If SetComps Then
                GradeStyle(fgBrowse, "green")
            End If

            ' The OperacaoTP of the first operation named "depósito" becomes the defaultvalue
            ' attribute of the OperacaoTP control's Tag XML. Text that does not parse as an
            ' integer stores 0.
            Dim strOpe As String = EXECSQL("select top 1 OperacaoTP from operacaobancaria where operacao='depósito'", Nothing, "")
            Dim OperacaoNomeID As Integer = 0

            If strOpe = "" Then
                MsgBox("Não encontrada Operação 'Depósito'.", vbOKOnly + vbInformation, "Recebimento")
                Exit Function
            Else
                Integer.TryParse(strOpe, OperacaoNomeID)
                Dim xmlOpe As XElement = XElement.Parse(Me.Controls("OperacaoTP").Tag)
                xmlOpe.@defaultvalue = OperacaoNomeID
                Me.Controls("OperacaoTP").Tag = xmlOpe.ToString
            End If

            Me.Controls("UsuarioNr").Text = EPC.UserNr

        End If

    End Function

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' Detaches the leave and validation handlers from a focused text box, so closing the form
        ' does not run them on that box.
        If TypeOf (ActiveControl) Is TextBox Then
            RemoveHandler ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Fills the adjusted value, discount, fine and interest. Fine and interest apply only when
    ''' payment comes after the due date plus PrazoJurosMulta days. For example, on a value of 1000
    ''' with a 2% fine, 0.1% daily interest, a grace period of 0 and payment 5 days late, the fine
    ''' is 20 and the interest is 1000 × 0.001 × 5 = 5. An empty RecebidoEm leaves every field
    ''' unchanged.
    ''' </summary>
    Private Function CalcMulta() As Boolean
        Dim vOriginal As Double = 0
        Dim vReajustado As Double
        Dim vDesconto As Double = 0
        Dim vMulta As Double = 0
        Dim vJuroDia As Double = 0
        Dim vAcrescimo As Double = 0
        Dim Abatimento As Double = 0
        Dim VMultaPG As Double = 0
        Dim VJuroPG As Double = 0
        Dim VDescontoPG As Double = 0
        Dim dtRec As Date
        Dim dtVen As Date
        Dim PrazoJuros As Integer = 0

        If Me.Controls("RecebidoEm").Text = "" Then
            Return True
        End If

        ' The slashes are removed and FormataDados rebuilds the text as dd/MM/yyyy before
        ' conversion.
        dtRec = CDate(FormataDados(Me.Controls("RecebidoEm").Text.Replace("/", ""), "dd/MM/yyyy", "date", 0))

        dtVen = CDate(drCom!Vencimento)

        vOriginal = CDbl(drCom!Valor)
        vAcrescimo = CDbl(drCom!OutrosAcrescimos)
        Abatimento = CDbl(drCom!Abatimento)
        VMultaPG = CDbl(drCom!Multa)
        VJuroPG = CDbl(drCom!Jurodia)
        VDescontoPG = CDbl(drCom!DescontoPG)

        Decimal.TryParse(Me.Controls("PrazoJurosMulta").Text, PrazoJuros)

        vReajustado = vOriginal + vAcrescimo - Abatimento

        If DateDiff("d", DateAdd("d", PrazoJuros, dtVen), dtRec) > 0 Then
            vMulta = Math.Round(vReajustado * VMultaPG / 100, SDec.Total)
            vJuroDia = Math.Round(vReajustado * (VJuroPG / 100) * DateDiff("d", DateAdd("d", PrazoJuros, dtVen), dtRec), SDec.Total)
        End If

        ' The discount applies when payment comes at least DiasLimite days before the due date;
        ' for example, paying 5 days early with DiasLimite 3 qualifies.
        If DateDiff("d", dtRec, dtVen) >= Val(drCom!DiasLimite) Then
            vDesconto = Math.Round(vReajustado * VDescontoPG / 100, SDec.Total)
        End If

        Me.Controls("ValorReajustado").Text =
           FormatNumber(vReajustado, SDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault)

        Me.Controls("vDesconto").Text =
           FormatNumber(vDesconto, SDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault)

        Me.Controls("vMulta").Text =
           FormatNumber(vMulta, SDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault)

        Me.Controls("vJuroDia").Text =
           FormatNumber(vJuroDia, SDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault)

        ' Passes ValorReajustado as the sender, so CalcVCorrigido also overwrites ValorRecebido
        ' with the new total.
        CalcVCorrigido(CType(Me.Controls("ValorReajustado"), TextBox), XElement.Parse(Me.Controls("ValorReajustado").Tag))

        Return True

    End Function

    ''' <summary>
    ''' When ExigeDoc is checked, FormaPagtoDoc's nullvalue becomes "0", which puts it among the
    ''' controls VDUPDate collects with SelectTexts(... "nullvalue", "0"). Otherwise it is set to
    ''' "1".
    ''' </summary>
    Private Sub posFormaPagto(sender As TextBox, Elem As XElement)
        Dim xRevDoc As XElement = XElement.Parse(Me.Controls("FormaPagtoDoc").Tag)
        If CType(Me.Controls("ExigeDoc"), CheckBox).Checked Then
            xRevDoc.@nullvalue = 0
        Else
            xRevDoc.@nullvalue = 1
        End If
        Me.Controls("FormaPagtoDoc").Tag = xRevDoc.ToString
    End Sub

    Private Function PosBancoNr(ByVal sender As TextBox, ByVal Elem As XElement) As Boolean
        Dim RetFoc As Boolean = True
        ' Changing the bank clears every control tagged relation "CC".
        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "relation", "CC"))
        Return RetFoc
    End Function

    ''' <summary>
    ''' Computes the amount due as adjusted value + fine + interest + fee - discount; for example,
    ''' 1000 + 20 + 5 + 0 - 0 = 1025. Unparsable text counts as 0.
    ''' </summary>
    Private Function CalcVCorrigido(sender As TextBox, elem As XElement) As Boolean
        Dim RetFoc As Boolean = True

        Dim ValorReajustado As Double = 0
        Dim ValorReceber As Double = 0
        Dim Diferenca As Double = 0
        Dim VTaxa As Double = 0
        Dim vMulta As Double = 0
        Dim vJuroDia As Double = 0
        Dim vAcrescimo As Double = 0
        Dim VDesconto As Double = 0
        Dim VTarifa As Double = 0

        Double.TryParse(Me.Controls("ValorReajustado").Text.ToString, ValorReajustado)
        Double.TryParse(Me.Controls("vDesconto").Text.ToString, VDesconto)
        Double.TryParse(Me.Controls("vMulta").Text.ToString, vMulta)
        Double.TryParse(Me.Controls("vJuroDia").Text.ToString, vJuroDia)
        Double.TryParse(Me.Controls("vTaxa").Text.ToString, VTaxa)

        ValorReceber = ValorReajustado + (vMulta + vJuroDia + VTaxa - VDesconto)

        Me.Controls("VCorrigido").Text =
        FormatNumber(ValorReceber, SDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault)

        ' ValorRecebido follows the total unless the recalculation started from ValorRecebido
        ' itself, so an amount typed by the user is kept.
        If sender.Name <> "ValorRecebido" Then
            Me.Controls("ValorRecebido").Text =
                FormatNumber(ValorReceber, SDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault)
        End If

        ' CalcDif then compares the received amount with the new total.
        CalcDif()
        Return RetFoc

    End Function

    Private Function posVRecebido(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        Dim RetFoc As Boolean = True
        Dim vRecebido As Double

        Double.TryParse(Me.Controls("ValorRecebido").Text.ToString, vRecebido)

        ' A received amount of 0 zeroes every adjustment, and focusfound on the passed element is
        ' pointed at FormaPagto.
        If vRecebido = 0 Then
            Me.Controls("vDesconto").Text = "0,00"
            Me.Controls("vMulta").Text = "0,00"
            Me.Controls("vJuroDia").Text = "0,00"
            Me.Controls("VTaxa").Text = "0,00"
            elem.@focusfound = "FormaPagto"
        End If

        CalcVCorrigido(CType(Me.Controls("ValorRecebido"), TextBox), XElement.Parse(Me.Controls("ValorRecebido").Tag))

        ' Valor always mirrors ValorRecebido after the recalculation.
        Me.Controls("Valor").Text = Me.Controls("ValorRecebido").Text

        Return RetFoc

    End Function

    Private Function PosRecebidoEm(ByVal sender As TextBox, ByVal elem As XElement) As Boolean

        Dim RetFoc As Boolean = True

        Select Case True
            ' Rejects a receipt date later than today or earlier than the title's Emissao. A valid
            ' date is also copied to DataCredito.
            Case CDate(sender.Text) > CDate(Now.ToShortDateString)
                MessageBox.Show("Data Recebimento não deve ser maior do que Hoje.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                RetFoc = False
            Case CDate(sender.Text) < drCom!Emissao
                Dim strEmissao As String = drCom!Emissao
                MessageBox.Show(String.Format("Data Recebimento deve ser maior ou igual Data Emissão ({0})", strEmissao), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                RetFoc = False
            Case Else
                Me.Controls("DataCredito").Text = sender.Text

                ' Goes by the owner form's name. A "receber" owner is handled by CalcMulta here.
                ' Any other owner must provide a non-public instance method CalcNMultas taking a
                ' Form and returning Boolean, found case-insensitively; its result becomes this
                ' function's result.
                Select Case Owner.Name.ToLower
                    Case "receber"
                        CalcMulta()
                    Case Else
                        Me.Controls("Vencimento").Text = sender.Text

                        Dim FuncName As String = "CalcNMultas"
                        Dim FunctionTest As Reflection.MethodInfo
                        Dim func As Func(Of Form, Boolean)

                        Try
                            FunctionTest = Owner.GetType().GetMethod(FuncName, Reflection.BindingFlags.IgnoreCase Or
                                   Reflection.BindingFlags.Instance Or
                                   Reflection.BindingFlags.NonPublic)
                            func = DirectCast([Delegate].CreateDelegate(GetType(Func(Of Form, Boolean)), Owner, FunctionTest), Func(Of Form, Boolean))
                            RetFoc = func.Invoke(Me)
                        Catch ex As Exception
                            MessageBox.Show("Não encontrado.", String.Format("Método {0}", FuncName), MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return False
                        End Try

                        CalcVCorrigido(CType(Me.Controls("ValorReajustado"), TextBox), CType(XElement.Parse(Me.Controls("ValorReajustado").Tag), XElement))
                End Select
        End Select

        PosRecebidoEm = RetFoc
    End Function

    Private Function PosEmissaoSaldo(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        Dim RetFoc As Boolean = True

        ' The new balance title may not be issued before the original title's Emissao.
        If CDate(sender.Text) < drCom!Emissao Then
            MessageBox.Show("Data emissão do novo título deve ser maior ou igual a emissão do título original", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            RetFoc = False
        End If

        PosEmissaoSaldo = RetFoc
    End Function

    Private Function PosLancarPara(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        Dim RetFoc As Boolean = True

        ' The balance due date may not be earlier than EmissaoSaldo; both texts must convert with
        ' CDate.
        If CDate(sender.Text) < CDate(Me.Controls("EmissaoSaldo").Text) Then
            MessageBox.Show("Vencimento da diferença não pode se menor que Data Emissão.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            RetFoc = False
        End If

        PosLancarPara = RetFoc
    End Function

    ''' <summary>
    ''' Diferenca is received minus amount due, so 1000 received against 1025 due gives -25. Setting
    ''' its text fires DiferencaChanged first, and the lines below then set CriarSaldo.Enabled again
    ''' by the same rule.
    ''' </summary>
    Private Sub CalcDif()
        Dim ValorReajustado As Double = 0
        Dim vRecebido As Double = 0
        Dim ValorRecebido As Double = 0

        Double.TryParse(Me.Controls("VCorrigido").Text.ToString, ValorReajustado)
        Double.TryParse(Me.Controls("ValorRecebido").Text.ToString, vRecebido)

        ValorRecebido = vRecebido - ValorReajustado

        Me.Controls("Diferenca").Text = FormatNumber(ValorRecebido, SDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault)

        If ValorRecebido < 0 Then
            Me.Controls("CriarSaldo").Enabled =
                Not ((drCom!Parcela - Int(drCom!Parcela)) = 0.99)
        Else
            Me.Controls("CriarSaldo").Enabled = False
        End If
    End Sub

    Private Function PosCriarSaldo(ByVal sender As CheckBox, ByVal elem As XElement) As Boolean
        Dim RetFoc As Boolean = True

        ' Checking opens the balance-title controls, proposes the original Emissao as the new
        ' issue date and moves to LancarPara. Unchecking disables those controls and clears them.
        If sender.Checked Then
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "V"), True)
            Me.Controls("EmissaoSaldo").Text = drCom!Emissao
            Me.Controls("LancarPara").Focus()
        Else
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", "V"), False)
            clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "notify", "V"))
        End If

        PosCriarSaldo = RetFoc
    End Function

    ''' <summary>
    ''' Returns True only when every check passes. Exiting on the first case leaves the function's
    ''' own return value at its default False, so RetFoc is never used there.
    ''' </summary>
    Private Function VDUPDate() As Boolean
        Dim RetFoc As Boolean = True

        ' An empty due date takes the receipt date before the checks.
        If Me.Controls("Vencimento").Text = "" Then
            Me.Controls("Vencimento").Text = Me.Controls("RecebidoEm").Text
        End If

        Select Case True
            Case Not clsCtrls.VDActiveCtrl(ActiveControl)
                Exit Function
            Case Me.Controls("OperacaoTR").Text = ""
                MessageBox.Show("Operação Bancária de Tarifa não definida." & vbCr &
                                vbCr &
                                "Acesse menu Financeiro -> Banco -> Cadastro e defina a Operação Padrão dessa Conta bancária.", Text)
                RetFoc = False
            Case CType(Me.Controls("CriarSaldo"), CheckBox).Checked And Me.Controls("EmissaoSaldo").Text = ""
                MessageBox.Show("Necessário informar data de emissão do novo título.", Text)
                RetFoc = False
            Case CType(Me.Controls("CriarSaldo"), CheckBox).Checked And Me.Controls("LancarPara").Text = ""
                MessageBox.Show("Necessário informar vencimento do novo título.", Text)
                RetFoc = False
            Case Else

                ' Finds, among the text controls whose nullvalue is "0", one that TextNullValue
                ' returns. A hidden or disabled one hands focus to the control named in its
                ' focusfound attribute, or to itself when that attribute is empty.
                Dim FindCtrls As IEnumerable(Of Control) = clsForm.SelectTexts(Me.Controls, "nullvalue", "0")
                Dim cs As Control = clsCtrls.TextNullValue(FindCtrls)

                If cs IsNot Nothing Then
                    If Not cs.Visible Or Not cs.Enabled Then
                        Dim xElem As XElement = XElement.Parse(cs.Tag)
                        If String.IsNullOrEmpty(xElem.@focusfound) Then xElem.@focusfound = cs.Name
                        Me.Controls(xElem.@focusfound).Focus()
                    Else
                        cs.Focus()
                    End If
                    RetFoc = False
                End If
        End Select

        VDUPDate = RetFoc
    End Function

    Private Sub CRBaixa_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        'somente no titulo
        If e.Y > 0 And e.Y < 31 Then
            ReleaseCapture()
            SendMessage(Handle, &HA1, 2, 0L)
        End If
    End Sub

    ''' <summary>
    ''' Confirms, prepares and hands the settlement to the owner, and closes only when the owner's
    ''' method returns True. A failed VDUPDate or a "No" answer leaves the form open.
    ''' </summary>
    Private Sub cmdBaixar_Click(sender As Object, e As EventArgs) Handles cmdBaixar.Click
        Dim retIf As Boolean = False
        Dim strTitulo As String
        Dim Diferenca As Double

        If VDUPDate() Then

            Double.TryParse(Me.Controls("Diferenca").Text, Diferenca)

            ' Historico is cut to 50 characters whatever its box's MaxLength.
            If Me.Controls("Historico").Text.Length > 50 Then
                Me.Controls("Historico").Text = Me.Controls("Historico").Text.Substring(0, 50)
            End If

            ' The question depends on the sign of Diferenca when no balance title is planned: for
            ' example, -25 asks about a financial loss and +25 about a gain. When LancarPara is
            ' filled, or the difference is 0, the plain confirmation is asked.
            Select Case True
                Case Diferenca < 0 And Me.Controls("LancarPara").Text = ""
                    If MsgBox("Confirma baixa com perda financeira?", vbQuestion + vbYesNo, "Receber") = vbNo Then
                        Me.Controls("ValorRecebido").Focus()
                        Exit Sub
                    End If
                Case Diferenca > 0 And Me.Controls("LancarPara").Text = ""
                    If MsgBox("Confirma baixa com ganho financeiro?", vbQuestion + vbYesNo, "Receber") = vbNo Then
                        Me.Controls("ValorRecebido").Focus()
                        Exit Sub
                    End If
                Case Else
                    If MsgBox("Confirma a baixa?", vbQuestion + vbYesNo, "Receber") = vbNo Then
                        Me.Controls("ValorRecebido").Focus()
                        Exit Sub
                    End If
            End Select

            Me.Controls("Valor").Text = Me.Controls("ValorRecebido").Text
            ' The fee is handed over as a negative amount, since it is deducted from the receipt,
            ' and restored below if the owner refuses, so a retry starts from the fee as typed.
            If Me.Controls("Tarifa").Text <> "" Then
                Me.Controls("Tarifa").Text = "-" & Me.Controls("Tarifa").Text
            End If

            ' The owner method is chosen in this order: "BaixarTitulos" for callBy "receber",
            ' "BaixarUTitulo" for a single title, otherwise "BaixarNTitulos", with Vencimento set
            ' to the receipt date first.
            Select Case True
                Case drCom!callBy.ToString.ToLower = "receber"
                    strTitulo = "BaixarTitulos"
                Case drCom!Titulos = 1
                    strTitulo = "BaixarUTitulo"
                Case Else
                    Me.Controls("Vencimento").Text = Me.Controls("RecebidoEm").Text
                    strTitulo = "BaixarNTitulos"
            End Select

            Dim FunctionTest As System.Reflection.MethodInfo
            Dim func As Func(Of Form, Boolean)

            ' The method is looked up case-insensitively among the owner's non-public instance
            ' methods and must match Func(Of Form, Boolean) for CreateDelegate to bind it.
            FunctionTest = Owner.GetType().GetMethod(strTitulo, Reflection.BindingFlags.IgnoreCase Or
                                   Reflection.BindingFlags.Instance Or
                                   Reflection.BindingFlags.NonPublic)

            func = DirectCast([Delegate].CreateDelegate(GetType(Func(Of Form, Boolean)), Owner, FunctionTest), Func(Of Form, Boolean))
            retIf = func.Invoke(Me)
            If Not retIf Then Me.Controls("Tarifa").Text = Me.Controls("Tarifa").Text.TrimStart("-"c)
        End If

        If retIf Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Repeats the control setup call from SetComps with the same icon size and flag.
    ''' </summary>
    Private Sub XBrowse()
        clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
    End Sub

End Class
