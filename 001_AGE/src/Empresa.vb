' Maintains one company record in the PVenda table: it checks the user's access, validates the
' entries, and inserts or updates the row inside a transaction. Lookup callbacks (the Pos* and
' Esc* methods) fill controls from query results and clear dependent address fields, while
' PosPVendaNr loads an existing record and checks the Found box. UPDateForm runs VDDataEntry and
' then calls InsertForm or EditForm depending on Found. Both save paths encode the three password
' fields through CodCoringas before building SQL parameters, then put the typed text back. The
' methods share the Noticia error provider, the pathcert file path read by ParamCertificado and
' EditForm, and the clsAcesso permission flags that gate saving and deleting.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports OForm

Public Class Empresa
    ''' <summary>
    ''' Holds a per-control error message. ExistNoticia scans it before a save, so any message still
    ''' set here blocks UPDateForm.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' Filled by FormAcessos together with clsAcesso. The Ler, Gravar and Excluir flags on
    ''' clsAcesso decide whether the form opens and whether F5 and F7 act.
    ''' </summary>
    Private drAcesso As DataRow
    Private clsAcesso As AGEClass.Acessocls
    ''' <summary>
    ''' Path of the .pfx file chosen in UpCert. An empty value means no new certificate file will be
    ''' uploaded. It is reset by CancelInput and ShowCertificado, and cleared again when the
    ''' certificate fails to open.
    ''' </summary>
    Private pathcert As String = ""
    ''' <summary>
    ''' Bound in Load to the three password text boxes so their input can be masked.
    ''' </summary>
    Private PWDEmailDFe As TextBox
    Private PWDEmail As TextBox
    Private NFePIN As TextBox
#Region "Ini"
    ''' <summary>
    ''' Adds an extended window style bit to the creation parameters the form receives from its base
    ''' class.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' The cases are tested in order and the first match wins. Shift+Enter matches first and does
    ''' nothing, so it falls through to the base handler. Tab and Shift+Tab are handled by Funcs
    ''' only when the focused control is a plain TextBox; any other control also reaches the base
    ''' handler.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            Case keyData = (Keys.Shift Or Keys.Enter)
            Case keyData = (Keys.Tab)
                Dim tb = Control.FromHandle(msg.HWnd)
                If tb.GetType = GetType(TextBox) Then Return Funcs.TextTabEnter(tb)
            Case keyData = (Keys.Shift Or Keys.Tab)
                Dim tb = Control.FromHandle(msg.HWnd)
                If tb.GetType = GetType(TextBox) Then Return Funcs.TextShiftTab(tb)
            ' Function keys have consecutive Keys values, so this range covers F1 to F11. Every
            ' key in it is consumed, even the ones TeclasAcao ignores. Alt+F4 carries the Alt
            ' modifier bit, which makes keyData larger than F11, so it skips this case and reaches
            ' the next one.
            Case (keyData >= (Keys.F1) And keyData <= (Keys.F11))
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(CType(Controls("MeClose"), Galdenix.Button))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' F3 discards the input, F5 saves only when Gravar is 1, and F7 deletes only when Excluir is
    ''' 1. F11 acts only while a debugger is attached. F4, F6 and any key without a case do nothing.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput()
            Case Keys.F7
                If clsAcesso.Excluir = 1 Then DeleteForm()
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then UPDateForm()
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim FormProgram As New ETL.Programador
                    FormProgram.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
            Case Keys.F4

            Case Keys.F6
        End Select
    End Sub
    ''' <summary>
    ''' Each time the form is activated, it writes its window handle into the main window's DDE
    ''' control. It also enables the shared menu buttons from the permission flags; the last
    ''' argument is the sum Gravar + Excluir.
    ''' </summary>
    Private Sub Empresa_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, clsAcesso.Gravar + clsAcesso.Excluir)
        AUTIOSQL.CurDecimal(1)
    End Sub
    ''' <summary>
    ''' Releases state in this order: the form's query entry, the clipboard, the access object, and
    ''' the menu buttons, which are reset to all zeros. Only then is the form disposed and
    ''' Funcs.ExitForm called.
    ''' </summary>
    Private Sub Empresa_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Funcs.DelFormquery(Name.ToString)
        My.Computer.Clipboard.Clear()
        clsAcesso = Nothing
        BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Dispose()
        Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' Three gates run in order: access rights, then Funcs.XESeletor, then SetComps. The first one
    ''' that fails closes the form and stops the load.
    ''' </summary>
    Private Sub Empresa_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close() : Exit Sub
        End If
        If Not Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then Me.Close() : Exit Sub
        If SetComps() = False Then Me.Close() : Exit Sub

        SetComps()

        ' For each focus attribute, the control name stored in a control's tag is replaced by that
        ' control's window handle. FocusControl can then resolve the target with
        ' Control.FromHandle instead of searching by name.
        For Each attr In {"focusfound", "tabfocus", "shiftfocus"}
            Dim GetCtrls = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Button", "Check"}, attr, {""}, "<>")
            For Each ctl In GetCtrls
                Dim lkfind = Controls.Find(XETag.Attribute(ctl, attr), True).FirstOrDefault
                XETag.SetAttribute(ctl, attr, lkfind.Handle)
            Next
            GetCtrls = Enumerable.Empty(Of Control)
            ' These lookups sit inside the attribute loop, so they run once per pass. Setting the
            ' same mask character again leaves the result unchanged.
            PWDEmailDFe = Controls.Find("PWDEmailDFe", True).FirstOrDefault
            PWDEmailDFe.PasswordChar = "*"
            PWDEmail = Controls.Find("PWDEmail", True).FirstOrDefault
            PWDEmail.PasswordChar = "*"
            NFePIN = Controls.Find("NFePIN", True).FirstOrDefault
            NFePIN.PasswordChar = "*"
        Next
        SelectBorderButton()
    End Sub
    ''' <summary>
    ''' Only the EComercial button inside dkEndereco is listed. The first colour in its
    ''' comma-separated changeborder attribute, in HTML notation, marks it as the selected address
    ''' tab when the form opens.
    ''' </summary>
    Private Sub SelectBorderButton()
        Dim ltBt As New List(Of Galdenix.Button)
        ltBt.Add(Controls("dkEndereco").Controls("EComercial"))
        For Each Btn As Galdenix.Button In ltBt
            Dim sc = XETag.Attribute(Btn, "changeborder").Split(",")
            Btn.BorderColor = ColorTranslator.FromHtml(sc(0))
            Btn.Invalidate()
        Next
    End Sub
    ''' <summary>
    ''' Succeeds only when an access row is returned and the Ler flag is above zero.
    ''' UserApl.GetAcesso also fills clsAcesso, which is passed in as an argument.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim uac As New QSQL.UserApl
        drAcesso = uac.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    ''' <summary>
    ''' The grid layout comes from the XML in the GridStyle label's Tag. After the browse dialog
    ''' closes, the sender's own Tag XML is parsed again, and the result is True only when its
    ''' Browse element's choice attribute equals "true".
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim XEBrw As XElement = XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag)
        Dim GrdBrw As ETL.ETLBrowse = New ETL.ETLBrowse With {.ShowInTaskbar = False}
        GrdBrw.ShowBrowse(sender, XEBrw, Nothing)
        GrdBrw.Dispose()
        Dim xE As XElement = XElement.Parse(sender.Tag.ToString)
        Return xE.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Works like ShowBrowse but passes a ready DataTable as the rows to browse. ShowCertificado
    ''' uses it to list installed certificates.
    ''' </summary>
    Private Function DTShowBrowse(sender As Control, dt As DataTable) As Boolean
        Dim XEBrw As XElement = XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag)
        Dim GrdBrw As ETL.ETLBrowse = New ETL.ETLBrowse With {.ShowInTaskbar = False}
        GrdBrw.ShowBrowse(sender, XEBrw, dt)
        GrdBrw.Dispose()
        Dim xE As XElement = XElement.Parse(sender.Tag.ToString)
        Return xE.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Finds the first empty TextBox that XETag.ControlsEntry selects on the nullvalue attribute
    ''' with {"0"} and "[". It searches the form's top-level boxes first, then the dkComercial
    ''' panel, then the dkLogistica panel inside dkEndereco, and stops at the first empty box.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim ExistNV As Boolean = False
        Dim GetCtrl = XETag.ControlsEntry(Me.Controls.OfType(Of TextBox),
                                    New List(Of Control), {"TextBox"}, "nullvalue",
                                    {"0"}, "[").Where(Function(X As Control) X.Text = "").FirstOrDefault
        ExistNV = GetCtrl IsNot Nothing
        If Not ExistNV Then
            For Each box In {"dkComercial", "dkLogistica"}
                GetCtrl = XETag.ControlsEntry(Me.Controls("dkEndereco").Controls(box).Controls.OfType(Of TextBox),
                                        New List(Of Control), {"TextBox"}, "nullvalue",
                                        {"0"}, "[").Where(Function(X As Control) X.Text = "").FirstOrDefault
                ExistNV = GetCtrl IsNot Nothing
                If ExistNV Then Exit For
            Next
        End If
        If ExistNV Then
            ' When the empty box sits in a Panel, the panel's Text is put before the field
            ' caption. This tells apart fields with the same caption in the commercial and
            ' logistics address panels.
            If GetCtrl.Parent.GetType Is GetType(Panel) Then
                MessageBox.Show("Necessário informar.", GetCtrl.Parent.Text & " " & XETag.Caption(GetCtrl), MessageBoxButtons.OK, MessageBoxIcon.None)
            Else
                MessageBox.Show("Necessário informar.", XETag.Caption(GetCtrl), MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
            FocusControl(GetCtrl)
        End If
        Return ExistNV
    End Function
    ''' <summary>
    ''' A visible, enabled control gets the focus directly. Otherwise the handle stored in its
    ''' focusfound attribute, set in Load or by PosCEPC and PosCEPE, is focused if that control is
    ''' usable. An empty attribute leaves the focus where it is.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Select Case True
            Case sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim nxAttr As String = XETag.Attribute(sender, "focusfound")
                If nxAttr = "" Then Exit Sub
                Dim nxCtrl As Control = Control.FromHandle(nxAttr)
                If nxCtrl.Visible And nxCtrl.Enabled Then nxCtrl.Focus()
        End Select
    End Sub
    ''' <summary>
    ''' Picks the first TextBox or Label that has an error message in Noticia. When showmsg is False
    ''' the message is not shown, but the result still reports that an error exists. Only a TextBox
    ''' receives the focus, because a Label cannot take input.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim GetErro = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control),
                                     {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X As Control) Noticia.GetError(X) <> "").FirstOrDefault
        Dim existerro As Boolean = GetErro IsNot Nothing
        If existerro And showmsg Then
            MessageBox.Show(Noticia.GetError(GetErro), XETag.Caption(GetErro), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf GetErro Is TextBox Then FocusControl(GetErro)

        End If
        Return existerro
    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' ",3,2" is appended as the default, and a leading comma is trimmed. An empty attribute
        ' gives "3,2", which means alignment 3 (ErrorIconAlignment.MiddleRight) and padding 2. An
        ' attribute of "1,5" gives "1,5,3,2", and only the first two values, 1 and 5, are used.
        Dim xA As String = XETag.Attribute(sender, "error") & ",3,2"
        Dim mA = xA.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(mA(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(mA(1)))
        Noticia.SetError(sender, msg)
    End Sub
    ''' <summary>
    ''' Returns True after clearing only this control's message; every other control keeps its
    ''' error.
    ''' </summary>
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
#End Region
#Region "Anexos"
    ''' <summary>
    ''' Attachments need a selected company number. The Anexos form is shown modally and disposed
    ''' afterwards, and the focus then returns to the company number box.
    ''' </summary>
    Private Sub ShowAnexos()
        If Controls("PvendaNr").Text <> "" Then
            Anexos.ShowDialog(Me)
            Anexos.Dispose()
            Controls("PvendaNr").Focus()
        Else
            MessageBox.Show("Necessário informar uma empresa anexar arquivos.", "Anexo", MessageBoxButtons.OK)
            ActiveControl.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Copies the Browse and Get elements from the ResponseAnexo tag XML into the Tag of the
    ''' attachment form's Form control. It then sets the key fields, with the company number
    ''' formatted as N2 using a "." separator.
    ''' </summary>
    Private Sub RequestAnexo()
        Anexos.Controls("lbCaption").Text = "Empresa : " & Controls("PVendaNr").Text
        Dim rsp = XElement.Parse(Controls("ResponseAnexo").Tag.ToString)
        Dim frm = XElement.Parse(Anexos.Controls("Form").Tag.ToString)
        frm.Add({New XElement(rsp.Element("Browse")),
                 New XElement(rsp.Element("Get"))})
        Anexos.Controls("Form").Tag = frm.ToString
        Anexos.Controls("Form").Text = Me.Name
        Anexos.Controls("ChaveSerie").Text = "0"
        Anexos.Controls("ChaveNr").Text = FragsComps.KeyBoard.FormataDados(Me.Controls("PVendaNr").Text, "N2", "Decimal", ".")
    End Sub
#End Region
#Region "Eventos Controles"
    ''' <summary>
    ''' Switches the visible address section. It shows the panel named in the sender's notify
    ''' attribute and gives the buttons that share its relation the unselected colour (second entry
    ''' of changeborder). It hides every panel whose relation contains a name from bovisible, and
    ''' finally gives the sender the selected colour (first entry). Setting the sender's colour last
    ''' means it wins even if the sender is one of the related buttons.
    ''' </summary>
    Private Function ShowEndereco(sender As Galdenix.Button) As Boolean
        Dim nSen = XETag.Attribute(sender, "changeborder").Split(",")
        Dim pn = CType(sender.Parent, Panel)
        pn.Controls(XETag.Attribute(sender, "notify")).Visible = True
        Dim bos = OForm.Controls.SelectCtrls(pn.Controls.OfType(Of Galdenix.Button), "relation", False, {XETag.Attribute(sender, "relation")})
        Dim nFnd As Galdenix.Button
        For Each nFnd In bos
            nFnd.BorderColor = ColorTranslator.FromHtml(nSen(1))
            nFnd.Invalidate()
        Next
        Dim bvs = XETag.Attribute(sender, "bovisible").Split(",")
        For Each bvsp In bvs
            Dim xAttr = bvsp
            Dim bvp = pn.Controls.OfType(Of Panel).Where(Function(B As Panel) XETag.Attribute(B, "relation").Contains(xAttr)).ToList
            For Each bvpf As Panel In bvp
                bvpf.Visible = False
            Next
            bvp.Clear()
        Next
        sender.BorderColor = ColorTranslator.FromHtml(nSen(0))
        sender.Invalidate()
        Return True
    End Function
    ''' <summary>
    ''' The lbEmailTestDFe button tests the DFe mail settings (origin 0); any other button tests the
    ''' general mail settings (origin 1).
    ''' </summary>
    Private Function EmailTest(sender As Galdenix.Button) As Boolean
        If sender.Name = "lbEmailTestDFe" Then
            SendEmailTest(0)
        Else
            SendEmailTest(1)
        End If
        Return True
    End Function
#End Region
#Region "Limpa campos"
    ''' <summary>
    ''' The tag attribute holds the value last accepted in the field. When it is empty there is
    ''' nothing loaded to discard; otherwise the whole form is reset without moving the focus.
    ''' </summary>
    Private Function ClearEmpresa(sender As Control) As Boolean
        If XETag.Attribute(sender, "tag") = "" Then Return True
        CancelInput(False)
        Return True
    End Function
    ''' <summary>
    ''' Clears every sibling whose relation attribute contains the sender's relation value, then
    ''' clears CEPC as well. The sender is itself a sibling with that value, so it is cleared too.
    ''' </summary>
    Private Function ClearComercial(sender As Control) As Boolean
        Dim CntrSen = XETag.Attribute(sender, "relation")
        Dim srcctrl = sender.Parent.Controls.OfType(Of Control).Where(Function(C As Control) XETag.Attribute(C, "relation").Contains(CntrSen)).ToList
        OForm.Controls.ClearControls(srcctrl)
        sender.Parent.Controls("CEPC").Text = ""
        Return True
    End Function
    ''' <summary>
    ''' Logistics counterpart of ClearComercial; it clears CEPE as well.
    ''' </summary>
    Private Function ClearLogistica(sender As Control) As Boolean
        Dim CntrSen = XETag.Attribute(sender, "relation")
        Dim srcctrl = sender.Parent.Controls.OfType(Of Control).Where(Function(C As Control) XETag.Attribute(C, "relation").Contains(CntrSen)).ToList
        OForm.Controls.ClearControls(srcctrl)
        sender.Parent.Controls("CEPE").Text = ""
        Return True
    End Function
    ''' <summary>
    ''' The focused box's validation handlers are removed before ext.LoadMoment reloads the form, so
    ''' the reset does not validate the half-typed value. The handlers are attached again
    ''' afterwards. When asked to, the focus goes to the last visible, enabled, tab-stop TextBox
    ''' among the form's top-level controls.
    ''' </summary>
    Private Sub CancelInput(Optional focus As Boolean = True)
        Dim txv As Control = CheckExitForm()
        Noticia.Clear()
        ext.LoadMoment(Me, True)
        If Not txv Is Nothing Then RestoreTextValidating(txv)
        pathcert = ""
        If focus Then Me.Controls.OfType(Of TextBox).Where(Function(c) c.Visible And c.Enabled And c.TabStop).LastOrDefault.Focus()
        CType(Controls("lbLogotipo"), Label).BackgroundImage = Nothing
    End Sub
#End Region
#Region "Eventos TextBox"
    '#Area Comercial
    Private Function PosCEPC(sender As TextBox) As Boolean
        ' Chooses where the focus goes after the commercial postcode (CEP) field. With no street
        ' code returned (CodLogc empty), it is the street name box; otherwise it is the number
        ' box. The choice is stored as a handle in focusfound for FocusControl.
        Dim pn As Control = sender.Parent
        Dim Logc = pn.Controls("CodLogc").Text
        XETag.SetAttribute(sender, "focusfound", IIf(Logc = "", pn.Controls("LogradouroC").Handle.ToString, pn.Controls("Numeroc").Handle.ToString))
        pn = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Same choice for the logistics postcode, using CodLoge, Logradouroe and Numeroe.
    ''' </summary>
    Private Function PosCEPE(sender As TextBox) As Boolean
        Dim pn As Control = sender.Parent
        Dim Loge = pn.Controls("CodLoge").Text
        XETag.SetAttribute(sender, "focusfound", IIf(Loge = "", pn.Controls("Logradouroe").Handle.ToString, pn.Controls("Numeroe").Handle.ToString))
        pn = Nothing
        Return True
    End Function

    ''' <summary>
    ''' The commercial address fields form a cascade: country, then state (UF), then municipality,
    ''' then street, then address. Escaping or choosing a value at one level clears every field from
    ''' the next level down, so a municipality can never stay paired with a different state.
    ''' </summary>
    Private Function EscPaisC(sender As Control) As Boolean
        ClearComercial(sender.Parent.Controls("UFC"))
        Return True
    End Function
    ''' <summary>
    ''' Takes the first column of the first lookup row; the table is expected to hold at least one
    ''' row.
    ''' </summary>
    Private Function PosPaisC(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(0)
        ClearComercial(sender.Parent.Controls("UFC"))
        Return True
    End Function
    Private Function EscUFC(sender As Control) As Boolean
        ClearComercial(sender.Parent.Controls("Municipioc"))
        Return True
    End Function
    Private Function PosUFC(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(0)
        ClearComercial(sender.Parent.Controls("Municipioc"))
        Return True
    End Function
    Private Function EscMunicipioC(sender As Control) As Boolean
        ClearComercial(sender.Parent.Controls("Logradouroc"))
        Return True
    End Function
    ''' <summary>
    ''' The municipality name is read from the column named like the box itself, and its number
    ''' comes from MunicipioNrc. Both are set before the dependent street fields are cleared.
    ''' </summary>
    Private Function PosMunicipioC(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(sender.Name)
        sender.Parent.Controls("MunicipioNrc").Text = dt.Rows(0)("MunicipioNrc")
        ClearComercial(sender.Parent.Controls("Logradouroc"))
        Return True
    End Function
    Private Function EscLogradouroC(sender As Control) As Boolean
        ClearComercial(sender.Parent.Controls("Enderecoc"))
        Return True
    End Function
    Private Function PosLogradouroc(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(0)
        ClearComercial(sender.Parent.Controls("Enderecoc"))
        Return True
    End Function

    '#Area Logística
    Private Function EscPaise(sender As Control) As Boolean
        ' Logistics cascade, mirroring the commercial one through ClearLogistica.
        ClearLogistica(sender.Parent.Controls("UFE"))
        Return True
    End Function
    Private Function PosPaisE(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(0)
        ClearLogistica(sender.Parent.Controls("UFE"))
        Return True
    End Function
    Private Function EscUFE(sender As Control) As Boolean
        ClearLogistica(sender.Parent.Controls("Municipioe"))
        Return True
    End Function
    Private Function PosUFE(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(0)
        ClearLogistica(sender.Parent.Controls("Municipioe"))
        Return True
    End Function
    Private Function EscMunicipioe(sender As Control) As Boolean
        ClearLogistica(sender.Parent.Controls("Logradouroe"))
        Return True
    End Function
    Private Function PosMunicipioe(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(sender.Name)
        sender.Parent.Controls("MunicipioNre").Text = dt.Rows(0)("MunicipioNre")
        ClearLogistica(sender.Parent.Controls("Logradouroe"))
        Return True
    End Function
    Private Function EscLogradouroe(sender As Control) As Boolean
        ClearLogistica(sender.Parent.Controls("Enderecoe"))
        Return True
    End Function
    Private Function PosLogradouroe(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(0)
        ClearLogistica(sender.Parent.Controls("Enderecoe"))
        Return True
    End Function

    ''' <summary>
    ''' A checked box sets IERG's nullvalue to 0, the value ExistNullValue filters on, so an empty
    ''' IERG then blocks the save. An unchecked box sets it to 1.
    ''' </summary>
    Private Function PosContribuinte(sender As Galdenix.Check) As Boolean
        XETag.SetAttribute(Controls("IERG"), "nullvalue", IIf(sender.Checked = True, 0, 1))
        Return True
    End Function
    ''' <summary>
    ''' Runs only when every logistics text box is empty. It then copies each commercial control's
    ''' text into the logistics control of the matching name. Trailing C or c characters are trimmed
    ''' and E is appended: "CEPC" becomes "CEPE", and "Numeroc" becomes "NumeroE", which the name
    ''' lookup matches to Numeroe without regard to case. The While loop runs at most one pass.
    ''' </summary>
    Private Sub VDELogistica()
        Dim Pe = CType(Controls("dkEndereco").Controls("dkLogistica"), Panel)
        Dim vd = Pe.Controls.OfType(Of TextBox).All(Function(X As TextBox) X.Text = "")
        While vd
            Dim Pc = CType(Controls("dkEndereco").Controls("dkComercial"), Panel)
            For Each Endc As Control In Pc.Controls
                Pe.Controls(Endc.Name.TrimEnd("C", "c") & "E").Text = Endc.Text
            Next
            Exit Sub
        End While
    End Sub
    ''' <summary>
    ''' When LocalNr still equals LocalNrD, no new place was chosen and the related fields are
    ''' cleared. The result tells the caller whether the choice changed.
    ''' </summary>
    Private Function PosLocal(sender As Control) As Boolean
        Dim SelNew As Boolean = Controls("LocalNr").Text <> Controls("LocalNrD").Text
        If Not SelNew Then ClearRelation(sender)
        Return SelNew
    End Function
#End Region
#Region "Controles"
    ''' <summary>
    ''' Sets up the balloon tooltips, stretches the logo to fit its label, and stamps the user and
    ''' date fields. It returns True on every path.
    ''' </summary>
    Private Function SetComps() As Boolean
        TTipForm = New ToolTip With {.AutoPopDelay = 5000, .InitialDelay = 1000, .ReshowDelay = 500,
                .ShowAlways = True, .IsBalloon = True}
        TTipForm.SetToolTip(Controls("lbEmailTestDFe"), "Enviar e-mail de teste.")
        TTipForm.SetToolTip(Controls("lbEmailTest"), "Enviar e-mail de teste.")
        TTipForm.SetToolTip(Controls("lbUpLogotipo"), "Carregar imagem logotipo.")
        CType(Controls("lbLogotipo"), Label).BackgroundImageLayout = ImageLayout.Stretch
        SetUSer()

        Return True
    End Function
    ''' <summary>
    ''' Changing the certificate type discards the certificate name and its PIN, which belonged to
    ''' the previous type.
    ''' </summary>
    Private Function EscTipoCertificado(sender As TextBox) As Boolean
        Controls("NFeCertificado").Text = ""
        Controls("NFePIN").Text = ""
        Return True
    End Function
    ''' <summary>
    ''' Type "0" means a .pfx file picked by the user, handled by UpCert. Any other type browses the
    ''' certificates returned by AGEDocs.ListCertificados in a one-column table named
    ''' NFeCertificado. pathcert is cleared first so that a previous file choice is not uploaded.
    ''' </summary>
    Private Function ShowCertificado(sender As Control) As Boolean
        Dim retorno As Boolean = True
        pathcert = ""
        If Controls("nfeTCertificado").Text = "0" Then
            UpCert(sender)
        Else
            Dim CertList = AGEDocs.ListCertificados
            Dim ltcert As DataTable = New DataTable
            ltcert.Columns.Add("NFeCertificado", GetType(String))
            For Each cert In CertList
                ltcert.Rows.Add(cert.ToString)
            Next
            retorno = DTShowBrowse(sender, ltcert)
        End If
        Return retorno
    End Function
#End Region
#Region "Data Entry Insert Update Delete"
    ''' <summary>
    ''' Only a TextBox is checked. When it passes, its error is cleared; when it fails, the value
    ''' stored in its tag attribute is put back. With no active control, or a control of another
    ''' type, the result is True.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim acvd As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType Is GetType(TextBox)
                acvd = Funcs.VDActiveControl(CType(ActiveControl, TextBox))
                If acvd Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ActiveControl.Text = XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else

        End Select
        Return acvd
    End Function
    ''' <summary>
    ''' A database connection is required before any check runs. IERG is validated with an empty
    ''' table because PosxIERG does not read it.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim dataentry As Boolean = DBSQL.Funcs.CheckConnect()
        If Not dataentry Then Return dataentry
        dataentry = False
        If Controls("IERG").Text <> "" Then
            If Not PosxIERG(CType(Controls("IERG"), TextBox), New DataTable) Then Return False
        End If
        ' The commercial address is copied into an empty logistics address before the
        ' required-field check. An untouched logistics section therefore does not fail
        ' ExistNullValue.
        VDELogistica()
        ' The cases are evaluated in order and stop at the first failure, so only one message is
        ' shown. Only reaching Case Else allows the save.
        Select Case True
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else
                dataentry = True
        End Select
        Return dataentry
    End Function
    ''' <summary>
    ''' Refreshes the user and timestamp fields before validating. Found is checked by PosPVendaNr
    ''' when a record was loaded, so an unchecked box means insert and a checked box means update. A
    ''' non-empty codmsg is logged. Any row count above zero resets the form for the next entry.
    ''' </summary>
    Private Function UPDateForm() As Integer
        Dim uf As (rw As Integer, msg As String, codmsg As String) = (0, "", "")
        SetUSer()
        Select Case True
            Case Not VDDataEntry()
            Case False = CType(Controls("Found"), Galdenix.Check).Checked
                uf = InsertForm()
            Case Else
                uf = EditForm()
        End Select
        If uf.codmsg <> "" Then DGCodes.AGESaveLog("Empresa-UPDateForm", uf.msg, uf.codmsg)

        If uf.msg <> "" Then MessageBox.Show(uf.msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If uf.rw > 0 Then CancelInput()
        Return uf.rw
    End Function
    ''' <summary>
    ''' For each of the three password boxes, it resets Mula.var and writes this form's handle into
    ''' the owner's CallFunctions control before calling Codpwds, the same handshake PosPVendaNr
    ''' uses for decoding. The boxes then hold the encoded text. The method returns the typed text
    ''' so the caller can restore it once the SQL parameters are built.
    ''' </summary>
    Private Function CodCoringas() As (NFePIN As String,
          PWDEmail As String,
          PWDEmailDFe As String)
        Dim retorno As (NFePIN As String,
        PWDEmail As String,
        PWDEmailDFe As String) = ("", "", "")

        AGEDeclares.Mula.var = ""
        Owner.Controls("CallFunctions").Text = Me.Handle
        retorno.NFePIN = Controls("NFePIN").Text
        Controls("NFePIN").Text = AUTIOSQL.Codpwds(Controls("NFePIN").Text)

        AGEDeclares.Mula.var = ""
        Owner.Controls("CallFunctions").Text = Me.Handle
        retorno.PWDEmail = Controls("PWDEmail").Text
        Controls("PWDEmail").Text = AUTIOSQL.Codpwds(Controls("PWDEmail").Text)

        AGEDeclares.Mula.var = ""
        Owner.Controls("CallFunctions").Text = Me.Handle
        retorno.PWDEmailDFe = Controls("PWDEmailDFe").Text
        Controls("PWDEmailDFe").Text = AUTIOSQL.Codpwds(Controls("PWDEmailDFe").Text)
        Return retorno
    End Function
    Private Sub ParamCertificado(Pars As List(Of SqlClient.SqlParameter))
        Select Case True
            Case Controls("NFeTCertificado").Text = ""
            Case Controls("NFeTCertificado").Text = "0"
            Case Else
                Pars.Add(New SqlClient.SqlParameter("@CertDigital", SqlTypes.SqlBinary.Null))
                Exit Sub
        End Select
        If pathcert <> "" Then
            Dim acert = System.IO.File.ReadAllBytes(pathcert)
            Pars.Add(New SqlClient.SqlParameter("@CertDigital", acert))
        Else

            Pars.Add(New SqlClient.SqlParameter("@CertDigital", SqlTypes.SqlBinary.Null))
        End If

    End Sub
    ''' <summary>
    ''' Sequence: encode the passwords, collect the insert controls, add the certificate parameters,
    ''' build one parameter per control, restore the passwords, build the SQL batch, and run it in a
    ''' transaction. rw above zero means success, and msg holds the text for the user.
    ''' </summary>
    Private Function InsertForm() As (rw As Integer, msg As String, codmsg As String)
        Dim ins As (rw As Integer, msg As String, codmsg As String) = (0, "", "")
        Dim cds As (NFePIN As String,
        PWDEmail As String,
        PWDEmailDFe As String) = ("", "", "")
        cds = CodCoringas()
        Dim upCtrl = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+", ".u-"})

        Dim upPars As List(Of SqlClient.SqlParameter) = New List(Of SqlClient.SqlParameter)
        ParamCertificado(upPars)
        Select Case True
            Case Controls("NFeTCertificado").Text = "0"
                upPars.Add(New SqlClient.SqlParameter("@NFeCertificado", DBNull.Value))
            Case Else
                upPars.Add(New SqlClient.SqlParameter("@NFeCertificado", Controls("NFeCertificado").Text))
        End Select

        ' Parameters are built while the password boxes still hold encoded text, so the encoded
        ' values are what get stored. The typed text is restored right after.
        DBSQL.Funcs.CtrlsParameters(upCtrl, upPars, False)

        Controls("NFePIN").Text = cds.NFePIN : cds.NFePIN = ""
        Controls("PWDEmail").Text = cds.PWDEmail : cds.PWDEmail = ""
        Controls("PWDEmailDFe").Text = cds.PWDEmailDFe : cds.PWDEmailDFe = ""

        ' Each selected control adds its alias column and an @Name parameter. With controls A and
        ' B whose aliases are X and Y, the result is "Insert Into
        ' PVenda(NFeCertificado,CertDigital,X,Y" and ")
        ' Values(@NFeCertificado,@CertDigital,@A,@B)". The leading ")" of values closes the column
        ' list.
        Dim insert As String = "Insert Into PVenda(NFeCertificado,CertDigital,"
        Dim values = ") Values(@NFeCertificado,@CertDigital,"
        For Each ctrl In upCtrl
            insert &= XETag.AliasIns(ctrl) & ","
            values &= "@" & ctrl.Name & ","
        Next

        insert = insert.TrimEnd(",") : values = values.TrimEnd(",") & ")"

        upCtrl = Enumerable.Empty(Of Control)
        Dim sbInsert = New StringBuilder(1024)
        With sbInsert
            .AppendLine("Declare @ret as Decimal;")
            ' The batch first looks for another company with the same CNPJCPF and IERG joined
            ' together. With none found, it inserts the row and returns SCOPE_IDENTITY as a
            ' number; otherwise it returns a text naming the company that already owns them. The
            ' type of the scalar therefore tells the two outcomes apart.
            .AppendLine("Select @ret=PVendaNr From PVenda Where Concat(CNPJCPF,IERG)=Concat(@CNPJCPF,@IERG);")
            .AppendLine($"if @ret is null begin{Chr(13)}{insert}{values}{Chr(13)}SELECT SCOPE_IDENTITY() result end")
            .AppendLine("else Select Concat('CNPJ/CPF e IE/RG pertence a Empresa nº ',@ret) result")
        End With
        ' Both statements use one transaction on the shared connection, so the company row and its
        ' user link are saved together or not at all.
        Using TrAdd As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Try
                Dim cpCMd As New SqlClient.SqlCommand With
                        {.CommandText = sbInsert.ToString,
                        .Connection = ETL.Global.SQLConnect,
                        .Transaction = TrAdd
                        }
                Using cmd = cpCMd
                    cmd.Parameters.AddRange(upPars.ToArray)
                    Dim exsc As Object = cmd.ExecuteScalar
                    Select Case True
                        ' A numeric scalar is the new company number. The same command is reused
                        ' in the same transaction to link the current user, whose number comes
                        ' from the @UserCad parameter that SetUSer filled from keyUserNr. A zero
                        ' count in either step throws and rolls back both.
                        Case IsNumeric(exsc)
                            ins.rw = Convert.ToInt32(CDec(exsc))
                            If ins.rw = 0 Then Throw New AGEClass.DataException(exsc.ToString)
                            cmd.CommandText = $"Insert Into UsuarioPVenda (UsuarioNr,PVendaNr,UserCad,Cadastrado) Values(@UserCad,{exsc},@UserCad,@Cadastrado)"
                            ins.rw = cmd.ExecuteNonQuery
                            If ins.rw = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Tabela de Empresa Usuário")
                            ins.msg = $"Empresa inserida com o nº {exsc}"
                        Case Else
                            Throw New AGEClass.DataException(exsc.ToString)
                    End Select
                    ' Clearing the list detaches the parameters from this command before it is
                    ' disposed.
                    cmd.Parameters.Clear()
                End Using
                TrAdd.Commit()
            Catch ex As AGEClass.DataException
                TrAdd.Rollback()
                ins.rw = 0
                ins.msg = ex.Message
            Catch ex As Exception
                TrAdd.Rollback()
                ins.rw = 0
                ins.msg = "Não foi possível inserir empresa."
                ins.codmsg = "InsertForm-" & ex.Message
            End Try
        End Using
        Return ins
    End Function
    Private Function EditForm() As (rw As Integer, msg As String, codmsg As String)
        Dim ed As (rw As Integer, msg As String, codmsg As String) = (0, "", "")
        Dim edpars As List(Of SqlClient.SqlParameter) = New List(Of SqlClient.SqlParameter)
        edpars.Add(New SqlClient.SqlParameter("@PVendaNr", CDec(Controls("PVendaNr").Text)))

        Dim cds As (NFePIN As String,
            PWDEmail As String,
            PWDEmailDFe As String) = ("", "", "")

        cds = CodCoringas()
        Dim ups1 = "UPDate PVenda Set NFeCertificado=@NFeCertificado,"

        Dim ups3 = " Where PVendaNr=@PVendaNr"

        Dim upCtrl = Enumerable.Empty(Of Control)
        Dim upPars As List(Of SqlClient.SqlParameter) = New List(Of SqlClient.SqlParameter)
        ParamCertificado(upPars)
        Dim ups2 As List(Of String)
        ' With type "0", CertDigital is written only when a new file was chosen, so the stored
        ' certificate is kept otherwise. With any other type the column is always written, and
        ' ParamCertificado supplied null for it.
        Select Case True
            Case Controls("NFeTCertificado").Text = "0"
                If pathcert <> "" Then
                    ups1 &= "CertDigital=@CertDigital,"
                End If
                upPars.Add(New SqlClient.SqlParameter("@NFeCertificado", DBNull.Value))
            Case Else
                upPars.Add(New SqlClient.SqlParameter("@NFeCertificado", Controls("NFeCertificado").Text))
                ups1 &= "CertDigital=@CertDigital,"
        End Select


        ' The update uses its own selector set, different from the insert, so the two statements
        ' can write different columns.
        upCtrl = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", ".u+"})
        DBSQL.Funcs.CtrlsParameters(upCtrl, upPars, False)

        Controls("NFePIN").Text = cds.NFePIN : cds.NFePIN = ""
        Controls("PWDEmail").Text = cds.PWDEmail : cds.PWDEmail = ""
        Controls("PWDEmailDFe").Text = cds.PWDEmailDFe : cds.PWDEmailDFe = ""

        ' Each control becomes "alias=@Name". These are joined with commas after the fixed
        ' certificate assignments, which already end in a comma.
        ups2 = upCtrl.Select(Function(X As Control) $"{XETag.AliasIns(X)}=@{X.Name}").ToList
        ups1 &= String.Join(",", ups2)
        upCtrl = Enumerable.Empty(Of Control)
        ' Returns @@ROWCOUNT when no other company shares the same CNPJCPF and IERG; otherwise it
        ' returns the text naming the owner.
        Dim EdtSQL = $"Declare @ret as Decimal;{Chr(13)} Select @ret=PVendaNr From PVenda Where Concat(CNPJCPF,IERG)=Concat(@CNPJCPF,@IERG) and Not PVendaNr=@PVendaNr
{Chr(13)} if @ret Is null begin {Chr(13)}{ups1}{ups3}{Chr(13)} Select @@ROWCOUNT ret end else Select Concat('CNPJ/CPF e IE/RG pertence a Empresa nº ',@ret) ret"
        Using sxt = ETL.Global.SQLConnect.BeginTransaction
            Try
                Dim rCmd As New SqlClient.SqlCommand With
                        {.CommandText = EdtSQL,
                         .Connection = ETL.Global.SQLConnect,
                         .Transaction = sxt
                        }
                Using sCmd = rCmd
                    sCmd.Parameters.AddRange((upPars.Concat(edpars)).ToArray)
                    Dim idedt = sCmd.ExecuteScalar
                    Select Case True
                        ' A number is the count of rows updated; zero leaves rw at 0, so the
                        ' Finally block rolls back. A text result becomes the user message and
                        ' also rolls back.
                        Case IsNumeric(idedt)
                            ed.rw = idedt
                        Case Else
                            ed.msg = idedt.ToString
                    End Select
                End Using
            Catch ex As Exception
                ed.rw = 0
                ed.codmsg = "EditForm-" & ex.Message
                ed.msg = "Não foi possível Editar Empresa."
            Finally
                ' Commit or rollback can itself fail when the connection is lost, so it has its
                ' own handler that reports a lost database connection.
                Try
                    Select Case ed.rw
                        Case Is > 0
                            sxt.Commit()
                        Case Else
                            sxt.Rollback()
                    End Select
                Catch ex As Exception
                    ed.rw = 0
                    ed.codmsg = "EditForm-" & ex.Message
                    ed.msg = $"Não foi possível editar Empresa.{Chr(13)}Perda de conexão com Banco de Dados."
                End Try
            End Try
        End Using

        Return ed
    End Function
    ''' <summary>
    ''' Puts the chosen grid row's company number in PVendaNr and reads that record with
    ''' Funcs.ReadTable.
    ''' </summary>
    Private Function EscApelido(sender As TextBox, dgr As DataGridViewRow) As Boolean
        Controls("PVendaNr").Text = dgr.Cells("PVendaNr").FormattedValue
        Funcs.ReadTable(Controls("PVendaNr"))
        Return True
    End Function
    ''' <summary>
    ''' Copies the first row into the controls, then decodes each non-empty password box with the
    ''' same handshake as CodCoringas. The PIN is decoded before the stored certificate is opened,
    ''' because it is the certificate's password. Finally Found is checked so that the next save
    ''' updates this record.
    ''' </summary>
    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        Dim result As Boolean = True
        Funcs.DRControls(dt.Rows(0), Me)
        If Controls("NFePIN").Text <> "" Then
            AGEDeclares.Mula.var = ""
            Owner.Controls("CallFunctions").Text = Me.Handle
            Controls("NFePIN").Text = AUTIOSQL.DeCodpwds(Controls("NFePIN").Text)
        End If
        If Controls("PWDEmail").Text <> "" Then
            AGEDeclares.Mula.var = ""
            Owner.Controls("CallFunctions").Text = Me.Handle
            Controls("PWDEmail").Text = AUTIOSQL.DeCodpwds(Controls("PWDEmail").Text)
        End If
        If Controls("PWDEmailDFe").Text <> "" Then
            AGEDeclares.Mula.var = ""
            Owner.Controls("CallFunctions").Text = Me.Handle
            Controls("PWDEmailDFe").Text = AUTIOSQL.DeCodpwds(Controls("PWDEmailDFe").Text)
        End If

        ' A DBNull column converts to an empty string, so only a stored image is decoded into the
        ' logo label.
        If dt.Rows(0)("Logotipo").ToString <> "" Then
            Dim Logo As Byte() = dt.Rows(0)("LogoTipo")
            CType(Controls("lbLogotipo"), Label).BackgroundImage = CType(New ImageConverter().ConvertFrom(Logo), System.Drawing.Bitmap)
        End If
        ' The certificate subject is shown in place of the stored file name, using the decoded
        ' PIN.
        If dt.Rows(0)("CertDigital").ToString <> "" Then
            Dim Cert As Byte() = dt.Rows(0)("CertDigital")
            Dim X509 As New X509Certificate2(Cert, Controls("NFePIN").Text)
            If X509 IsNot Nothing Then
                Controls("NFeCertificado").Text = X509.Subject.ToString
            End If
        End If

        CType(Controls("Found"), Galdenix.Check).Checked = True
        Return result
    End Function
    ''' <summary>
    ''' Clears the notices on both document fields, so a duplicate message attached to either one is
    ''' removed.
    ''' </summary>
    Private Function ClearDoc(sender As Control) As Boolean
        Noticia.SetError(Controls("CNPJCPF"), "")
        Noticia.SetError(Controls("IERG"), "")
        Return True
    End Function
    ''' <summary>
    ''' Clears the sibling controls whose relation matches the value in the sender's Tag XML.
    ''' </summary>
    Private Function ClearRelation(sender As TextBox) As Boolean
        Dim xE As XElement = XElement.Parse(sender.Tag.ToString)
        Dim pnlCtrl = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control), "relation", False, {xE.Attribute("relation").Value})
        OForm.Controls.ClearControls(pnlCtrl)
        Return True
    End Function
    ''' <summary>
    ''' A blank value passes. A valid CNPJ triggers a new IERG lookup, which re-checks for
    ''' duplicates, only when IERG and the commercial UF are both filled.
    ''' </summary>
    Private Function PosCNPJCPF(sender As TextBox) As Boolean
        Dim vdok As Boolean = True
        Noticia.SetError(sender, "")
        If sender.Text <> "" Then
            vdok = ODocs.Funcs.IsCnpj(sender.Text)
            If vdok = False Then
                ShowNoticia(sender, "CNPJ " & sender.Text & ", inválido.")
            Else
                If Not Controls("IERG").Text = "" And Not Controls("dkEndereco").Controls("dkComercial").Controls("UFC").Text = "" Then vdok = Funcs.ReadTable(Controls("IERG"))
            End If
        End If
        Return vdok
    End Function
    ''' <summary>
    ''' The table holds the company that already has this CNPJCPF and IERG. The entry is valid only
    ''' when the form is editing that same company: PVendaNr 15 with a returned 15 passes, while an
    ''' empty PVendaNr (a new record) or any other number gets the notice.
    ''' </summary>
    Private Function PosIERG(sender As TextBox, dt As DataTable) As Boolean
        Dim vdok As Boolean = False
        Noticia.SetError(sender, "")
        Select Case True
            Case Controls("PVendaNr").Text = ""
            Case Not CDec(Controls("PVendaNr").Text) = dt.Rows(0)(0)
            Case Else
                vdok = True
        End Select
        If vdok = False Then
            Dim msg = $"CNPJ {Controls("CNPJCPF").Text} e IERG {sender.Text}, pertence a Empresa nº {dt.Rows(0)(0).ToString}"
            ShowNoticia(sender, msg)
        End If
        Return vdok
    End Function
    ''' <summary>
    ''' The state registration (IE) format is checked only for the country "brasil", in any letter
    ''' case, and only when UFC and the value are filled. Any other country passes unchecked.
    ''' </summary>
    Private Function PosxIERG(sender As TextBox, dt As DataTable) As Boolean
        Dim vdok As Boolean = True
        Dim pc = Me.Controls.Find("Paisc", True).FirstOrDefault
        Dim Ui = Me.Controls.Find("UFC", True).FirstOrDefault
        Noticia.SetError(sender, "")
        If pc.Text.ToLower = "brasil" And Ui.Text <> "" And sender.Text <> "" Then
            vdok = ODocs.Funcs.IsIE(Ui.Text, sender.Text)
            If Not vdok Then ShowNoticia(sender, "Inscrição Estadual " & sender.Text & ", inválida.")
        End If


        Return vdok
    End Function
    ''' <summary>
    ''' An empty XPVendaNr means no other company uses this registration. Otherwise it is a conflict
    ''' when the form has no company number or a different one.
    ''' </summary>
    Private Function PosIM(sender As TextBox, dt As DataTable) As Boolean
        Dim vdok As Boolean = True
        Noticia.SetError(sender, "")
        If dt.Rows(0)("XPVendaNr").ToString <> "" AndAlso (Controls("PVendaNr").Text = "" OrElse Not dt.Rows(0)("XPVendaNr") = CInt(Controls("PVendaNr").Text)) Then
            ShowNoticia(sender, $"Inscrição Municipal {sender.Text}, pertence a Empresa nº: {dt.Rows(0)("XPVendaNr").ToString}")
            vdok = False
        End If
        Return vdok
    End Function
    ''' <summary>
    ''' Compares the two numbers as strings, and an empty XPvendaNr is never a conflict.
    ''' </summary>
    Private Function PosZFMALC(sender As TextBox, dt As DataTable) As Boolean
        Dim vdok As Boolean = True
        Noticia.SetError(sender, "")
        If dt.Rows(0)("XPvendaNr").ToString <> Controls("PVendaNr").Text.ToString And dt.Rows(0)("XPvendaNr").ToString <> "" Then
            ShowNoticia(sender, $"Registro Isenção Fiscal {sender.Text}, pertence a Empresa nº.: {dt.Rows(0)("XPvendaNr").ToString}")
            vdok = False
        End If
        Return vdok
    End Function
#End Region
#Region "Funções"
    ''' <summary>
    ''' Needs a selected company. Origin 0 reads the DFe mail fields, and any other origin reads the
    ''' general ones. The test mail is sent from the account to itself. The success message appears
    ''' only when no exception occurred, and the wait cursor is reset on both paths.
    ''' </summary>
    Private Sub SendEmailTest(Origem As Integer)
        Dim result As Boolean = True
        Dim EmailFrom = ""
        Dim pwdDFe = ""
        If Controls("PvendaNr").Text = "" Then
            MessageBox.Show("Necessário selecionar uma empresa.", "AGE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Dim mMensagem As System.Net.Mail.MailMessage = Nothing
        Dim mSmtp As System.Net.Mail.SmtpClient = Nothing
        Try
            Cursor.Current = Cursors.WaitCursor
            mMensagem = New System.Net.Mail.MailMessage
            mSmtp = New System.Net.Mail.SmtpClient

            If Origem = 0 Then
                EmailFrom = Controls("EmailDFe").Text
                pwdDFe = Controls("PWDEmailDFe").Text
                ' The port text is converted to an integer here, so a non-numeric port throws and
                ' is reported by the handler below.
                mSmtp.Port = Controls("PortaSMTPDFe").Text
                mSmtp.Host = Controls("SMTPDFe").Text
                mSmtp.EnableSsl = CType(Controls("SMTPAutentDFe"), Galdenix.Check).Checked

            Else
                EmailFrom = Controls("Email").Text
                pwdDFe = Controls("PWDEmail").Text
                mSmtp.Port = Controls("PortaSMTP").Text
                mSmtp.Host = Controls("SMTP").Text
                mSmtp.EnableSsl = CType(Controls("SMTPAutent"), Galdenix.Check).Checked
            End If

            mSmtp.Credentials = New System.Net.NetworkCredential(EmailFrom, pwdDFe)
            mMensagem.From = New System.Net.Mail.MailAddress(EmailFrom, Controls("PVenda").Text)
            mMensagem.To.Add(New System.Net.Mail.MailAddress(EmailFrom))
            mMensagem.Subject = "AGE 3.1 - Teste de envio de e-mail"
            mMensagem.Body = "Esse é um teste de envio de e-mail baseado nas configurações informadas no cadastro da empresa " & Controls("Pvenda").Text
            mMensagem.Priority = System.Net.Mail.MailPriority.High
            mMensagem.DeliveryNotificationOptions = System.Net.Mail.DeliveryNotificationOptions.OnFailure
            mSmtp.Send(mMensagem)
            mMensagem.Dispose() : mMensagem = Nothing
            mSmtp.Dispose() : mSmtp = Nothing
        Catch ex As Exception
            result = False
            If mMensagem IsNot Nothing Then mMensagem.Dispose() : mMensagem = Nothing
            If mSmtp IsNot Nothing Then mSmtp.Dispose() : mSmtp = Nothing

            Cursor.Current = Cursors.Default
            MessageBox.Show("Erro: " & ex.Message, "AGE", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try
        Cursor.Current = Cursors.Default
        If result Then MessageBox.Show("E-mail enviado com sucesso, verifique a caixa de entrada da conta " & EmailFrom, "AGE", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Stores the file's full bytes as CertDigital for the current company. It returns True only
    ''' when a row was updated; a failure is rolled back and logged together with the SQL text.
    ''' </summary>
    Private Function UPCertificado(pathfile As String) As Boolean


        Dim x509 As New X509Certificate2(pathfile)
        Dim csd As Byte() = x509.RawData

        Dim Cert As Byte() = System.IO.File.ReadAllBytes(pathfile)

        Dim up As String = "UPDate PVenda Set CERTDigital=@Cert Where PVendaNr=@PVendaNr"
        Dim imgParam As New SqlClient.SqlParameter("@Cert", SqlDbType.VarBinary)
        imgParam.Value = Cert
        Dim ect As Integer = 0
        Using trupc = ETL.Global.SQLConnect.BeginTransaction
            Dim cmd As SqlClient.SqlCommand = ETL.Global.SQLConnect.CreateCommand
            cmd.Transaction = trupc
            cmd.CommandText = up
            cmd.Parameters.Add(imgParam)
            cmd.Parameters.Add(New SqlClient.SqlParameter("@PVendaNr", Aplicacao.DBNumber(Controls("PVendaNr").Text)))
            Try
                ect = cmd.ExecuteNonQuery()
                trupc.Commit()
            Catch ex As Exception
                trupc.Rollback()
                DGCodes.AGESaveLog("UPCertificado", ex.Message, up)
                ex = Nothing : ect = 0
            Finally
                cmd.Dispose()
            End Try
        End Using
        Return ect > 0
    End Function
    ''' <summary>
    ''' Needs a selected company and a chosen .png or .jpg file, whose bytes are stored as Logotipo.
    ''' The image is shown in Finally, so it appears even when the save failed. The method returns
    ''' True once a file was chosen, whatever the database result.
    ''' </summary>
    Private Function UpLogotipo(sender As Galdenix.Button) As Boolean
        If Controls("PVendaNr").Text = "" Then
            MessageBox.Show("Necessário informar empresa.", "Carregar Logotipo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Controls("PvendaNr").Focus()
            Return False
        End If

        Dim dglogo As String = AGEDocs.DialogFile("Localizar imagem logotipo.", "", "F", "*.png,*.jpg|*.png,*.jpg", "*.png;*.jpg")
        If dglogo = "" Then Return False

        Dim fileinfo As New FileInfo(dglogo)
        Dim Logo As Byte() = System.IO.File.ReadAllBytes(fileinfo.FullName)

        Dim up As String = "UPDate PVenda Set Logotipo=@Logotipo Where PVendaNr=@PVendaNr"
        Dim imgParam As New SqlClient.SqlParameter("@Logotipo", SqlDbType.VarBinary)
        imgParam.Value = Logo
        Dim ect As Integer = 0

        Using trLogo = ETL.Global.SQLConnect.BeginTransaction
            Dim cmd As SqlClient.SqlCommand = ETL.Global.SQLConnect.CreateCommand
            cmd.Transaction = trLogo
            cmd.CommandText = up
            cmd.Parameters.Add(imgParam)
            cmd.Parameters.Add(New SqlClient.SqlParameter("@PVendaNr", Aplicacao.DBNumber(Controls("PVendaNr").Text)))
            Try
                ect = cmd.ExecuteNonQuery()
                trLogo.Commit()
            Catch ex As Exception
                trLogo.Rollback()
                DGCodes.AGESaveLog("UpLogotipo", ex.Message, up)
                MessageBox.Show("Não foi possível gravar imagem.", "Carregar Logotipo", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ex = Nothing : ect = 0
            Finally
                CType(Controls("lbLogotipo"), Label).BackgroundImage = CType(New ImageConverter().ConvertFrom(Logo), System.Drawing.Bitmap)
                cmd.Dispose()
            End Try
        End Using
        Return True

    End Function
    ''' <summary>
    ''' The chosen .pfx file is opened with the current PIN before it is accepted. On failure
    ''' pathcert is cleared, so ParamCertificado will not read a file that cannot be opened. On
    ''' success the subject is shown and the focus moves to the next control.
    ''' </summary>
    Private Sub UpCert(sender As Control)
        pathcert = AGEDocs.DialogFile("Localizar Certificado Digitall.", "", "F", "*.pfx|*.pfx", "*.pfx")
        If pathcert = "" Then Exit Sub
        Try
            Dim X509 As New X509Certificate2(pathcert, Controls("NFePIN").Text)
            sender.Text = X509.Subject
            SelectNextControl(sender, True, True, True, True)
        Catch ex As Exception
            pathcert = ""
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the Funcs validation handlers from the focused TextBox and returns it so the caller
    ''' can attach them again. Removing a handler that is not attached has no effect. For any other
    ''' control type the result is Nothing.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Return Nothing
        Select Case ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler ActiveControl.Validating, AddressOf Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf Funcs.TextValidated
                Return Me.ActiveControl
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Must pair with an earlier CheckExitForm; otherwise each handler would be attached twice and
    ''' run twice.
    ''' </summary>
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf Funcs.TextValidating
        AddHandler sender.Validated, AddressOf Funcs.TextValidated
    End Sub

    Private Function DeleteForm() As Integer
        Return 0
    End Function
    Private Sub SetUSer()
        Dim users = {"UserCad", "UserAlt", "UsuarioNr"}
        For Each user In users
            Controls(user).Text = ETL.Global.keyUserNr
        Next
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' Detaching the validation handlers first lets the form close without validating the focused
    ''' box. Any error from that step is ignored so that closing always goes ahead.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch : End Try
        Me.Close()
        Return True
    End Function
#End Region


End Class
