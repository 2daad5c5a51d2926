' Drives a settlement dialog for one or more financial titles on behalf of its owner form, which
' must expose non-public instance methods taking this form and returning Boolean. On load the
' owner's PopulateBaixa fills the controls, then local methods compute the corrected amount (value
' plus fine, daily interest and fee, minus early-payment discount) and the difference against the
' amount received. Handlers chain into each other: CalcMulta feeds CalcVCorrigido, which feeds
' CalcDif, which resets CriarSaldo through PosCriarSaldo. BaixarLancamento validates, confirms,
' negates Valor and Tarifa and hands the form to an owner method chosen by the owner's name and
' title count. All values travel through control Text properties looked up by name.
Imports System.Data.SqlClient
Imports System.Reflection


Public Class CPBaixa

    Dim HwnCall As IntPtr
    ''' <summary>
    ''' Name of the owner method invoked by reflection in CPBaixa_Load; a failed lookup is reported
    ''' with this name in the message caption.
    ''' </summary>
    Dim PreLoad As String = "PopulateBaixa"
    Dim drCom As DataRow
    Dim clsCtrls As AGE.AGEForms.FormControls
    Dim clsForm As AGE.AGEForms.AGEForm

#Region "Procedimentos"

    Sub New()

        ' Esta chamada é requerida pelo designer.
        InitializeComponent()

        ' Adicione quaisquer inicializações após a chamada InitializeComponent().

    End Sub
    ''' <summary>
    ''' Adds the extended window style &amp;H2000000 (WS_EX_COMPOSITED) so the form and its children
    ''' paint double-buffered, which reduces flicker when many controls redraw together.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean

        Select Case keyData
            Case Keys.F11
                ' F11 acts only while a debugger is attached, filling the DDE field of a new
                ' ETL.Programador form with "Name,Name,"; it has no Return, so the key still
                ' reaches the base handler.
                If Debugger.IsAttached Then
                    Dim x As New ETL.Programador

                    CType(x, Form).Controls("DDE").Text = String.Format("{0},{1},", Me.Name, Me.Name)
                End If
            ' Alt+F4 goes through MeClose so validation handlers are detached first; returning
            ' True stops the base class from also handling the key.
            Case Keys.Alt Or Keys.F4
                Me.MeClose(CType(Me.Controls("MeClose"), Galdenix.Button))
                Return True
        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function
    ''' <summary>
    ''' Each gate closes the form on failure. XESeletor and SetComps run before the owner is asked
    ''' to populate anything, so a missing 'retirada' operation stops the form early.
    ''' </summary>
    Private Sub CPBaixa_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name) Then
            Me.Close()
            Exit Sub
        End If

        If Not Me.SetComps() Then
            Me.Close()
            Exit Sub
        End If

        Try
            ' The lookup ignores case and sees only non-public instance methods; if the owner
            ' lacks it, GetMethod returns Nothing, CreateDelegate throws and the Catch below shows
            ' "Não encontrado." and closes.
            Dim MI = Me.Owner.GetType.GetMethod(PreLoad, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim callmeth As Func(Of Form, Boolean) = CType([Delegate].CreateDelegate(GetType(Func(Of Form, Boolean)), Me.Owner, MI), Func(Of Form, Boolean))
            ' The owner fills this form's controls; False closes the form without a message.
            Dim bOK As Boolean = callmeth(Me)

            If bOK Then
                ' The three ReadTable checks run in order and stop at the first failure, so a
                ' missing company record hides any problem with payment method or bank account.
                If bOK And Not OForm.Funcs.ReadTable(Me.Controls("PVendaNr")) Then
                    MessageBox.Show(String.Format("Não foi possível encontrar dados da Empresa {0}", Me.Controls("PVendaNr").Text), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Me.Close()
                ElseIf bOK And Not OForm.Funcs.ReadTable(Me.Controls("FormaPagtoNr")) Then
                    MessageBox.Show(String.Format("Não foi possível encontrar dados da Forma de Pagto {0}", Me.Controls("FormaPagto").Text), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Me.Close()
                ElseIf bOK And Not OForm.Funcs.ReadTable(Me.Controls("ContaBancaria")) Then
                    MessageBox.Show(String.Format("Não foi possível encontrar dados da Conta Bancária {0}", Me.Controls("ContaBancaria").Text), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Me.Close()
                Else
                    ' Applies the document requirement and computes the corrected total once from
                    ' the loaded values, before any user edit.
                    Me.PosFormaPagto(Me.Controls("FormaPagto"))
                    Me.CalcVCorrigido(Me.Controls("ValorReajustado"))

                    Dim compList = Me.Controls.OfType(Of Control)

                    ' Controls whose notify tag contains ".un." are enabled only when a single
                    ' title is being settled.
                    Dim lstX = compList.
                       Where(Function(T) OForm.XETag.Attribute(T, "notify").Contains(".un.")).ToList

                    Dim cTitulo As String = Me.Controls("Titulos").Text

                    ' For the "Pagar" owner Titulos is forced to "2" for a moment, so the ".un."
                    ' controls are always disabled there and RecebidoEm is locked, whatever the
                    ' real count. Example: a receivable with Titulos "1" gives bV False, the
                    ' controls stay enabled and CalcMulta runs; Titulos "3" disables them and
                    ' skips it.
                    If Me.Owner.Name = "Pagar" Then
                        Me.Controls("Titulos").Text = "2"
                        Me.Controls("RecebidoEm").Enabled = False
                    End If
                    ' CDec throws on non-numeric Titulos text, which lands in the Catch and is
                    ' reported as "Não encontrado."
                    Dim bV As Boolean = CDec(Me.Controls("Titulos").Text) > 1

                    For Each c As Control In lstX
                        c.Enabled = Not bV
                    Next

                    Me.Controls("Titulos").Text = cTitulo

                    ' Re-evaluated on the restored text, so fine and interest are computed
                    ' automatically only for a single title, including under "Pagar".
                    bV = CDec(Me.Controls("Titulos").Text) > 1
                    If Not bV Then
                        Me.CalcMulta()
                    End If

                End If
            Else
                Me.Close()
            End If

        Catch ex As Exception
            MessageBox.Show("Não encontrado.", String.Format("Método {0}", PreLoad), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Selects the whole date text on entry so typing replaces it.
    ''' </summary>
    Private Function EnterRecebidoEm(sender As TextBox) As Boolean
        sender.Select(0, sender.TextLength)
        Return True
    End Function
    ''' <summary>
    ''' Recomputes fine, interest and discount from the on-screen values and writes them back as
    ''' formatted text; an empty RecebidoEm leaves everything untouched and returns True.
    ''' </summary>
    Private Function CalcMulta() As Boolean

        If Me.Controls("RecebidoEm").Text = "" Then
            Return True
        End If

        Dim Valor As Double = 0
        Dim acrescimos As Double = 0
        Dim vCorrigido As Double = 0
        Dim Abatimento As Double = 0
        Dim Multa As Double = 0
        Dim vMulta As Double = 0
        Dim JuroDia As Double = 0
        Dim vJuroDia As Double = 0
        Dim DescontoPG As Double = 0
        Dim vDesconto As Double = 0

        ' The implicit String to Date conversion throws on text that is not a date; Vencimento
        ' must also hold a valid date.
        Dim RecebidoEm As Date = Me.Controls("RecebidoEm").Text
        Dim Vencimento As Date = Me.Controls("Vencimento").Text
        Dim Prazo As Integer = 0

        ' TryParse leaves a variable at 0 when its text is empty or invalid, so a missing
        ' percentage simply contributes nothing.
        Decimal.TryParse(Me.Controls("Valor").Text, Valor)
        Decimal.TryParse(Me.Controls("OutrosAcrescimos").Text, acrescimos)
        Decimal.TryParse(Me.Controls("Abatimento").Text, Abatimento)
        Decimal.TryParse(Me.Controls("Multa").Text, Multa)
        Decimal.TryParse(Me.Controls("Jurodia").Text, JuroDia)
        Decimal.TryParse(Me.Controls("DescontoPG").Text, DescontoPG)
        Decimal.TryParse(Me.Controls("PrazoJurosMulta").Text, Prazo)

        vCorrigido = Valor + acrescimos - Abatimento

        'Multa e juroDia
        If DateDiff("d", Vencimento, RecebidoEm) > 0 Then
            vMulta = Math.Round(vCorrigido * Multa / 100, sDec.Total)
            vJuroDia = Math.Round(vCorrigido * (JuroDia / 100) * DateDiff("d", Vencimento, RecebidoEm), sDec.Total)
        End If

        'Desconto por Antecipação
        Dim DiasLimite As Integer = 0
        Decimal.TryParse(Me.Controls("DiasLimite").Text, DiasLimite)

        ' The discount applies when payment is at least DiasLimite days before the due date. With
        ' DiasLimite 0 a payment on the due date (difference 0) still earns it, while a late
        ' payment (negative difference) never does.
        If DateDiff("d", RecebidoEm, Vencimento) >= DiasLimite Then
            vDesconto = Math.Round(vCorrigido * DescontoPG / 100, sDec.Total)
        End If

        ' ValorReajustado receives the base value plus other additions minus the rebate, before
        ' fine and interest.
        Me.Controls("ValorReajustado").Text = FormatNumber(vCorrigido, sDec.Total, , TriState.False)
        Me.Controls("vDesconto").Text = FormatNumber(vDesconto, sDec.Total, , TriState.False)
        Me.Controls("vMulta").Text = FormatNumber(vMulta, sDec.Total, , TriState.False)
        Me.Controls("vJuroDia").Text = FormatNumber(vJuroDia, sDec.Total, , TriState.False)

        ' Propagates the new figures into VCorrigido, ValorRecebido and Diferenca.
        Me.CalcVCorrigido(Me.Controls("ValorReajustado"))

        Return True
    End Function
    ''' <summary>
    ''' Rewrites the nullvalue attribute in FormaPagtoDoc's XML tag: 0 when ExigeDoc is checked, 1
    ''' otherwise. ExistNullValue filters on nullvalue "0", so checking ExigeDoc makes the document
    ''' field required at settlement.
    ''' </summary>
    Private Function PosFormaPagto(sender As TextBox) As Boolean
        Dim x As XElement = XElement.Parse(CType(Me.Controls("FormaPagtoDoc").Tag, String))

        If CType(Me.Controls("ExigeDoc"), Galdenix.Check).Checked Then
            x.@nullvalue = 0
        Else
            x.@nullvalue = 1
        End If

        ' The tag holds a string, so the modified element must be serialized back or the change is
        ' lost.
        Me.Controls("FormaPagtoDoc").Tag = x.ToString

        Return True

    End Function
    ''' <summary>
    ''' Delegates to PosFormaPagto so the same rule runs from a second trigger.
    ''' </summary>
    Private Function TrueFormaPagto(sender As TextBox) As Boolean
        Return Me.PosFormaPagto(sender)
    End Function
    ''' <summary>
    ''' Totals VCorrigido = ValorReajustado + vMulta + vJuroDia + vTaxa − vDesconto, counting
    ''' unparseable fields as 0. Example: 1000 + 20 + 3.30 + 0 − 0 = 1023.30.
    ''' </summary>
    Private Function CalcVCorrigido(sender As Control) As Boolean

        Dim bOk As Boolean = True

        Dim vReajustado As Double = 0
        Dim vCorrigido As Double = 0
        Dim vTaxa As Double = 0
        Dim vDesconto As Double = 0
        Dim vMulta As Double = 0
        Dim vJuroDia As Double = 0
        Dim OutrosAcrescimos As Double = 0
        Dim Abatimento As Double = 0

        Double.TryParse(Me.Controls("ValorReajustado").Text.ToString, vReajustado)
        Double.TryParse(Me.Controls("vDesconto").Text.ToString, vDesconto)
        Double.TryParse(Me.Controls("vMulta").Text.ToString, vMulta)
        Double.TryParse(Me.Controls("vJuroDia").Text.ToString, vJuroDia)
        Double.TryParse(Me.Controls("vTaxa").Text.ToString, vTaxa)
        Double.TryParse(Me.Controls("VCorrigido").Text.ToString, vCorrigido)

        vCorrigido = (vReajustado + (vMulta + vJuroDia + vTaxa - vDesconto))
        Me.Controls("VCorrigido").Text = FormatNumber(vCorrigido, sDec.Total, , TriState.False)
        ' When the change came from ValorRecebido itself the typed amount is kept; otherwise it is
        ' reset to the new total, which makes the difference zero.
        If sender.Name <> "ValorRecebido" Then
            Me.Controls("ValorRecebido").Text = FormatNumber(vCorrigido, sDec.Total, , TriState.False)
        End If

        ' Always ends by recomputing the difference, which also unchecks CriarSaldo.
        Me.CalcDif()

        Return bOk
    End Function
    ''' <summary>
    ''' LancarPara is enabled only when Parcela's fractional part is not 0.99. Example: Parcela 3.99
    ''' gives 3.99 − 3 = 0.99 and disables it; 3.01 keeps it enabled. CType throws if Parcela is not
    ''' numeric.
    ''' </summary>
    Private Function PreValorRecebido(sender As TextBox) As Boolean

        Dim bOk As Boolean = True

        Dim Parcela = CType(Me.Controls("Parcela").Text, Decimal)
        Me.Controls("LancarPara").Enabled = (Decimal.Subtract(Parcela, Int(Parcela)) <> 0.99)

        Return bOk

    End Function
    ''' <summary>
    ''' A zero received amount clears discount, fine, interest and fee; the total is then recomputed
    ''' with ValorRecebido as sender so the typed amount survives, and Valor mirrors it.
    ''' </summary>
    Private Function posVRecebido(sender As TextBox) As Boolean

        Dim bOK As Boolean = True
        Dim vRecebido As Double = 0

        Double.TryParse(Me.Controls("ValorRecebido").Text.ToString, vRecebido)


        If vRecebido = 0 Then
            Me.Controls("vDesconto").Text = "0,00"
            Me.Controls("vMulta").Text = "0,00"
            Me.Controls("vJuroDia").Text = "0,00"
            Me.Controls("VTaxa").Text = "0,00"
        End If

        Me.CalcVCorrigido(Me.Controls("ValorRecebido"))
        Me.Controls("Valor").Text = Me.Controls("ValorRecebido").Text

        Return bOK

    End Function

    ''' <summary>
    ''' Accepts a payment date that is neither after today nor before Emissao; a date equal to
    ''' either limit passes. Returning False is the only rejection signal.
    ''' </summary>
    Private Function PosRecebidoEm(sender As TextBox) As Boolean

        Dim RetVal As Boolean = True

        If CDate(sender.Text) > CDate(Now.ToShortDateString) Then
            MessageBox.Show("Data Pagamento não deve ser maior do que Hoje.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            RetVal = False

        ElseIf CDate(sender.Text) < CDate(Me.Controls("Emissao").Text) Then
            MessageBox.Show(String.Format("Data Pagamento deve ser maior ou igual a {0}", Me.Controls("Emissao").Text), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            RetVal = False
        Else
            ' A valid payment date also becomes the credit date.
            Me.Controls("DataCredito").Text = sender.Text
            ' For owners other than "pagar" (compared case-insensitively here) the due date moves
            ' to the payment date and the owner's CalcNMultas computes the charges, its result
            ' becoming this method's result; if the owner lacks it the method returns False after
            ' a message.
            If Me.Owner.Name.ToLower <> "pagar" Then
                Me.Controls("Vencimento").Text = sender.Text
                Dim sM As String = "CalcNMultas"
                Try
                    Dim MI = Me.Owner.GetType.GetMethod(sM, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic)
                    Dim callmeth As Func(Of Form, Boolean) = CType([Delegate].CreateDelegate(GetType(Func(Of Form, Boolean)), Me.Owner, MI), Func(Of Form, Boolean))
                    RetVal = callmeth(Me)

                Catch ex As Exception
                    MessageBox.Show("Não encontrado.", String.Format("Método {0}", sM), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End Try

                ' Recomputes from ValorReajustado, so ValorRecebido is overwritten with the new
                ' total.
                CalcVCorrigido(Me.Controls("ValorReajustado"))

            Else
                ' The "pagar" owner uses the local fine and discount calculation instead.
                CalcMulta()
            End If
        End If

        Return RetVal
    End Function
    ''' <summary>
    ''' bOk here means the balance issue date precedes the original Emissao, hence the negated
    ''' return; equal dates pass.
    ''' </summary>
    Private Function PosEmissaoSaldo(sender As TextBox) As Boolean
        Dim bOk As Boolean = CDate(sender.Text) < CDate(Me.Controls("Emissao").Text)

        If bOk Then
            MessageBox.Show("Data emissão do novo título deve ser maior ou igual a emissão do título original", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Return Not bOk

    End Function
    ''' <summary>
    ''' Same check for the due date of the difference: returns False with a message when it precedes
    ''' Emissao.
    ''' </summary>
    Private Function PosLancarPara(sender As TextBox) As Boolean
        Dim bOk As Boolean = CDate(sender.Text) < CDate(Me.Controls("Emissao").Text)

        If bOk Then
            MessageBox.Show("Vencimento da diferença não pode se menor que Data Emissão.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Return Not bOk

    End Function
    ''' <summary>
    ''' Diferenca = ValorRecebido − VCorrigido. Example: 1000 received against 1023.30 gives −23.30,
    ''' and CriarSaldo is enabled unless Parcela ends in .99.
    ''' </summary>
    Private Sub CalcDif()

        Dim vCorrigido As Double = 0
        Dim VRecebido As Double = 0


        Double.TryParse(Me.Controls("VCorrigido").Text.ToString, vCorrigido)
        Double.TryParse(Me.Controls("ValorRecebido").Text.ToString, VRecebido)

        Dim vDiferenca As Double = VRecebido - vCorrigido

        Me.Controls("Diferenca").Text = FormatNumber(vDiferenca, sDec.Total, , TriState.False)
        If vDiferenca < 0 Then
            Dim Parcela = CType(Me.Controls("Parcela").Text, Decimal)
            Me.Controls("CriarSaldo").Enabled = (Decimal.Subtract(Parcela, Int(Parcela)) <> 0.99)
        Else
            ' In this branch the difference is zero or positive, so the expression is False and
            ' CriarSaldo is disabled.
            Me.Controls("CriarSaldo").Enabled = (vDiferenca < 0)
        End If

        ' Every recalculation unchecks CriarSaldo and reapplies its effect, so balance fields are
        ' cleared whenever the amounts change.
        CType(Me.Controls("CriarSaldo"), Galdenix.Check).Checked = False

        Me.PosCriarSaldo(CType(Me.Controls("CriarSaldo"), Galdenix.Check))
    End Sub
    ''' <summary>
    ''' Enables or disables each TextBox whose relation tag contains this check's notify value;
    ''' unchecking also clears their text. When checked, EmissaoSaldo starts at the original
    ''' Emissao, which PosEmissaoSaldo accepts.
    ''' </summary>
    Private Function PosCriarSaldo(sender As Galdenix.Check) As Boolean

        Dim bOk As Boolean = sender.Checked
        Dim cNot As String = OForm.XETag.Attribute(sender, "notify")
        Dim compList = Me.Controls.OfType(Of TextBox)
        Dim lstX = compList.
            Where(Function(T) OForm.XETag.Attribute(T, "relation").Contains(cNot)).ToList

        For Each c As TextBox In lstX
            c.Enabled = bOk
            c.Text = IIf(bOk, c.Text, "")
        Next

        If bOk Then
            Me.Controls("EmissaoSaldo").Text = Me.Controls("Emissao").Text
        End If

        Return True

    End Function
    ''' <summary>
    ''' Validates the focused control only if its type is exactly TextBox, since GetType Is does not
    ''' match derived types; on failure the text is restored from the control's "tag" attribute. No
    ''' focused control, or any other type, counts as valid.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim bOK As Boolean = True

        If Me.ActiveControl Is Nothing Then

        ElseIf Me.ActiveControl.GetType Is GetType(TextBox) Then
            bOK = OForm.Funcs.VDActiveControl(CType(Me.ActiveControl, TextBox))
            If Not bOK Then
                Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
            End If
        Else

        End If

        Return bOK

    End Function
    ''' <summary>
    ''' Checks in order the focused field, the fee operation, then required fields; the first
    ''' failure stops the rest.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim Retval As Boolean = True

        If Not Me.VDActiveControl() Then
            Return Not Retval

        ElseIf Me.Controls("OperacaoTR").Text = "" Then
            MessageBox.Show("Operação Bancária de Tarifa não definida." +
                            vbCr + vbCr + "Acesse menu Financeiro -> Banco -> Cadastro e defina a Operação Padrão dessa Conta bancária.",
                            Me.Text,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.None)
            Retval = False

        ElseIf Me.ExistNullValue() Then
            Retval = False

        End If

        Return Retval
    End Function
    ''' <summary>
    ''' Returns False on validation failure, user refusal or lost connection. Once the owner method
    ''' has run, the outcome shows as the form closing (success) or staying open with the button
    ''' re-enabled.
    ''' </summary>
    Private Function BaixarLancamento(sender As Galdenix.Button) As Boolean

        If Not VDDataEntry() Then
            Return False
        End If

        ' Moves focus away from the field being edited before its values are read.
        Me.Controls("lbCaption").Focus()

        Dim Diferenca As Double = 0

        Double.TryParse(Me.Controls("Diferenca").Text, Diferenca)

        ' Historico is cut to its first 75 characters.
        If CInt(Me.Controls("Historico").Text.Length) > 75 Then
            Me.Controls("Historico").Text = Me.Controls("Historico").Text.Substring(0, 75)
        End If

        ' With no LancarPara date, a negative or positive difference asks for confirmation of that
        ' specific outcome; otherwise a plain confirmation is asked. Any No returns focus to
        ' ValorRecebido.
        If Diferenca < 0 And Me.Controls("LancarPara").Text = "" Then
            If MsgBox("Confirma baixa com ganho financeiro?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Pagar") = MsgBoxResult.No Then
                Me.Controls("ValorRecebido").Focus()
                Return False
            End If
        ElseIf Diferenca > 0 And Me.Controls("LancarPara").Text = "" Then
            If MsgBox("Confirma baixa com perda financeira?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Pagar") = MsgBoxResult.No Then
                Me.Controls("ValorRecebido").Focus()
                Return False
            End If
        Else
            If MsgBox("Confirma a baixa?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Pagadoria") = MsgBoxResult.No Then
                Me.Controls("ValorRecebido").Focus()
                Return False
            End If
        End If

        ' Disables the button against a second click and negates Valor and Tarifa for the owner
        ' method; each failure path below restores both signs and re-enables it. Example:
        ' ValorRecebido "50,00" makes Valor "-50,00".
        CType(sender, Control).Enabled = False
        Me.Controls("Valor").Text = "-" & Me.Controls("ValorRecebido").Text

        Dim Tarifa As Decimal = Decimal.Zero
        Dim Diff As Decimal = Decimal.Zero

        If Me.Controls("Tarifa").Text <> "" Then
            Me.Controls("Tarifa").Text = "-" & Me.Controls("Tarifa").Text
        End If

        Decimal.TryParse(Me.Controls("Tarifa").Text, Tarifa)
        Decimal.TryParse(Me.Controls("Diferenca").Text, Diff)

        Dim Nome As String
        Dim nTitulo As Decimal = Me.Controls("Titulos").Text

        ' A "pagar" owner always uses BaixarTitulos; others first set Vencimento to RecebidoEm,
        ' then choose BaixarUTitulo for exactly one title and BaixarNTitulos otherwise. Converting
        ' Titulos to Decimal throws on non-numeric text.
        If Me.Owner.Name.ToString.ToLower = "pagar" Then
            Nome = "BaixarTitulos"
        Else
            If nTitulo = 1 Then
                Me.Controls("Vencimento").Text = Me.Controls("RecebidoEm").Text      'Fix Vencimento quando = RecebidoEm
                Nome = "BaixarUTitulo"
            Else
                Me.Controls("Vencimento").Text = Me.Controls("RecebidoEm").Text      'Fix Vencimento quando = RecebidoEm
                Nome = "BaixarNTitulos"
            End If
        End If


        ' Without a database connection the sign changes are undone and the button re-enabled
        ' before returning False.
        If Not DBSQL.Funcs.CheckConnect Then
            Me.Controls("Valor").Text = Me.Controls("ValorRecebido").Text
            If Me.Controls("Tarifa").Text <> "" Then
                Me.Controls("Tarifa").Text = Me.Controls("Tarifa").Text.TrimStart("-"c)
            End If
            CType(sender, Control).Enabled = True
            Return False
        End If

        ' Same reflection contract as at load: a non-public instance method on the owner taking
        ' this form and returning Boolean.
        Dim MI = Me.Owner.GetType.GetMethod(Nome, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim callmeth As Func(Of Form, Boolean) = CType([Delegate].CreateDelegate(GetType(Func(Of Form, Boolean)), Me.Owner, MI), Func(Of Form, Boolean))
        Dim bOk As Boolean = callmeth(Me)

        ' On success the form closes; on failure the values are restored so the user can correct
        ' and retry.
        If bOk Then
            Me.Text = bOk
            Me.Close()
        Else
            Me.Controls("Valor").Text = Me.Controls("ValorRecebido").Text
            If Me.Controls("Tarifa").Text <> "" Then
                Me.Controls("Tarifa").Text = Me.Controls("Tarifa").Text.TrimStart("-"c)
            End If
            CType(sender, Control).Enabled = True
        End If

        Return True

    End Function
    ''' <summary>
    ''' Passes the TextBoxes to XETag.ControlsEntry with nullvalue "0" and reports the first
    ''' returned control whose text is empty, titling the message with its caption and moving focus
    ''' to it. True means something is missing.
    ''' </summary>
    Private Function ExistNullValue() As Boolean

        Dim RetVal As Boolean = False

        Dim lstNull = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[")
        Dim c As Control = lstNull.Where(
                Function(X)
                    Return X.Text = ""
                End Function).FirstOrDefault

        RetVal = (c IsNot Nothing)

        If RetVal Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(c), MessageBoxButtons.OK, MessageBoxIcon.None)
            AGEControls.SetFocusFound(c)
        End If

        Return RetVal

    End Function
    ''' <summary>
    ''' Opens a browse dialog styled by the XML in GridStyle's tag; afterwards the choice attribute
    ''' of the Browse element in sender's tag decides the result, "true" meaning a row was chosen.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean

        Dim tagStyle As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        Dim obj As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        obj.ShowBrowse(sender, tagStyle, Nothing)
        obj.Dispose()
        Dim xE As New XElement(XElement.Parse(sender.Tag.ToString))

        Return xE.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Detaches the shared validation handlers from a focused TextBox so closing the form does not
    ''' run them; returns that control, or Nothing when focus is absent or on another type.
    ''' </summary>
    Private Function CheckExitForm() As Control

        Dim Retorno As Control = Nothing

        If Me.ActiveControl Is Nothing Then
            Return Retorno
        ElseIf Me.ActiveControl.GetType Is GetType(TextBox) Then

            RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
            RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated

            Retorno = Me.ActiveControl
        Else

        End If


        Return Retorno
    End Function
    ''' <summary>
    ''' Any error while detaching handlers is ignored so the form closes regardless.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean

        Try
            Me.CheckExitForm()
        Catch
        End Try

        Me.Close()

        Return True
    End Function
    ''' <summary>
    ''' Reads the OperacaoTP of the 'retirada' bank operation into its control; no row shows an
    ''' error and makes Load close the form. ExecuteReader requires the shared connection to be
    ''' open.
    ''' </summary>
    Private Function SetComps() As Boolean

        Dim bOk As Boolean = True

        Using cmd As New SqlCommand("select top 1 OperacaoTP from operacaobancaria where operacao='retirada'",
                                    ETL.Global.SQLConnect)
            Using DR As SqlDataReader = cmd.ExecuteReader()
                bOk = DR.HasRows()
                While DR.Read
                    Me.Controls("OperacaoTP").Text = DR(0)
                End While
            End Using
        End Using

        If Not bOk Then
            MessageBox.Show("Não encontrada Operação 'Retirada'.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If


        Return bOk

    End Function


    ''' <summary>
    ''' Passes the form name to DelFormquery on every close, including the early closes in Load.
    ''' </summary>
    Private Sub CPBaixa_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
    End Sub

#End Region
End Class
