' Maintains a chart of accounts: each account code is checked against a configured dot-separated
' format, looked up in a grid loaded from the PlanoConta table, and then inserted or updated
' inside a SQL transaction. Control behaviour comes from an XML dictionary, where the control with
' TabIndex n is described by xmlForm.ChildNodes(n - 1); focus, validation, browse and
' reflection-called handlers all rely on that mapping. Load runs in a fixed order: access rights,
' XML and grid setup, the account format, the grid data, and then the event wiring. After a save,
' PosInsert or PosEdit copies the form into the in-memory table so the grid stays current without
' a reload.
Imports ACBrLib.NFe
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Xml
Imports AGE.AGEForms
Imports System.Drawing
Imports AGE.Comercial
Imports System.Windows.Forms

Public Class PContas
#Region "Global Sub Form Variables"
    ''' <summary>
    ''' Access row returned by GetAcesso; FormAcessos treats Nothing as no access.
    ''' </summary>
    Private drAcesso As DataRow
    ''' <summary>
    ''' Rights object whose Ler, Gravar and Excluir values gate opening, saving and deleting.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls
    ''' <summary>
    ''' Row back colour captured after the grid style is applied; PaintGrade uses it for accounts at
    ''' level three and below.
    ''' </summary>
    Private colorRow As Color
    ''' <summary>
    ''' Index 0 holds the name of the text box that opened the browse grid, and is empty when no
    ''' browse is pending; fgBrowse_LostFocus and fgBrowse_KeyDown read and reset it.
    ''' </summary>
    Dim vtControlCall(2) As String
    ''' <summary>
    ''' Set on a caption mouse-down and cleared on mouse-up, so dragging moves the form only while
    ''' the button is held.
    ''' </summary>
    Dim isMouseDown As Boolean = False
    Dim mouseOffset As Point
    ''' <summary>
    ''' Backing table for FGrade, keyed on ContaContabilNr so PosEdit can use Rows.Find.
    ''' </summary>
    Dim dtGrade As DataTable
    Private FMConta As String = ""
    ''' <summary>
    ''' xmlForm describes the edit controls by tab order; xmlGrade describes the grid columns.
    ''' </summary>
    Private xmlForm, xmlGrade As XmlElement
    Dim clsForm As New FormControls
    Dim clsXML As New XMLForm
    Dim clsLoteMinimo As New LoteMinimo
    Dim clsKeyb As New KeyBoard
    Dim clsRotina As New AGE.QSQL.UserApl
#End Region

#Region "Teclas Funcao"
    ''' <summary>
    ''' Returns the base window parameters for this form.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim parms As CreateParams = MyBase.CreateParams
            parms.ClassStyle = parms.ClassStyle
            Return parms
        End Get
    End Property

    ''' <summary>
    ''' Runs before controls see a key, so the Enter/Tab navigation and the browse shortcut here
    ''' apply to every text box on the form. The Select Case matches the exact control type, so
    ''' controls derived from TextBox or CheckBox fall through to default processing.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Dim Ctr As Control
        AGEDeclares.Mula.key = 0
        ' Only F1 to F9 go to TeclasAcao. Every other key goes on to the branches below.
        If keyData >= Keys.F1 And keyData < Keys.F10 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Delete Or keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)

        ElseIf keyData = (Keys.Shift Or Keys.Tab) Then
            ' Records that focus is moving backwards, in the shared Mula.key, for the shared
            ' helpers to read.
            AGEDeclares.Mula.key = Keys.Tab
            Return MyBase.ProcessCmdKey(msg, keyData)
        Else
            Ctr = Control.FromHandle(msg.HWnd)
            Select Case Ctr.GetType
                Case GetType(TextBox)
                    Dim ctrText = CType(Ctr, TextBox)
                    Select Case keyData
                        Case Keys.Tab, Keys.Enter
                            ' Multiline boxes keep Tab and Enter for their own text; they fall
                            ' through to the base call at the end.
                            If Not ctrText.Multiline Then
                                AGEDeclares.Mula.key = Keys.Enter
                                Ctr.Parent.SelectNextControl(ctrText, True, True, False, True)
                                Return True
                            End If
                        Case Keys.Down
                            ' Down opens the lookup grid only when the control's XML node names a
                            ' brwcodigo; otherwise it is an ordinary key.
                            If Me.xmlForm.ChildNodes(CType(ctrText.TabIndex - 1, Integer)).Attributes("brwcodigo").InnerText <> "" Then
                                ClickDown(ctrText)
                            Else
                                Return MyBase.ProcessCmdKey(msg, keyData)
                            End If
                        Case Else
                            ' A True result from KeybTextBox lets normal key processing continue,
                            ' and a False result swallows the key by reporting it handled.
                            Return If(Aplicacao.KeybTextBox(ctrText, New KeyEventArgs(keyData), Me.xmlForm.ChildNodes(CType(ctrText.TabIndex - 1, Integer))), MyBase.ProcessCmdKey(msg, keyData), True)
                    End Select
                Case GetType(CheckBox), GetType(RadioButton)
                    Dim ctrCheck As Control = CType(Ctr, Control)
                    If keyData = Keys.Enter Then
                        Ctr.Parent.SelectNextControl(ctrCheck, True, True, False, True)
                        Return True
                    End If
            End Select
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function
    ''' <summary>
    ''' F1 opens a web help search for the form caption, with spaces turned into plus signs; F3
    ''' discards the current entry. Other keys from F1 to F9 do nothing.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                System.Diagnostics.Process.Start("https://help.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
        End Select
    End Sub
#End Region
#Region "Form"
    ''' <summary>
    ''' Each activation republishes this window's handle, and the menu buttons reflect this form's
    ''' rights. The save button is enabled only when Gravar is 1.
    ''' </summary>
    Private Sub PContas_Activated(sender As System.Object, e As System.EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = CInt(Me.Handle)
        Aplicacao.MenuBotoes(Me.clsAcesso.Gravar, 1, 1, Me.clsAcesso.Excluir, 0, 0)
        cmdGravar.Enabled = IIf(Me.clsAcesso.Gravar = 1, True, False)
    End Sub
    Private Sub PContas_DoubleClick(sender As System.Object, e As System.EventArgs) Handles Me.DoubleClick
        ' Only for the user number tested here, the form name is written twice, comma-separated,
        ' into the Programador DDE text.
        If AGEDeclares.EPC.UserNr = -1000.0# Then
            Programador.DDE.Text = Me.Name + "," + Me.Name + ","
        End If
    End Sub

    ''' <summary>
    ''' Releases form state, clears the menu buttons and disposes the form, then notifies OForm that
    ''' the form has exited.
    ''' </summary>
    Private Sub PContas_FormClosed(sender As System.Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        My.Computer.Clipboard.Clear()
        Me.clsAcesso = Nothing
        Me.dtGrade = Nothing
        Me.fgBrowse.DataSource = Nothing
        Me.clsForm = Nothing
        Me.clsLoteMinimo = Nothing
        Me.clsKeyb = Nothing
        Me.clsAcesso = Nothing
        Me.clsXML = Nothing
        Me.xmlForm = Nothing
        Me.BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    ''' <summary>
    ''' True only when an access row was found and the Ler right is positive; a False result makes
    ''' Load close the form.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim clsRotina As New AGE.QSQL.UserApl
        Me.drAcesso = clsRotina.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, Me.clsAcesso)
        Return Not (Me.drAcesso Is Nothing) And Me.clsAcesso.Ler > 0
    End Function
    ''' <summary>
    ''' Each setup step can close the form and stop the load. SetComps must run before the loop
    ''' because the loop iterates xmlForm, and GetParametros must run before LoadContas and any
    ''' typing because it sets the account mask used by validation.
    ''' </summary>
    Private Sub PContas_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim CtrObj As Control
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text,
                                           MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If
        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If
        Me.Location = New Point(CInt(AGEDeclares.mdiRect.Width - Me.Width) / 2, CInt(AGEDeclares.mdiRect.Height - Me.Height) / 2)
        ' Plano starts at "0"; the save lookup and the delete cleanup read it.
        Me.Controls("Plano").Text = "0"
        If Not GetParametros() Then
            Me.Close()
            Exit Sub
        End If
        LoadContas()
        For Each item As XmlNode In xmlForm
            ' Each XML node names its control through the datafield attribute, so every node must
            ' match a control on the form.
            CtrObj = Me.Controls(item.Attributes("datafield").Value)
            Select Case CtrObj.GetType
                Case GetType(TextBox)
                    AddHandler CtrObj.Enter, AddressOf TextFocusGot
                    AddHandler CtrObj.Leave, AddressOf TextFocusLost
                    AddHandler CtrObj.Validating, AddressOf ValidControl
                    AddHandler CtrObj.DoubleClick, AddressOf TextDoubleClick
                    If item.Attributes("browse").InnerText <> "" Then
                        ' A browse button is a control named "bw" plus the text box name;
                        ' ClickBrowse strips those two characters to find its text box.
                        AddHandler Me.Controls("bw" + CtrObj.Name).Click, AddressOf ClickBrowse
                    End If
                Case GetType(Label)
                    If item.Attributes("callfunction").Value <> "" Then
                        ' Labels that call a function borrow lbClose's cursor as a visual cue that
                        ' they can be clicked.
                        CtrObj.Cursor = lbClose.Cursor
                        AddHandler CtrObj.MouseClick, AddressOf ClickObject
                    End If
                Case GetType(CheckBox)
                    AddHandler CtrObj.Enter, AddressOf FocusGot
                    If item.Attributes("callfunction").Value <> "" Then
                        AddHandler CtrObj.Click, AddressOf ClickObject
                    End If
                Case Else
                    AddHandler CtrObj.Enter, AddressOf FocusGot
            End Select
        Next
        ' Builds decorative border labels from the BorderBlue XML definition. Each one gets an
        ' XML-style Tag in the row format the shared helpers read.
        Dim X As XElement = OForm.Controls.OpenXElement("BorderBlue", ETL.Global.PathXML)
        For Each Elem In X.Elements
            Dim lbl As New Label
            lbl.Name = Elem.@Name
            lbl.Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"
            With lbl
                .Parent = Me
                .BringToFront()
                OForm.Funcs.XEControlsProp(lbl, Elem, True)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Turns a click on the "bwX" button into the same browse that Down opens on text box X.
    ''' </summary>
    Private Sub ClickBrowse(ByVal Sender As Label, ByVal e As EventArgs)
        Dim ctrEvent = CType(Me.Controls(Sender.Name.ToString.Substring(2, Sender.Name.ToString.Length - 2)), TextBox)
        ClickDown(ctrEvent)
    End Sub
    ''' <summary>
    ''' Records the origin text box, puts the grid right after it in tab order and shows the lookup.
    ''' The Leave handler is detached during the call so moving focus into the grid does not run the
    ''' text box's focus-lost processing.
    ''' </summary>
    Private Sub ClickDown(sender As TextBox)
        vtControlCall(0) = sender.Name    'Campo origem do Get Codigo
        Dim nodeBrowse = xmlForm.ChildNodes(CInt(sender.TabIndex - 1))
        fgBrowse.TabIndex = CInt(sender.TabIndex + 1)
        RemoveHandler sender.Leave, AddressOf TextFocusLost
        Aplicacao.ShowBrowse(fgBrowse, sender, nodeBrowse, "browse", "brwcodigo", "")
        AddHandler sender.Leave, AddressOf TextFocusLost
    End Sub
    ''' <summary>
    ''' Calls the non-public instance method named in the node's callfunction attribute (name
    ''' matched case-insensitively) and passes it the sender and event args. The focusfound value is
    ''' saved first because the invoked method may change it. After the call the control it names
    ''' gets focus, and the original value is then written back so the next click starts from the
    ''' configured target. Any exception is shown in a message box.
    ''' </summary>
    Private Sub ClickObject(ByVal sender As Object, e As System.EventArgs)
        Dim Node = xmlForm.ChildNodes(sender.TabIndex - 1)
        Dim mi As MethodInfo = Me.GetType().GetMethod(Node.Attributes("callfunction").InnerText,
                                                      BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod)
        Dim fcs As String
        Try
            fcs = Node.Attributes("focusfound").InnerText
            mi.Invoke(Me, New Object() {sender, e})
            Dim fcsFound As String = Node.Attributes("focusfound").InnerText
            If fcsFound <> "" Then
                Me.Controls(fcsFound).Focus()
            End If
            Node.Attributes("focusfound").Value = fcs
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text,
                                           MessageBoxButtons.OK, MessageBoxIcon.None)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a one-pixel underline just below the focused control, at the control's width; it is
    ''' hidden for grids.
    ''' </summary>
    Private Sub FocusGot(ByVal sender As Object, e As System.EventArgs)
        LineFocus.Location = New Point(sender.Location.X + 0, sender.Location.Y + sender.Size.Height + 1)
        LineFocus.Size = New Point(sender.Size.Width - 0, 1)
        LineFocus.Visible = Not TypeOf (sender) Is DataGridView
    End Sub
    Private Sub TextFocusGot(ByVal sender As Object, e As EventArgs)
        Dim ctrText As TextBox = CType(sender, TextBox)
        Aplicacao.CtrlFocusGot(ctrText, e, LineFocus, Me.xmlForm.ChildNodes(CType(ctrText.TabIndex - 1, Integer)))
    End Sub
    Private Sub TextFocusLost(Sender As System.Object, e As System.EventArgs)
        LineFocus.Visible = False
        Dim ComText As TextBox = CType(Sender, TextBox)
        Aplicacao.CtrlFocusLost(ComText, Me.xmlForm.ChildNodes(CType(ComText.TabIndex - 1, Integer)))
    End Sub
    ''' <summary>
    ''' A False result from the shared validator cancels the event, so focus stays in the box.
    ''' </summary>
    Private Sub ValidControl(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        e.Cancel = Not Aplicacao.TextBoxValidating(CType(sender, TextBox), Me.xmlForm.ChildNodes(CType(CType(sender, TextBox).TabIndex - 1, Integer)), "get", "getcodigo")
    End Sub
    ''' <summary>
    ''' Double-click clears an editable field, when the lock attribute text is contained in "03",
    ''' for example "0" or "3". If the field belongs to a relation, every field sharing that
    ''' relation value is cleared together, so a code and its description never disagree. Afterwards
    ''' the method named in callfunctionx, if any, is invoked with the text box as its only
    ''' argument.
    ''' </summary>
    Private Sub TextDoubleClick(sender As TextBox, e As EventArgs)
        Dim nodeText = Me.xmlForm.ChildNodes(CType(sender.TabIndex - 1, Integer))
        If "03".Contains(nodeText.Attributes("lock").InnerText) Then
            If nodeText.Attributes("relation").InnerText <> "" Then
                Dim xmlNodes = Me.xmlForm.SelectNodes("//row[@relation='" + nodeText.Attributes("relation").InnerText + "']")
                Aplicacao.NodesMeClear(Me.Controls, xmlNodes, {})
            Else
                sender.Text = ""
                sender.Tag = ""
            End If
            If nodeText.Attributes("callfunctionx").InnerText <> "" Then
                Dim mi As MethodInfo = Me.GetType().GetMethod(nodeText.Attributes("callfunctionx").InnerText,
                                                              BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod)
                Try
                    mi.Invoke(Me, New Object() {sender})
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Me.Text,
                                           MessageBoxButtons.OK, MessageBoxIcon.None)
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns False, after telling the user why, when there is no database connection or either
    ''' XML dictionary is missing; Load then closes the form.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim vTxt As Boolean = False
        If AUTIOSQL.CheckBDConect() Then
            AUTIOSQL.SetDecimais()
            xmlForm = DGCodes.OpenXMLElement(Me.Name)
            xmlGrade = DGCodes.OpenXMLElement("grpcontas")
            vTxt = xmlForm IsNot Nothing And xmlGrade IsNot Nothing
            If vTxt Then
                Aplicacao.XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 1)
                Aplicacao.GradeStyle(FGrade, "Green")
                ' Captured after GradeStyle so PaintGrade restores the styled colour rather than
                ' the designer default.
                Me.colorRow = Me.FGrade.RowsDefaultCellStyle.BackColor
                Aplicacao.GradeStyle(fgBrowse, "Green")
                fgBrowse.Tag = fgBrowse.Height 'Esta Linha Deve ser coloca depois do xmlinit
            Else
                MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML",
                       MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados",
                           MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        Return vTxt
    End Function
    ''' <summary>
    ''' Reads the account format from the personal parameter "2002". Example: format "9.9.99" gives
    ''' TMConta.Text 6 (the full length with dots), Tag "9.9.99", MaxLength 6 and Nivelx 2.
    ''' </summary>
    Private Function GetParametros() As Boolean
        Dim Retorno As Boolean = True
        Dim NReforma As New QSQL.Personal
        Dim vRow As DataRow = NReforma.NPersonal("2002")
        If vRow IsNot Nothing Then
            Me.TMConta.Text = vRow.Item("2002").ToString.Length
            Me.TMConta.Tag = vRow.Item("2002").ToString
            Me.ContaContabil.MaxLength = CInt(TMConta.Text)
            Me.Nivelx.Text = GetNiveis(vRow.Item("2002").ToString)
        Else
            MessageBox.Show("Não encontrado Formato de Conta(s)", "Menu Tabela/Parâmetros",
                                    MessageBoxButtons.OK, MessageBoxIcon.None)
            Retorno = False
        End If
        Return Retorno
    End Function
    Private Function GetNiveis(Formato As String) As Integer
        Dim vRet As Integer = 0
        Dim vConta = Split(Formato, ".", , vbTextCompare)
        For I As Integer = (UBound(vConta)) - 1 To 0 Step -1
            vRet += Len(vConta(I))
        Next
        Erase vConta
        Return vRet
    End Function
#End Region
#Region "Contas"
    ''' <summary>
    ''' Reloads the whole chart into FGrade. The primary key on ContaContabilNr and the view sorted
    ''' by account code are set before binding, so rows appear in code order and PosEdit can find
    ''' them by key.
    ''' </summary>
    Private Sub LoadContas()
        Me.FGrade.DataSource = Nothing
        Dim vSQL As String = AUTIOSQL.GETDBQuery("PlanoConta", "Financeiro", 0, Nothing)
        If Not dtGrade Is Nothing Then
            dtGrade.Clear()
        End If
        If vSQL <> "" Then
            dtGrade = AUTIOSQL.RetDataTable(vSQL, Nothing, Nothing, 1, True, True)
            dtGrade.PrimaryKey = New DataColumn() {dtGrade.Columns("ContaContabilNr")}
            dtGrade.DefaultView.Sort = "ContaContabil Asc"
            With FGrade
                .Rows.Clear()
                .DataSource = dtGrade
                DGCodes.DGxmlChangeVisible(FGrade, xmlGrade.ChildNodes, True, "")
                Dim tagW As Integer = 0
                Dim saveW As Integer = 0
                Dim col As Integer = 0
                ' The Descricao header cell's Tag holds the index of its column node in xmlGrade,
                ' and the node's width attribute sets the column width.
                col = .Columns("Descricao").HeaderCell.Tag
                tagW = xmlGrade.ChildNodes(col).Attributes("width").Value
                saveW = tagW
                .Columns("Descricao").Width = tagW
                xmlGrade.ChildNodes(col).Attributes("width").Value = tagW
                vSQL = ""
                ' Painting must follow binding, because the colours go on the grid rows and not on
                ' the data.
                PaintGrade()
                xmlGrade.ChildNodes(col).Attributes("width").Value = saveW
            End With
            DGCodes.XDGChangeFormatSource(FGrade, xmlGrade.ChildNodes, 0, 1, 0, 0, 1, 0, 0)
        Else
            With FGrade
                .DataSource = Nothing
            End With
            ' With no query text the grid stays unbound; the format call differs from the bound
            ' case in its fourth argument.
            DGCodes.XDGChangeFormatSource(FGrade, xmlGrade.ChildNodes, 0, 1, 0, 1, 1, 0, 0)
        End If
        DGCodes.DGResetLastCol(xmlGrade.ChildNodes, FGrade)
    End Sub
    ''' <summary>
    ''' Shades each row by account depth, counted as dot-separated parts of the displayed code: "1"
    ''' is level 1 (darker grey), "1.2" is level 2 (lighter grey), and "1.2.05" or deeper uses the
    ''' styled default. It must run again after rows are added or removed.
    ''' </summary>
    Private Sub PaintGrade()
        For Each linha As DataGridViewRow In FGrade.Rows
            Dim conta = linha.Cells("ContaContabil").FormattedValue.Split(".")
            If conta.Length = 1 Then 'Nível 1
                linha.DefaultCellStyle.BackColor = Color.FromArgb(221, 221, 221)
            ElseIf conta.Length = 2 Then
                linha.DefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245)
            Else
                linha.DefaultCellStyle.BackColor = colorRow
            End If
        Next
    End Sub
    ''' <summary>
    ''' RecPag follows the first character of the account code and is set to 1 when the code is
    ''' empty.
    ''' </summary>
    Private Sub ContaContabil_TextChanged(sender As Object, e As EventArgs) Handles ContaContabil.TextChanged
        If ContaContabil.Text <> "" Then
            RecPag.Text = ContaContabil.Text.Substring(0, 1)
        Else
            RecPag.Text = 1
        End If
        ' An account shorter than the full mask length is a grouping account. Example: with mask
        ' "9.9.99" (length 6), "1.2" (length 3) clears and disables the integration, managerial
        ' and DRE fields, while "1.2.05" enables them.
        If ContaContabil.TextLength < TMConta.Text Then
            Me.Controls("ContaIntegracao").Text = ""
            Me.Controls("ContaGerencial").Text = ""
            Me.Controls("DescricaoG").Text = ""
            Me.Controls("ContaContabilNrg").Text = ""
            Me.Controls("ContaDRE").Text = ""
            Me.Controls("DescricaoDRE").Text = ""
            Me.Controls("ContaDRENr").Text = ""
            Aplicacao.EnableCtrlsArray(Me, {"ContaIntegracao", "lContaIntegracao",
                               "lContaGerencial", "ContaGerencial", "DescricaoG", "bwDescricaoG",
                               "lContaDRE", "ContaDRE", "DescricaoDRE", "bwDescricaoDRE"}, False)
        Else
            Aplicacao.EnableCtrlsArray(Me, {"ContaIntegracao", "lContaIntegracao",
                                "lContaGerencial", "ContaGerencial", "DescricaoG", "bwDescricaoG",
                                "lContaDRE", "ContaDRE", "DescricaoDRE", "bwDescricaoDRE"}, True)
        End If
    End Sub
    ''' <summary>
    ''' The active text box's Leave and Validating handlers are detached first, so closing is not
    ''' blocked or altered by validating a half-typed value.
    ''' </summary>
    Private Sub lbClose_Click(sender As System.Object, e As System.EventArgs) Handles lbClose.Click
        If TypeOf (Me.ActiveControl) Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf TextFocusLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf ValidControl
        End If
        Me.Close()
    End Sub
    ''' <summary>
    ''' Checks the typed code against the mask, requires the parent account to exist, and then
    ''' either loads the existing account or clears the form for a new one. Example with mask
    ''' "9.9.99" and code "1.2.05": the segments join to "1.2.05" and the mask to "9.9.99", both 6
    ''' characters long, and there are 3 segments against 3, so the format passes. vPos ends at 3,
    ''' and the parent is the text up to 6 - 2 - 1 = 3 characters, "1.2".
    ''' </summary>
    Private Sub ContaContabil_Validating(sender As Object, e As CancelEventArgs) Handles ContaContabil.Validating
        If ContaContabil.Text <> "" Then
            Dim vConta = Split(ContaContabil.Text, ".", , vbTextCompare)
            Dim vNmask = Split(Me.TMConta.Tag, ".", , vbTextCompare)
            Dim vPos As Integer = 0
            Dim vLen As Integer = vConta.Length - 1
            Dim vDelta As Integer = 0
            Dim vSeqConta As String = ""
            Dim vSender As String = ""
            Dim vSeqMask As String = ""

            ' Variavel vPos sai valendo o nivel da conta 
            For vPos = 0 To vLen
                vSeqConta += vConta(vPos) + "."
                If vPos < vNmask.Length Then vSeqMask += vNmask(vPos) + "."
            Next
            vSeqMask = vSeqMask.Substring(0, vSeqMask.Length - 1)
            vSeqConta = vSeqConta.Substring(0, vSeqConta.Length - 1)
            ' Only the total lengths of the joined strings are compared, together with the segment
            ' count against the mask.
            If vSeqConta.Length = vSeqMask.Length AndAlso vConta.Length <= vNmask.Length Then
                If vPos > 1 Then
                    vSender = ContaContabil.Text.Substring(0, vSeqConta.Length - vConta(vPos - 1).Length - 1)
                Else
                    vSender = vSeqConta
                End If
                ' The parent row is looked up first. If it exists, the full code is looked up: a
                ' match fills the form from that grid row, and no match clears from Descricao on
                ' so a new account can be typed.
                vDelta = GetConta(vSender)
                If vDelta > -1 Then
                    vDelta = GetConta(ContaContabil.Text)
                    If vDelta > -1 Then
                        DGCodes.XDGGradeToControls(Me, FGrade, vDelta)
                    Else
                        ClearForm(Me.Controls("Descricao"))
                    End If
                ElseIf vSender.Length <> vConta(vPos - 1).Length Then
                    MessageBox.Show("Conta não possui antecessora.", "Plano de Contas",
                                        MessageBoxButtons.OK, MessageBoxIcon.None)
                    CancelInput()
                Else
                    ClearForm(Me.Controls("Descricao"))
                End If
            Else
                MessageBox.Show("Conta não esta no formato definido.", "Conta Contábil",
                                            MessageBoxButtons.OK, MessageBoxIcon.None)
                e.Cancel = True
            End If
            If e.Cancel Then
                CancelInput()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns the grid row index of the first row whose displayed code equals Conta exactly, or
    ''' -1. The index is in display order, which XDGGradeToControls expects.
    ''' </summary>
    Private Function GetConta(Conta As String) As Integer
        Dim vRet As Integer = -1
        Dim drRows As List(Of DataGridViewRow)
        Dim vFound = From r As DataGridViewRow In FGrade.Rows Where r.Cells("ContaContabil").FormattedValue.ToString = Conta
        drRows = vFound.ToList
        If drRows.Count > 0 Then
            Dim oRow = drRows.First.Cells("ContaContabil")
            vRet = oRow.RowIndex
        End If
        drRows.Clear()
        drRows = Nothing
        Return vRet
    End Function
    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter
        Aplicacao.GradeCellEnter(sender, e)
    End Sub
    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        Aplicacao.GradeCellLeave(sender, e)
    End Sub
    Private Sub FGrade_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles FGrade.CellPainting
        ' Painting is skipped until the grid has a current cell.
        If FGrade.CurrentCell Is Nothing Then
            Exit Sub
        End If
        Aplicacao.GradeCellPainting(sender, e)
    End Sub

    Private Sub FGrade_DoubleClick(sender As Object, e As EventArgs) Handles FGrade.DoubleClick
        If FGrade.CurrentRow Is Nothing Then Exit Sub
        DGCodes.XDGGradeToControls(Me, FGrade, FGrade.CurrentRow.Index)
        ContaContabil.Focus()
    End Sub

    ''' <summary>
    ''' Plano is switched to "1" while the managerial account field has focus, and the previous
    ''' value is kept in Tag. The LostFocus handler restores it.
    ''' </summary>
    Private Sub ContaGerencial_GotFocus(sender As Object, e As EventArgs)
        Plano.Tag = Plano.Text
        Plano.Text = "1"
    End Sub
    Private Sub ContaGerencial_LostFocus(sender As Object, e As EventArgs)
        Plano.Text = Plano.Tag
    End Sub
    ''' <summary>
    ''' Delete removes the current account, but only with the Excluir right and when VDNivel allows
    ''' it. The row is loaded into the controls first, so the delete uses its ContaContabilNr.
    ''' </summary>
    Private Sub FGrade_KeyDown(sender As Object, e As KeyEventArgs) Handles FGrade.KeyDown
        If e.KeyCode = Keys.Delete And Me.clsAcesso.Excluir = 1 And FGrade.CurrentRow IsNot Nothing Then
            If VDNivel() Then
                DGCodes.XDGGradeToControls(Me, FGrade, FGrade.CurrentRow.Index)
                If Me.Controls("ContaContabilNr").Text <> "" Then
                    If MessageBox.Show("Deseja realmente excluir a Conta?", "Exclusão",
                                                      MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        If AUTIOSQL.SQLDelete(Me, "PlanoConta", "Delete", CInt(Me.Controls("ContaContabilNr").Text), CInt(Me.Controls("ContaContabilNr").Text)) = 1 Then
                            ' When Plano is "1", other accounts that point to the deleted one
                            ' through ContaContabilNrg have that link set to Null.
                            If Plano.Text = "1" Then
                                Dim vSql As String
                                vSql = "UPDate PlanoConta Set ContaContabilNrg=Null Where ContaContabilNrg=" + Aplicacao.DBNumber(Me.Controls("ContaContabilNr").Text)
                                AUTIOSQL.EXECSQL(vSql, Nothing, "")
                            End If
                            ' The local row is removed and accepted only after the database delete
                            ' reports one row, so the grid never loses an account that still
                            ' exists.
                            Dim drGrid As DataRow = CType(FGrade.Rows(FGrade.CurrentRow.Index).DataBoundItem, DataRowView).Row
                            dtGrade.Rows.Remove(drGrid)
                            dtGrade.AcceptChanges()
                            PaintGrade()
                            CancelInput()

                        End If
                    Else
                        FGrade.Focus()
                    End If
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Blocks deleting accounts "1" and "2", and any account whose next grid row contains its code.
    ''' Example: current "1.2" and next "1.2.05" gives IndexOf 0, so the delete is refused. This
    ''' relies on the sort by code placing children right after their parent.
    ''' </summary>
    Private Function VDNivel() As Boolean
        Dim vRet As Boolean = True
        Dim vRow As DataGridViewRow = FGrade.CurrentRow
        Select Case True
            Case vRow.Cells("ContaContabil").FormattedValue = "1"
                vRet = False
            Case vRow.Cells("ContaContabil").FormattedValue = "2"
                vRet = False
            Case True = (vRow.Index < FGrade.Rows.Count - 1)
                If FGrade.Rows(vRow.Index + 1).Cells("ContaContabil").FormattedValue.ToString.IndexOf(vRow.Cells("ContaContabil").FormattedValue) > (-1) Then
                    vRet = False
                End If
            Case Else
        End Select
        vRow = Nothing
        Return vRet
    End Function

    ''' <summary>
    ''' Resets entry to the account field. The return value is always 1.
    ''' </summary>
    Private Function CancelInput() As Integer
        Dim vRet As Integer = 1
        ContaContabil.Focus()
        ClearForm(ContaContabil)
        Return vRet
    End Function
#End Region
#Region "SQL Manutenção"
    ''' <summary>
    ''' Clears, in tab order, every non-grid control whose TabIndex runs from sender's up to the
    ''' number of XML nodes. Passing ContaContabil clears the whole entry, and passing Descricao
    ''' keeps the typed code.
    ''' </summary>
    Private Sub ClearForm(sender As Control)
        Dim vTIOrd = From Ctr As Control In Me.Controls.OfType(Of Control).ToList
                     Where Ctr.TabIndex >= sender.TabIndex And Ctr.TabIndex <= Me.xmlForm.ChildNodes.Count And
                                          Not TypeOf (Ctr) Is DataGridView Order By Ctr.TabIndex
        Me.clsForm.ClearControls(vTIOrd)
    End Sub

    ''' <summary>
    ''' Builds the insert from the nodes whose insert attribute is "planoconta", case-insensitive.
    ''' Item1 is 1 on success. Item2 carries a message for the user, and Item3 carries raw exception
    ''' text, which the caller logs.
    ''' </summary>
    Private Function InserirForm(Transaction As SqlTransaction) As (Integer, String, String)
        Dim Retorno As (Integer, String, String) = (0, "", "")
        Dim ListNodes As List(Of XmlNode) =
            (From XmlNode As XmlNode In Me.xmlForm
             Where XmlNode.Attributes("insert").InnerText.ToLower = "planoconta").ToList
        Dim insertSql = AUTIOSQL.FormSqlInsert(Me, ListNodes, 0)
        Dim vSql = "Insert Into PlanoConta (" + insertSql(0).ToString + ") Values(" + insertSql(1).ToString + ")"

        ' SCOPE_IDENTITY runs in the same batch and transaction, so ExecuteScalar returns the key
        ' of the row just inserted.
        Dim vSqlX = String.Format("{0}{1} SELECT SCOPE_IDENTITY() ret", vSql, ControlChars.Cr)
        Try
            Using cmd As New SqlCommand With {.CommandText = vSqlX, .Connection = ETL.Global.SQLConnect, .Transaction = Transaction}
                Dim scalar As Object = cmd.ExecuteScalar()
                Select Case True
                    Case IsNumeric(scalar)
                        Retorno.Item1 = 1
                        ' The new key is written into ContaContabilNr so PosInsert copies it into
                        ' the grid row.
                        Me.Controls("ContaContabilNr").Text = CDec(scalar)
                    Case Else
                        Retorno.Item1 = 0
                        Throw New AGEClass.DataException("Não foi possível inserir Conta.")
                End Select
            End Using
        Catch exData As AGEClass.DataException
            Retorno.Item1 = 0
            Retorno.Item2 = exData.Message
        Catch ex As Exception
            Retorno.Item1 = 0
            Retorno.Item3 = ex.Message
            Retorno.Item2 = "Não foi possível inserir Conta."
        End Try
        insertSql = Nothing
        vSql = ""
        Return Retorno
    End Function

    ''' <summary>
    ''' The SET list comes from the "planoconta" nodes and the WHERE clause from the
    ''' "planoconta.key" nodes. A zero result, or any text left in Mula.var, counts as failure, and
    ''' Item2 then carries that text or a default message.
    ''' </summary>
    Private Function EditarForm(Transaction As SqlTransaction) As (Integer, String, String)
        Dim Retorno As (Integer, String, String) = (0, "", "")
        Dim ListNodes As List(Of XmlNode) =
        (From XmlNode As XmlNode In Me.xmlForm
         Where XmlNode.Attributes("insert").InnerText.ToLower = "planoconta").ToList
        Dim ListNodesKey As List(Of XmlNode) =
        (From XmlNode As XmlNode In Me.xmlForm
         Where XmlNode.Attributes("insert").InnerText.ToLower = "planoconta.key").ToList
        Dim vSql = AUTIOSQL.FormSqlUpdate(Me, ListNodes, ListNodesKey, 0)
        Dim vSqlX = "UPDate PlanoConta Set " + vSql(0).ToString + " Where " + vSql(1).ToString
        Retorno.Item1 = DGCodes.moInsertSql(vSqlX, Transaction, Nothing)
        If Retorno.Item1 = 0 Or AGEDeclares.Mula.var <> "" Then
            Retorno.Item2 = IIf(AGEDeclares.Mula.var <> "", AGEDeclares.Mula.var, "Não foi possível editar Conta Contábil")
        End If
        vSqlX = ""
        vSql = Nothing
        Return Retorno
    End Function
    ''' <summary>
    ''' Adds the saved form as a new local row, then clears the entry and repaints. Painting must
    ''' come after the row is in the grid so the new row gets its level colour.
    ''' </summary>
    Private Sub PosInsert()
        Dim drRow As DataRow = dtGrade.NewRow
        AUTIOSQL.FormToDataRow(drRow, Me, xmlForm.ChildNodes, Nothing, Nothing, False)
        dtGrade.Rows.Add(drRow)
        dtGrade.AcceptChanges()
        DGCodes.DGResetLastCol(xmlGrade.ChildNodes, FGrade)
        CancelInput()
        PaintGrade()
    End Sub
    Private Sub PosEdit()
        ' The lookup uses the primary key set in LoadContas; when nothing is found, only the entry
        ' is reset.
        Dim drRow As DataRow = dtGrade.Rows.Find(Me.Controls("ContaContabilNr").Text)
        If drRow IsNot Nothing Then
            AUTIOSQL.FormToDataRow(drRow, Me, xmlForm.ChildNodes, Nothing, Nothing, False)
        End If
        drRow = Nothing
        CancelInput()
    End Sub
#End Region
#Region "Grid Browse"
    Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
        Aplicacao.GradeCellEnter(sender, e)
    End Sub
    Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
        Aplicacao.GradeCellLeave(sender, e)
    End Sub
    Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
        Aplicacao.GradeCellPainting(sender, e)
    End Sub
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        fgBrowse_KeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub
    ''' <summary>
    ''' If the grid loses focus while a browse is still pending, the origin text box gets back the
    ''' value saved in its Tag. The grid is then hidden and unbound, and the pending state is reset.
    ''' </summary>
    Private Sub fgBrowse_LostFocus(sender As Object, e As EventArgs) Handles fgBrowse.LostFocus
        If vtControlCall(0) <> "" Then
            Dim ctrLost As TextBox = CType(Me.Controls(vtControlCall(0)), TextBox)
            If ctrLost.Tag.ToString <> "" Then
                ctrLost.Text = ctrLost.Tag
            End If
        End If
        Me.fgBrowse.DataSource = Nothing
        Me.fgBrowse.Visible = False
        fgBrowse.TabIndex = 0
        vtControlCall = {"", "", ""}
    End Sub
    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        Me.Location = New Point(CInt(AGEDeclares.mdiRect.Width - Me.Width) / 2, CInt(AGEDeclares.mdiRect.Height - Me.Height) / 2)
    End Sub
    Private Sub lbCaption_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseDown
        ' Stores the negated click point inside the caption. Example: a click at (30,10) with the
        ' mouse at screen (500,300) places the form at (470,290).
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub
    Private Sub lbCaption_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub
    Private Sub lbCaption_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub
    ''' <summary>
    ''' Reloads the form's XML dictionary and reinitialises the controls; the last argument is 0
    ''' here and 1 in SetComps.
    ''' </summary>
    Private Sub XBrowse()
        xmlForm = DGCodes.OpenXMLElement(Me.Name)
        Aplicacao.XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
    End Sub
    Private Sub fgBrowse_KeyDown(sender As Object, e As KeyEventArgs) Handles fgBrowse.KeyDown
        Dim Ctr As Integer = 0
        Select Case e.KeyCode
            Case Keys.Enter
                ' Enter copies the chosen row into the form. vtControlCall(0) is cleared first so
                ' the LostFocus handler does not restore the old text.
                DGCodes.DGRowToControls(Me, fgBrowse.CurrentRow)
                Dim ctrLost As TextBox = CType(Me.Controls(vtControlCall(0)), TextBox)
                Dim NodeCtrLost = xmlForm.ChildNodes(CInt(ctrLost.TabIndex - 1))
                vtControlCall(0) = ""
                ' Validation is detached while leaving the browse so that returning focus to the
                ' text box does not validate it again.
                RemoveHandler ctrLost.Validating, AddressOf ValidControl
                DGCodes.DGExitBrowseForm(ctrLost, NodeCtrLost)
                ' When focusnfoundbw is "get", a lookup runs: on the control named by getcodigo if
                ' the node has no get value, otherwise on the text box itself.
                If NodeCtrLost.Attributes("focusnfoundbw").InnerText.ToString.ToLower = "get" Then
                    Dim ctrNext As TextBox = Nothing
                    If NodeCtrLost.Attributes("get").InnerText = "" Then
                        ctrNext = CType(Me.Controls(NodeCtrLost.Attributes("getcodigo").InnerText), TextBox)
                    Else
                        ctrNext = ctrLost
                    End If
                    Aplicacao.XmlGetControls(ctrNext, xmlForm.ChildNodes(CInt(ctrNext.TabIndex - 1)), 1, Nothing, "get", "getcodigo")
                End If
                AddHandler ctrLost.Validating, AddressOf ValidControl
            ' Escape from a pending browse puts back the saved text and returns focus. With no
            ' browse pending, it moves to the next control.
            Case Keys.Escape
                Select Case True
                    Case vtControlCall(0) <> ""
                        Dim ctrLost As TextBox = CType(Me.Controls(vtControlCall(0)), TextBox)
                        vtControlCall(0) = ""
                        If ctrLost.Tag.ToString <> "" Then
                            ctrLost.Text = ctrLost.Tag
                        End If
                        ctrLost.Focus()
                    Case Else
                        fgBrowse.SelectNextControl(fgBrowse, True, True, False, True)
                End Select
            Case Else
                ' Any other key goes to the grid's incremental search.
                DGCodes.DGFindKey(fgBrowse, e)
        End Select
    End Sub
#End Region
#Region "Botões"
    ''' <summary>
    ''' Saves only with the Gravar right and a live connection, and sends focus to the first empty
    ''' required field instead of saving. An account is updated when Plano and ContaContabil already
    ''' match a row, and inserted otherwise. The transaction is committed only on a positive result,
    ''' and the grid is updated only after the commit.
    ''' </summary>
    Private Sub cmdGravar_Click(sender As Object, e As EventArgs) Handles cmdGravar.Click
        Dim vDataRet As (Integer, String, String) = (0, "", "")
        If Me.clsAcesso.Gravar <> 1 Then
            Exit Sub
        End If
        If Not AUTIOSQL.CheckBDConect() Then
            Exit Sub
        End If
        Select Case True
            Case ContaContabil.Text = ""
                ContaContabil.Focus()
            Case Me.Controls("Descricao").Text = ""
                Me.Controls("Descricao").Focus()
            Case Else
                Using SqlTransaction As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                    ' Single quotes are doubled because both values are placed directly into the
                    ' SQL text.
                    Dim ExecSQL As String = "Select ContaContabilNr From PlanoConta Where Plano='" + Replace(Me.Plano.Text, "'", "''") +
                                        "' And ContaContabil='" + Replace(Me.ContaContabil.Text, "'", "''") + "'"
                    Dim IsInsert = AUTIOSQL.RetDataTable(ExecSQL, SqlTransaction, Nothing, 0, False, False)
                    If IsInsert Is Nothing Then
                        vDataRet = InserirForm(SqlTransaction)
                        If vDataRet.Item1 > 0 Then
                            SqlTransaction.Commit()
                            PosInsert()
                        Else
                            SqlTransaction.Rollback()
                        End If
                    Else
                        ' For an update, the key found by the lookup is written into
                        ' ContaContabilNr, which EditarForm's key nodes and PosEdit both read.
                        Me.Controls("ContaContabilNr").Text = IsInsert.Rows(0)(0)
                        vDataRet = EditarForm(SqlTransaction)
                        If vDataRet.Item1 > 0 Then
                            SqlTransaction.Commit()
                            PosEdit()
                        Else
                            SqlTransaction.Rollback()
                        End If
                    End If
                    IsInsert = Nothing
                    ExecSQL = ""
                End Using
        End Select
        ' Raw exception text is logged under the form and method name, and any user message is
        ' then shown.
        If vDataRet.Item3 <> "" Then
            DGCodes.AGESaveLog($"{Me.Name}-cmdGravar_click", vDataRet.Item2, vDataRet.Item3)
        End If
        If vDataRet.Item2 <> "" Then
            MessageBox.Show(vDataRet.Item2, Me.Text,
                                   MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
    ''' <summary>
    ''' Exports the grid as displayed to Excel, titled "Plano de Contas".
    ''' </summary>
    Private Sub cmdExportar_Click(sender As Object, e As EventArgs) Handles cmdExportar.Click
        AGEDocs.ExpExcelFull(Me.FGrade, "Plano de Contas", "", 0, Nothing)
    End Sub
#End Region
End Class
