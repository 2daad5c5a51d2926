' Windows Forms screen that loads, checks, saves and deletes one Colaborador record, plus its
' optional Cliente and Fornecedor rows, in SQL Server. Controls carry XML Tag attributes
' (relation, notify, nullvalue, insert, defaultvalue and others) that the methods read through
' OForm.XETag to decide visibility, required fields and which columns reach the SQL. A save runs
' VDCliFor, then the checks in VDDataEntry, then InsertForm or EditForm; these build parameterised
' batches from tagged controls and run all statements in one transaction. The Pos and Esc methods
' take a field with a DataTable or grid row, fill it, and clear the fields that depend on it
' further down the address chain. Access flags loaded in Load gate the F5 and F7 keys, and the
' shared ErrorProvider holds per-field messages that are checked before saving.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports FragsComps.KeyBoard

Public Class Colaborador
    ''' <summary>
    ''' One ErrorProvider holds every field message on the form: ShowNoticia sets them, ExistNoticia
    ''' scans them before a save, and CancelInput clears them all.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    Private drAcesso As DataRow
    ''' <summary>
    ''' Permission flags filled during Load through FormAcessos. Ler must be above zero for the form
    ''' to open; Gravar and Excluir must equal 1 for F5 and F7 to act, and Activated passes them to
    ''' the menu buttons.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls
    ''' <summary>
    ''' Snapshot of the EhEquipe box taken in VDDataEntry. InsertForm and EditForm read it later to
    ''' put the collaborator's own number into an empty VendedorNr or CompradorNr.
    ''' </summary>
    Private equipe As Boolean = False

    ''' <summary>
    ''' Adds one extended window style bit to whatever the base form requests; the Or keeps every
    ''' style bit the base already set.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Select Case True takes the first branch that matches. A branch that doesn't Return, such as
    ''' Shift+Enter or Tab on something other than a TextBox, drops to the base handler at the end.
    ''' The type test is exact, so a class derived from TextBox does not get the custom Tab, paste
    ''' or copy handling.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            Case keyData = (Keys.Shift Or Keys.Enter)
            Case keyData = (Keys.Tab)
                Dim Ctrl As Control = Control.FromHandle(msg.HWnd)
                If Ctrl.GetType Is GetType(TextBox) Then
                    Return OForm.Funcs.TextTabEnter(CType(Ctrl, TextBox))
                End If
            Case keyData = (Keys.Shift Or Keys.Tab)
                Dim Ctrl As Control = Control.FromHandle(msg.HWnd)
                If Ctrl.GetType Is GetType(TextBox) Then
                    Return OForm.Funcs.TextShiftTab(CType(Ctrl, TextBox))
                End If
            ' Modifier flags sit in the high bits of Keys, so Shift+F3 compares greater than F11
            ' and misses this range. Every plain F1 to F11 press is swallowed here, including keys
            ' that TeclasAcao has no case for.
            Case (keyData >= Keys.F1) And (keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.Control Or Keys.V)
                Dim Ctrl As Control = Control.FromHandle(msg.HWnd)
                If Ctrl.GetType Is GetType(TextBox) Then
                    Return KeybPaste(CType(Ctrl, TextBox))
                End If
            Case keyData = (Keys.Control Or Keys.C)
                Dim Ctrl As Control = Control.FromHandle(msg.HWnd)
                If Ctrl.GetType Is GetType(TextBox) Then
                    Return KeybCopy(Ctrl)
                End If
            ' Alt+F4 closes through MeClose, so the active text box loses its validation handlers
            ' before the form closes.
            Case keyData = (Keys.Alt Or Keys.F4)
                MeClose(CType(Controls.Item("MeClose"), Galdenix.Button))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' F3 resets the form. F5 saves and F7 deletes, each only when its permission flag is exactly
    ''' 1. F4 and F6, like the unlisted F keys, are consumed with no action.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput(True)
            Case Keys.F7
                If clsAcesso.Excluir = 1 Then
                    DeleteForm()
                End If
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then
                    UPDateForm()
                End If
            Case Keys.F11
                ' Only with a debugger attached: creates the form and writes this form's name
                ' twice, comma-separated, into its DDE control.
                If Debugger.IsAttached Then
                    Dim objProgramador As New ETL.Programador
                    objProgramador.Controls.Item("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
            Case Keys.F4
            Case Keys.F6
        End Select
    End Sub

    Private Sub Colaborador_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' On every activation, writes this form's window handle as text into the MDI parent's DDE
        ' box, then sets the shared menu buttons from the permission flags. The last argument is
        ' Gravar plus Excluir, so it is 2 when both are granted.
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, clsAcesso.Gravar + clsAcesso.Excluir)
        AUTIOSQL.CurDecimal(1)
    End Sub
    Private Sub Colaborador_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Cleanup runs in this order: drop the query registered under this form's name, empty the
        ' clipboard, release the permissions, and reset all six menu button values to 0 before
        ' disposing.
        OForm.Funcs.DelFormquery(Me.Name.ToString)

        My.Computer.Clipboard.Clear()
        clsAcesso = Nothing
        Me.BackgroundImage = Nothing

        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    Private Sub Colaborador_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The access check comes first. Exit Sub after Close stops the rest of setup, so a user
        ' without read rights never reaches the control wiring below.
        If FormAcessos() = False Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If

        If OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) = False Then
            Me.Close()
            Exit Sub
        End If

        SetComps()

        ' A tabfocus or shiftfocus attribute names a target control, and this loop replaces that
        ' name with the target's window handle. Controls.Find searches nested panels too. A name
        ' with no match leaves TargetCtrl as Nothing, so every named target must exist. After the
        ' rewrite the attribute holds a handle and no longer a name, so the pass can run only once
        ' per form instance.
        Dim Events() As String = {"tabfocus", "shiftfocus"}
        For Each sAttrib As String In Events
            Dim cItens = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Button", "Check"}, sAttrib, {""}, "<>")
            For Each Item As Control In cItens
                Dim TargetCtrl As Control = Controls.Find(OForm.XETag.Attribute(Item, sAttrib), True).FirstOrDefault
                OForm.XETag.SetAttribute(Item, sAttrib, TargetCtrl.Handle)
            Next
            cItens = Enumerable.Empty(Of Control)
        Next
        SelectBorderButton()
        InitPessoa()
    End Sub

    ''' <summary>
    ''' Gives the commercial address tab its selected border at startup. changeborder holds two HTML
    ''' colours, "selected,unselected", the same pair that ShowEndereco reads; only the first is
    ''' used here.
    ''' </summary>
    Private Sub SelectBorderButton()
        Dim citens As New List(Of Galdenix.Button)
        citens.Add(Controls.Item("dkEndereco").Controls.Item("EComercial"))
        For Each Item As Galdenix.Button In citens
            Dim tag() As String = OForm.XETag.Attribute(Item, "changeborder").Split(",")
            Item.BorderColor = ColorTranslator.FromHtml(tag(0))
            Item.Invalidate()
        Next
    End Sub

    ''' <summary>
    ''' GetAcesso supplies both the access row and clsAcesso. The form opens only when a row came
    ''' back and its read flag Ler is above zero.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim QUser As New QSQL.UserApl
        drAcesso = QUser.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    ''' <summary>
    ''' Checking EhEquipe hides the pcEquipe panel and shows the controls whose relation matches the
    ''' box's notify attribute; unchecking reverses this and also clears those controls, so hidden
    ''' team data is not saved.
    ''' </summary>
    Private Function ShowEquipe(sender As Galdenix.Check) As Boolean
        sender.Parent.Controls.Item("pcEquipe").Visible = Not sender.Checked
        Dim itens = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control), "relation", False, {OForm.XETag.Attribute(sender, "notify")})
        For Each Item As Control In itens
            Item.Visible = sender.Checked
        Next
        If Not sender.Checked Then
            OForm.Controls.ClearControls(itens)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Puts Pessoa back to its defaultvalue and runs PosPessoa, which relabels the document fields
    ''' for that type and blanks them.
    ''' </summary>
    Private Sub InitPessoa()
        Me.Controls("Pessoa").Text = OForm.XETag.Attribute(Me.Controls("Pessoa"), "defaultvalue")
        PosPessoa(Me.Controls("Pessoa"))
    End Sub
    ''' <summary>
    ''' Tab behaviour for address buttons. The panel named by notify is shown. Related buttons get
    ''' the unselected colour, tag(1). Every panel whose relation contains an entry of bovisible is
    ''' hidden. The sender gets the selected colour, tag(0). The brEndereco marker then moves next
    ''' to the sender.
    ''' </summary>
    Private Function ShowEndereco(sender As Galdenix.Button) As Boolean
        Dim tag() As String = OForm.XETag.Attribute(sender, "changeborder").Split(",")
        Dim Panel As Panel = CType(sender.Parent, Panel)
        Panel.Controls(OForm.XETag.Attribute(sender, "notify")).Visible = True

        Dim itens = OForm.Controls.SelectCtrls(Panel.Controls.OfType(Of Galdenix.Button), "relation", False, {OForm.XETag.Attribute(sender, "relation")})
        For Each Item As Galdenix.Button In itens
            Item.BorderColor = ColorTranslator.FromHtml(tag(1))
            Item.Invalidate()
        Next
        ' Contains matches substrings, so a bovisible entry hides every panel whose relation text
        ' includes it. The hiding runs after the notify panel is shown, so bovisible must not
        ' match that panel's own relation or it is hidden again.
        Dim tags() As String = OForm.XETag.Attribute(sender, "bovisible").Split(",")
        For Each sRelation In tags
            Dim InRelation = Function(B As Panel) OForm.XETag.Attribute(B, "relation").Contains(sRelation)
            Dim list = Panel.Controls.OfType(Of Panel).Where(InRelation).ToList
            For Each P As Panel In list
                P.Visible = False
            Next
            list.Clear()
        Next
        sender.BorderColor = ColorTranslator.FromHtml(tag(0))
        sender.Invalidate()
        ' The marker sits 2 pixels below the selected button's top edge.
        Panel.Controls("brEndereco").Top = sender.Top + 2
        Return True
    End Function
    ''' <summary>
    ''' Same show-and-hide steps as ShowEndereco without border colours. The brVisoes marker follows
    ''' the sender only when the button sits in dkColaborador; the name test ignores case.
    ''' </summary>
    Private Function ShowCliFor(sender As Galdenix.Button) As Boolean
        Dim Panel As Panel = sender.Parent
        Panel.Controls(OForm.XETag.Attribute(sender, "notify")).Visible = True
        Dim tags() As String = OForm.XETag.Attribute(sender, "bovisible").Split(",")
        For Each sRelation In tags
            Dim InRelation = Function(B As Panel) OForm.XETag.Attribute(B, "relation").Contains(sRelation)
            Dim list = Panel.Controls.OfType(Of Panel).Where(InRelation).ToList
            For Each P As Panel In list
                P.Visible = False
            Next
            list.Clear()
        Next
        If sender.Parent.Name.ToLower = "dkcolaborador" Then sender.Parent.Controls("brVisoes").Top = sender.Top
        Return True
    End Function
    ''' <summary>
    ''' The grid style is XML taken from the GridStyle label's Tag. The result is not returned by
    ''' the browse form: it is read back from the sender's own Tag, whose Browse element must carry
    ''' choice="true" for a row to count as picked.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim Choice As Boolean
        Dim xGridStyle = New XElement(XElement.Parse(CType(Controls.Item("GridStyle"), Label).Tag))
        Dim browse As New ETL.ETLBrowse()
        browse.ShowInTaskbar = False
        browse.ShowBrowse(sender, xGridStyle, Nothing)
        browse.Dispose()
        Dim XeleTag = New XElement(XElement.Parse(sender.Tag.ToString))
        Choice = XeleTag.Element("Browse").Attribute("choice").Value = "true"
        Return Choice
    End Function
    ''' <summary>
    ''' Same as ShowBrowse, but the browse lists the given DataTable instead of a query.
    ''' </summary>
    Private Function DTShowBrowse(sender As Control, dt As DataTable) As Boolean
        Dim Choice As Boolean
        Dim xGridStyle = New XElement(XElement.Parse(CType(Controls.Item("GridStyle"), Label).Tag))
        Dim browse As New ETL.ETLBrowse()
        browse.ShowInTaskbar = False
        browse.ShowBrowse(sender, xGridStyle, dt)
        browse.Dispose()
        Dim XeleTag = New XElement(XElement.Parse(sender.Tag.ToString))
        Choice = XeleTag.Element("Browse").Attribute("choice").Value = "true"
        Return Choice
    End Function
    ''' <summary>
    ''' Offers four fixed person types in one column named Pessoa. PosPessoa has cases for Jurídica,
    ''' Física and Estrangeira; Liberal falls to its Case Else.
    ''' </summary>
    Private Function ShowPessoa(sender As Control) As Boolean
        Dim dt As New DataTable
        dt.Columns.Add("Pessoa", GetType(String))
        dt.Rows.Add(New String() {"Jurídica"})
        dt.Rows.Add(New String() {"Física"})
        dt.Rows.Add(New String() {"Liberal"})
        dt.Rows.Add(New String() {"Estrangeira"})
        Return DTShowBrowse(sender, dt)
    End Function
    ''' <summary>
    ''' The Tag XML's notify attribute names the sibling that receives the chosen path. Cancelling
    ''' the dialog leaves that sibling's text unchanged.
    ''' </summary>
    Private Function ShowFolder(sender As Galdenix.Button) As Boolean
        Dim xlabel = New XElement(XElement.Parse(sender.Tag))

        Cursor.Current = Cursors.WaitCursor
        Dim folderDlg As New FolderBrowserDialog
        Dim Folder As String = ""

        folderDlg.RootFolder = Environment.SpecialFolder.MyComputer
        Dim dResp As DialogResult = folderDlg.ShowDialog()

        If (dResp = DialogResult.OK) Then
            sender.Parent.Controls(xlabel.@notify).Text = folderDlg.SelectedPath
        End If

        Return Folder = ""
    End Function
    ''' <summary>
    ''' Attachments need a saved record, so an empty ColaboradorNr only shows a message. Anexos is
    ''' the default form instance; disposing it after the dialog means the next use gets a fresh
    ''' instance.
    ''' </summary>
    Private Sub ShowAnexos()
        If Me.Controls.Item("ColaboradorNr").Text <> "" Then
            Anexos.ShowDialog(Me)
            Anexos.Dispose()
            Me.Controls("Colaborador").Focus()
        Else
            MessageBox.Show("Necessário gravar Colaborador antes de anexar arquivos.", "Anexo", MessageBoxButtons.OK)
            Me.ActiveControl.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Fills the Anexos default instance before it is shown: the caption with name and number, the
    ''' Browse and Get elements copied from ResponseAnexo into its Form tag, and the key fields. A
    ''' dispose in ShowAnexos discards all of this, so it must be written again for each showing.
    ''' </summary>
    Private Sub RequestAnexo()
        Anexos.Controls.Item("lbCaption").Text = String.Format("Colaborador {0} - {1}", Me.Controls.Item("Colaborador").Text, Me.Controls.Item("ColaboradorNr").Text)
        Dim Xele = XElement.Parse(Me.Controls.Item("ResponseAnexo").Tag.ToString)
        Dim xAle = XElement.Parse(Anexos.Controls.Item("Form").Tag.ToString)
        ' The XElement copy constructor is used, so the source elements stay in ResponseAnexo's
        ' Tag and the copies are attached to the Anexos tag.
        xAle.Add({
                 New XElement(Xele.Element("Browse")),
                 New XElement(Xele.Element("Get"))
                 })
        Anexos.Controls.Item("Form").Tag = xAle.ToString
        Anexos.Controls.Item("Form").Text = Me.Name
        Anexos.Controls.Item("ChaveSerie").Text = "0"
        Anexos.Controls.Item("ChaveNr").Text = FragsComps.KeyBoard.FormataDados(Me.Controls.Item("ColaboradorNr").Text, "N0", "Decimal", ".")
    End Sub

    ''' <summary>
    ''' A hidden or disabled control can't take focus, so the choice of a replacement is handed to
    ''' AGEControls.SetFocusFound.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Select Case True
            Case sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                AGEControls.SetFocusFound(sender)
        End Select
    End Sub
    ''' <summary>
    ''' Looks only at TextBox and Label controls whose nullvalue is 0 or 1, and returns True if any
    ''' of them holds an ErrorProvider message. With showmsg the first message is shown under the
    ''' control's caption. Focus moves only when that control is a TextBox, since labels can't take
    ''' input.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim NTE = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0", "1"}, "[")
        Dim Item = NTE.Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim Exists = Item IsNot Nothing
        If Exists And showmsg Then
            MessageBox.Show(Noticia.GetError(Item), OForm.XETag.Caption(Item), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf Item Is TextBox Then
                FocusControl(Item)
            End If
        End If
        Return Exists
    End Function
    ''' <summary>
    ''' Builds "alignment,padding" from the error attribute followed by the defaults ",3,2". An
    ''' empty attribute gives ",3,2", trimmed to "3,2": alignment 3, which is MiddleRight in
    ''' ErrorIconAlignment, and padding 2. An attribute "1,5" gives "1,5,3,2", so 1 and 5 are used
    ''' and the defaults are ignored.
    ''' </summary>
    Private Sub ShowNoticia(sender As Object, msg As Object)
        Dim tag As String = OForm.XETag.Attribute(sender, "error") & ",3,2"
        tag = tag.TrimStart(",")
        Dim Angle() As String = tag.Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(Angle(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(Angle(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function

    ''' <summary>
    ''' Finds the first required text box left empty, tagged with nullvalue 0. Checks run in a fixed
    ''' order: top-level boxes, the commercial and logistics address panels, then the team, client
    ''' and supplier panels, the last three only when their Eh box is checked. It reports and
    ''' focuses that box, and returns True if one was found.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim Exists As Boolean = False
        Dim EhCli As Galdenix.Check = Controls.Find("EhCliente", True).FirstOrDefault
        Dim EhFor As Galdenix.Check = Controls.Find("EhFornecedor", True).FirstOrDefault
        Dim EhEqp As Galdenix.Check = Controls.Find("EhEquipe", True).FirstOrDefault

        Dim itens = OForm.XETag.ControlsEntry(Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[")
        Dim Item = itens.Where(Function(X) X.Text = "").FirstOrDefault
        Exists = Item IsNot Nothing

        ' The outer Do runs once, since it is forced to end below; it lets the later checks be
        ' skipped as soon as Item is found.
        Do While Not Exists
            For Each sPanel As String In {"dkComercial", "dkLogistica"}
                Dim itenA = OForm.XETag.ControlsEntry(Controls.Item("dkEndereco").Controls.Item(sPanel).Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[")
                Item = itenA.Where(Function(X) X.Text = "").FirstOrDefault
                Exists = Item IsNot Nothing
                If Exists Then
                    Exit For
                End If
            Next
            ' Each inner Do with Exit Do works as an If: at most one pass, and only when nothing
            ' is missing yet and the panel's box is checked.
            Do While Not Exists And EhEqp.Checked
                Dim itenE = OForm.XETag.ControlsEntry(Controls.Item("dkEquipe").Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[")
                Item = itenE.Where(Function(X) X.Text = "").FirstOrDefault
                Exists = Item IsNot Nothing
                Exit Do
            Loop
            Do While Not Exists And EhCli.Checked
                Dim itenC = OForm.XETag.ControlsEntry(Controls.Item("dkColaborador").Controls.Item("dkCliente").Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[")
                Item = itenC.Where(Function(X) X.Text = "").FirstOrDefault
                Exists = Item IsNot Nothing
                Exit Do
            Loop
            Do While Not Exists And EhFor.Checked
                Dim itenF = OForm.XETag.ControlsEntry(Controls.Item("dkColaborador").Controls.Item("dkFornecedor").Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[")
                Item = itenF.Where(Function(X) X.Text = "").FirstOrDefault
                Exists = Item IsNot Nothing
                Exit Do
            Loop
            ' Forces the outer loop to end after a single pass. That is why Exists is computed
            ' again from Item below.
            Exists = True
        Loop

        Exists = Item IsNot Nothing
        If Exists Then
            ' For a box inside a Panel, the panel's text is put before the caption in the message
            ' title, so fields that share a caption in both address panels can be told apart.
            If Item.Parent.[GetType] Is GetType(Panel) Then
                MessageBox.Show("Necessário informar.", Item.Parent.Text & " " & OForm.XETag.Caption(Item), MessageBoxButtons.OK, MessageBoxIcon.None)
            Else
                MessageBox.Show("Necessário informar.", OForm.XETag.Caption(Item), MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
            FocusControl(Item)
        End If
        Return Exists
    End Function
    ''' <summary>
    ''' Resets the form to a blank record. Validation handlers are taken off the active box first,
    ''' so the reset does not validate the text it is throwing away, and put back afterwards. The
    ''' tabs, person type and brVisoes marker then return to their starting state. With focus, the
    ''' last visible, enabled, tab-stop text box among the form's direct children takes focus.
    ''' </summary>
    Private Sub CancelInput(Optional focus As Boolean = True)
        Dim ctr = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        PositionLoad()
        If ctr IsNot Nothing Then
            RestoreTextValidating(ctr)
        End If
        InitPessoa()
        ' Moves the marker back to the client button, whichever tab PositionLoad chose.
        With Me.Controls("dkColaborador")
            .Controls("brVisoes").Top = .Controls("opCliente").Top
        End With
        If focus Then
            Controls.OfType(Of TextBox).Where(Function(c) c.Visible And c.Enabled And c.TabStop = True).LastOrDefault.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Clears the messages on both document fields together, since PosCNPJCPF and PosIERG judge
    ''' them as a pair.
    ''' </summary>
    Private Function ClearDoc(sender As Control) As Boolean
        Noticia.SetError(Controls.Item("CNPJCPF"), "")
        Noticia.SetError(Controls.Item("IERG"), "")
        Return True
    End Function
    ''' <summary>
    ''' Validates CNPJCPF against the check rules of the current person type: CNPJ for jurídica, CPF
    ''' for física; any other type passes. A failure sets a message such as "CPF 123, inválido.".
    ''' </summary>
    Private Function PosCNPJCPF(sender As TextBox) As Boolean
        Dim Subject As Boolean = False
        Dim Doc As String = ""
        Noticia.SetError(sender, "")
        Select Case Me.Controls.Item("Pessoa").Text.ToLower
            Case "jurídica"
                Doc = "CNPJ "
                Subject = ODocs.Funcs.IsCnpj(sender.Text)
            Case "física"
                Doc = "CPF "
                Subject = ODocs.Funcs.IsCpf(sender.Text)
            Case Else
                Subject = True
        End Select

        If Not Subject Then
            ShowNoticia(sender, Doc & sender.Text & ", inválido.")
        ElseIf Me.Controls.Item("IERG").Text <> "" And Me.Controls.Item("dkEndereco").Controls.Item("dkComercial").Controls.Item("UFC").Text <> "" Then
            Subject = OForm.Funcs.ReadTable(Me.Controls.Item("IERG"))
        End If
        Return Subject
    End Function
    ''' <summary>
    ''' Passes only when the record already has a number equal to the found owner's, dt's first
    ''' cell. A new record with an empty ColaboradorNr always fails once a row came back. For
    ''' example, the form holds 15 and the row says 22, so IERG gets "... pertencem ao Colaborador
    ''' nº 22". dt must contain at least one row.
    ''' </summary>
    Private Function PosIERG(sender As TextBox, dt As DataTable) As Boolean
        Dim Result As Boolean = False
        Noticia.SetError(sender, "")
        Select Case True
            Case Me.Controls.Item("ColaboradorNr").Text = ""
            Case Not (CDec(Me.Controls.Item("ColaboradorNr").Text) = dt.Rows(0)(0))
            Case Else
                Result = True
        End Select
        If Not Result Then
            Dim msg As String = Me.Controls.Item("lcnpj").Text & " " & Me.Controls.Item("CNPJCPF").Text &
                " e " & Me.Controls.Item("lie").Text & " " & sender.Text &
                " pertencem ao Colaborador nº " & dt.Rows(0)(0).ToString
            ShowNoticia(sender, msg)
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Clears IERG's message and, when it is empty, puts back its defaultvalue. The dt argument is
    ''' not read, which is why callers pass an empty table.
    ''' </summary>
    Private Function PosxIERG(sender As TextBox, dt As DataTable) As Boolean
        Dim Paisc As Control = Controls.Find("Paisc", True).FirstOrDefault
        Dim Ufc As Control = Controls.Find("UFC", True).FirstOrDefault
        Noticia.SetError(sender, "")
        If sender.Text = "" Then sender.Text = OForm.XETag.Attribute(sender, "defaultvalue")
        Return True
    End Function
    ''' <summary>
    ''' The owner is compared as text, so the number must appear in the same form in the row and in
    ''' ColaboradorNr. For a new record with an empty ColaboradorNr, any row found counts as a
    ''' conflict.
    ''' </summary>
    Private Function PosIM(sender As TextBox, dt As DataTable) As Boolean
        Dim Result As Boolean = True
        Noticia.SetError(sender, "")
        If dt.Rows(0)("XColaboradorNr").ToString() <> Me.Controls.Item("ColaboradorNr").Text Then
            ShowNoticia(sender, "Inscrição Municipal " & sender.Text & " pertence ao Colaborador nº " & dt.Rows(0)("XColaboradorNr").ToString())
            Result = False
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Same owner check as PosIM, applied to the tax exemption registration.
    ''' </summary>
    Private Function PosZFMALC(sender As TextBox, dt As DataTable) As Boolean
        Dim Result As Boolean = True
        Noticia.SetError(sender, "")
        If dt.Rows(0)("XColaboradorNr").ToString() <> Me.Controls.Item("ColaboradorNr").Text Then
            ShowNoticia(sender, "Registro Isenção Fiscal " & sender.Text & " pertence ao Colaborador nº " & dt.Rows(0)("XColaboradorNr").ToString())
            Result = False
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Re-runs the table read bound to ColaboradorNr.
    ''' </summary>
    Private Function EscCNPJCPF(sender As Control) As Boolean
        OForm.Funcs.ReadTable(Me.Controls("ColaboradorNr"))
        Return True
    End Function
    ''' <summary>
    ''' The commercial address is a chain: country, state (UFC), municipality, street, address.
    ''' Changing one link clears the links below it through ClearComercial. Each Esc method copies
    ''' the cell named like the sender from the picked grid row.
    ''' </summary>
    Private Function EscPaisC(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        ClearComercial(sender.Parent.Controls("UFC"))
        Return True
    End Function
    ''' <summary>
    ''' Each Pos method in the chain takes the first column of the first row as the corrected text,
    ''' then clears the next link down.
    ''' </summary>
    Private Function PosPaisC(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(0)
        ClearComercial(sender.Parent.Controls("UFC"))
        Return True
    End Function
    ''' <summary>
    ''' A state change also restores IERG's defaultvalue if it is empty, so IERG is refilled when
    ''' the state changes.
    ''' </summary>
    Private Function EscUFC(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        PosxIERG(Me.Controls("IERG"), New DataTable)
        ClearComercial(sender.Parent.Controls("Municipioc"))
        Return True
    End Function
    Private Function PosUFC(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(0)
        PosxIERG(Me.Controls("IERG"), New DataTable)
        ClearComercial(sender.Parent.Controls("Municipioc"))
        Return True
    End Function
    Private Function EscMunicipioC(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        ClearComercial(sender.Parent.Controls("Logradouroc"))
        Return True
    End Function
    ''' <summary>
    ''' Unlike the other links, the municipality row also supplies its number into the hidden
    ''' MunicipioNrc, read by column name.
    ''' </summary>
    Private Function PosMunicipioC(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0).Item(sender.Name)
        sender.Parent.Controls("MunicipioNrc").Text = dt.Rows(0).Item("MunicipioNrc")
        ClearComercial(sender.Parent.Controls("Logradouroc"))
        Return True
    End Function

    ''' <summary>
    ''' No row is needed here; choosing a street only clears the address below it.
    ''' </summary>
    Private Function EscLogradouroC(sender As Control) As Boolean
        ClearComercial(sender.Parent.Controls("Enderecoc"))
        Return True
    End Function
    Private Function PosLogradouroc(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(0)
        ClearComercial(sender.Parent.Controls("Enderecoc"))
        Return True
    End Function

    ''' <summary>
    ''' The logistics address repeats the commercial chain on its own panel and clears through
    ''' ClearLogistica.
    ''' </summary>
    Private Function EscPaise(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        ClearLogistica(sender.Parent.Controls("UFE"))
        Return True
    End Function
    Private Function PosPaisE(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(0)
        ClearLogistica(sender.Parent.Controls("UFE"))
        Return True
    End Function
    Private Function EscUFE(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        ClearLogistica(sender.Parent.Controls("Municipioe"))
        Return True
    End Function
    Private Function PosUFE(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0)(0)
        ClearLogistica(sender.Parent.Controls("Municipioe"))
        Return True
    End Function
    Private Function EscMunicipioe(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        ClearLogistica(sender.Parent.Controls("Logradouroe"))
        Return True
    End Function
    ''' <summary>
    ''' Also copies the municipality number into MunicipioNre by column name.
    ''' </summary>
    Private Function PosMunicipioe(sender As TextBox, dt As DataTable) As Boolean
        sender.Text = dt.Rows(0).Item(sender.Name)
        sender.Parent.Controls("MunicipioNre").Text = dt.Rows(0).Item("MunicipioNre")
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
    ''' Loads a found record. Pessoa is set and PosPessoa run before DRControls, because PosPessoa
    ''' blanks the document fields; in the other order it would wipe the values just loaded. The
    ''' team panel, tabs and, for clients, the credit figures follow from the loaded values.
    ''' </summary>
    Private Function PosColaboradorNr(sender As TextBox, dt As DataTable) As Boolean
        Me.Controls.Item("Pessoa").Text = dt.Rows(0).Item("Pessoa")
        PosPessoa(sender)
        OForm.Funcs.DRControls(dt.Rows(0), Me)
        ShowEquipe(Me.Controls.Item("dkEquipe").Controls("EhEquipe"))
        PositionLoad()

        ' EhCliente comes from the row as a value that converts to 1 for clients; ControlaCredito
        ' is passed the same way.
        If CInt(dt.Rows(0).Item("EhCliente")) = 1 Then
            CalCreditoCli(dt.Rows(0).Item("ControlaCredito"))
        End If
        Return True
    End Function
    ''' <summary>
    ''' Opens the client tab when EhCliente is checked, otherwise the supplier tab when EhFornecedor
    ''' is, and falls back to the client tab. The commercial address tab is always opened as well.
    ''' </summary>
    Private Sub PositionLoad()
        With Me.Controls.Item("dkColaborador")
            Select Case True
                Case CType(.Controls.Item("EhCliente"), Galdenix.Check).Checked
                    ShowCliFor(CType(.Controls("opCliente"), Galdenix.Button))
                Case CType(.Controls.Item("EhFornecedor"), Galdenix.Check).Checked
                    ShowCliFor(CType(.Controls("opFornecedor"), Galdenix.Button))
                Case Else
                    ShowCliFor(CType(.Controls("opCliente"), Galdenix.Button))
            End Select
        End With
        ShowEndereco(CType(Me.Controls.Item("dkEndereco").Controls("EComercial"), Galdenix.Button))
    End Sub
    ''' <summary>
    ''' ProdTabela is checked and enabled only while a price table is filled in, and turns off and
    ''' locks as soon as the field is empty.
    ''' </summary>
    Private Function posTabelaPreco(sender As TextBox) As Boolean
        Dim Corrent = (sender.Text = "")
        CType(sender.Parent.Controls.Item("ProdTabela"), Galdenix.Check).Checked = Not Corrent
        CType(sender.Parent.Controls.Item("ProdTabela"), Galdenix.Check).Enabled = Not Corrent
        Return True
    End Function
    ''' <summary>
    ''' Relabels and enables the document fields for the chosen person type, and sets the CNPJCPF
    ''' mask and the characters stripped from it. Every branch ends by blanking all five document
    ''' fields, so any change of type discards documents already typed.
    ''' </summary>
    Private Function PosPessoa(sender As TextBox) As Boolean
        Dim Contrib As Galdenix.Check = Me.Controls.Item("ContribuinteICMS")
        Me.Controls("Regime").Enabled = True
        Me.Controls("contribuinteicms").Enabled = True
        Select Case Me.Controls.Item("Pessoa").Text.ToLower
            ' An empty type is treated as jurídica.
            Case "", "jurídica"
                Me.Controls.Item("lcnpj").Text = "CNPJ"
                Me.Controls.Item("lrs").Text = "Razão Social"
                Me.Controls.Item("lnc").Text = "Nome Fantasia"
                Me.Controls.Item("lie").Text = "Inscrição Estadual"
                Me.Controls("IM").Enabled = True
                Me.Controls("ZFMALC").Enabled = True
                Me.Controls("IERG").Enabled = True
                Me.Controls("STProtocolo").Enabled = True
                Contrib.Enabled = True
                ' The CNPJ mask holds 14 digits, the CPF mask below 11; unformat lists the mask
                ' characters removed before storage.
                OForm.XETag.SetAttribute(Me.Controls.Item("CNPJCPF"), "format", "##.###.###/####-##")
                OForm.XETag.SetAttribute(Me.Controls.Item("CNPJCPF"), "unformat", "./-")
            Case "física"
                Me.Controls.Item("lcnpj").Text = "CPF"
                Me.Controls.Item("lrs").Text = "Nome Completo"
                Me.Controls.Item("lnc").Text = "Apelido"
                Me.Controls.Item("lie").Text = "RG / Inscrição Estadual"
                Me.Controls("IERG").Enabled = True
                Me.Controls("IM").Enabled = False
                Me.Controls("ZFMALC").Enabled = False
                Me.Controls("STProtocolo").Enabled = False
                Contrib.Enabled = True
                OForm.XETag.SetAttribute(Me.Controls.Item("CNPJCPF"), "format", "###.###.###-##")
                OForm.XETag.SetAttribute(Me.Controls.Item("CNPJCPF"), "unformat", ".-")
            ' Foreign persons are set to crtnr "5" and the "Não Contribuinte" regime, with the
            ' contributor box unchecked and locked, so none of the Brazilian registrations apply.
            Case "estrangeira"
                Me.Controls.Item("lcnpj").Text = "ID"
                Me.Controls.Item("lrs").Text = "Nome Completo"
                Me.Controls.Item("lnc").Text = "Apelido"
                Me.Controls.Item("lie").Text = "RG / Inscrição Estadual"
                Me.Controls.Item("IERG").Text = ""
                Me.Controls.Item("crtnr").Text = "5"
                Me.Controls.Item("Regime").Text = "Não Contribuinte"
                CType(Me.Controls.Item("Contribuinteicms"), Galdenix.Check).Checked = False
                Me.Controls("Regime").Enabled = False
                Me.Controls("contribuinteicms").Enabled = False
                Me.Controls("IERG").Enabled = False
                Me.Controls("IM").Enabled = False
                Me.Controls("ZFMALC").Enabled = False
                Me.Controls("STProtocolo").Enabled = False
                Contrib.Enabled = False
                OForm.XETag.SetAttribute(Me.Controls.Item("CNPJCPF"), "format", "")
                OForm.XETag.SetAttribute(Me.Controls.Item("CNPJCPF"), "unformat", "")
            ' Reached by Liberal and any other type: a free "Código" with no mask, and IERG
            ' cleared and locked.
            Case Else
                Me.Controls.Item("lcnpj").Text = "Código"
                Me.Controls.Item("lrs").Text = "Nome Completo"
                Me.Controls.Item("lnc").Text = "Nome Fantasia"
                Me.Controls.Item("lie").Text = "RG / Inscrição Estadual"
                Me.Controls("IM").Enabled = False
                Me.Controls("ZFMALC").Enabled = False
                Me.Controls.Item("IERG").Text = ""
                Me.Controls("IERG").Enabled = False
                Me.Controls("STProtocolo").Enabled = False
                Contrib.Enabled = False
                OForm.XETag.SetAttribute(Me.Controls.Item("CNPJCPF"), "format", "")
                OForm.XETag.SetAttribute(Me.Controls.Item("CNPJCPF"), "unformat", "")
        End Select
        Me.Controls.Item("CNPJCPF").Text = ""
        Me.Controls.Item("IERG").Text = ""
        Me.Controls.Item("IM").Text = ""
        Me.Controls.Item("ZFMALC").Text = ""
        Me.Controls.Item("STProtocolo").Text = ""
        Return True
    End Function
    ''' <summary>
    ''' Appends the current year to the typed text, so whether a leap-day entry passes depends on
    ''' the current year. IsDate follows the machine's date settings.
    ''' </summary>
    Private Function PosAniversario(sender As TextBox) As Boolean
        Return IsDate(sender.Text & "/" & Year(Now))
    End Function
    ''' <summary>
    ''' Resets the form only when the field's tag attribute is non-empty, and leaves focus where it
    ''' is.
    ''' </summary>
    Private Function ClearColaborador(ctrl As Control) As Boolean
        If OForm.XETag.Attribute(ctrl, "tag") = "" Then
            Return True
        End If
        CancelInput(False)
        Return True
    End Function
    ''' <summary>
    ''' Balance equals limit minus amount used. With limit 1000 and 250 used the balance is 750.
    ''' When credit is not controlled, the used amount stays 0 and the balance equals the limit.
    ''' </summary>
    Private Sub CalCreditoCli(ControlaCredito As Integer)
        Dim Lim As Decimal = 0
        Dim Utiliz As Decimal = 0
        Dim Saldo As Decimal = 0
        If ControlaCredito = 1 Then
            Utiliz = Financeira.Credito.GetCliCredUtilizado(Controls.Item("ColaboradorNr").Text)
        End If
        ' A limit that doesn't parse leaves Lim at 0, so any used amount shows a negative balance.
        Decimal.TryParse(Controls("dkColaborador").Controls("dkCliente").Controls("LimiteCredito").Text, Lim)
        Saldo = Lim - Utiliz
        ' The number of decimals comes from curDec.Total. TriState.False for parentheses shows
        ' negatives with a minus sign.
        Controls("dkColaborador").Controls("dkCliente").Controls("LimiteUtilizado").Text = FormatNumber(Utiliz, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault)
        Controls("dkColaborador").Controls("dkCliente").Controls("LimiteSaldo").Text = FormatNumber(Saldo, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault)
    End Sub
    ''' <summary>
    ''' Clears every sibling whose relation contains the given control's relation, which includes
    ''' the given control itself, and always clears CEPC. If the relation comes back empty, every
    ''' sibling matches, because any string contains the empty string.
    ''' </summary>
    Private Function ClearComercial(sender As Control) As Boolean
        Dim Tags As String = OForm.XETag.Attribute(sender, "relation")
        Dim InRelation = Function(C As Control) OForm.XETag.Attribute(C, "relation").Contains(Tags)
        Dim list = sender.Parent.Controls.OfType(Of Control).Where(InRelation).ToList
        OForm.Controls.ClearControls(list)
        sender.Parent.Controls("CEPC").Text = ""
        Return True
    End Function
    ''' <summary>
    ''' Logistics version of ClearComercial; clears CEPE instead.
    ''' </summary>
    Private Function ClearLogistica(sender As Control) As Boolean
        Dim Tags As String = OForm.XETag.Attribute(sender, "relation")
        Dim InRelation = Function(C As Control) OForm.XETag.Attribute(C, "relation").Contains(Tags)
        Dim list = sender.Parent.Controls.OfType(Of Control).Where(InRelation).ToList
        OForm.Controls.ClearControls(list)
        sender.Parent.Controls("CEPE").Text = ""
        Return True
    End Function
    ''' <summary>
    ''' Sets IERG's nullvalue to 0 when checked and 1 otherwise. ExistNullValue collects required
    ''' boxes by nullvalue 0, so this moves IERG into or out of the required set.
    ''' </summary>
    Private Function PosContribuinte(sender As Galdenix.Check) As Boolean
        OForm.XETag.SetAttribute(Me.Controls("IERG"), "nullvalue", IIf(sender.Checked, 0, 1))
        Return True
    End Function
    ''' <summary>
    ''' After a CEP lookup, focusfound is set to the handle of the next field: the street when no
    ''' street code came back, otherwise the street number.
    ''' </summary>
    Private Function PosCEPC(sender As TextBox) As Boolean
        With sender.Parent
            Dim CodLogc As String = .Controls("CodLogc").Text
            OForm.XETag.SetAttribute(sender, "focusfound", IIf(CodLogc = "", .Controls("LogradouroC").Handle.ToString, .Controls("Numeroc").Handle.ToString))
        End With
        Return True
    End Function
    ''' <summary>
    ''' Logistics version of PosCEPC.
    ''' </summary>
    Private Function PosCEPE(sender As TextBox) As Boolean
        With sender.Parent
            Dim CodLoge As String = .Controls("CodLoge").Text
            OForm.XETag.SetAttribute(sender, "focusfound", IIf(CodLoge = "", .Controls("Logradouroe").Handle.ToString, .Controls("Numeroe").Handle.ToString))
        End With
        Return True
    End Function
    ''' <summary>
    ''' Validates the focused text box before a save. On success its message is cleared; on failure
    ''' its text goes back to the value stored in its tag attribute. No active control, or one that
    ''' is not a TextBox, counts as valid.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim Result As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.[GetType]() Is GetType(TextBox)
                Result = OForm.Funcs.VDActiveControl(Me.ActiveControl)
                If Result Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return Result
    End Function
    ''' <summary>
    ''' Prepares the form before the checks run: user and time stamps, team snapshot, the IERG
    ''' default and the logistics copy. Then it stops at the first failing check.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        If Not DBSQL.Funcs.CheckConnect() Then Return False

        Dim Result As Boolean = False
        SetUSer()
        equipe = CType(Me.Controls("dkEquipe").Controls("EhEquipe"), Galdenix.Check).Checked
        ' FindControlByName returns a window handle, turned back into the control here.
        Dim VendedorNr As TextBox = Control.FromHandle(OForm.Funcs.FindControlByName(Me, "VendedorNr"))
        Dim CompradorNr As TextBox = Control.FromHandle(OForm.Funcs.FindControlByName(Me, "CompradorNr"))
        ' A team member gets nullvalue 1 on both fields, taking them out of the set of required
        ' boxes. An empty value is later filled with the collaborator's own number in InsertForm
        ' or EditForm.
        OForm.XETag.SetAttribute(VendedorNr, "nullvalue", Convert.ToInt32(equipe))
        OForm.XETag.SetAttribute(CompradorNr, "nullvalue", Convert.ToInt32(equipe))
        PosxIERG(Me.Controls("IERG"), New DataTable)
        ' The copy into an empty logistics address must happen before ExistNullValue, or those
        ' fields would count as missing.
        VDELogistica()
        ' Order matters: the active field is validated first, then required boxes, then leftover
        ' messages; each later check runs only if the earlier ones passed.
        Select Case True
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else
                Return True
        End Select
        Return Result
    End Function
    ''' <summary>
    ''' UserCad and UserAlt get the logged-in user as defaultvalue. Both timestamps use the same
    ''' day-first format with milliseconds, from two separate readings of Now.
    ''' </summary>
    Private Sub SetUSer()
        For Each Item As String In {"UserCad", "UserAlt"}
            OForm.XETag.SetAttribute(Me.Controls(Item), "defaultvalue", ETL.[Global].keyUserNr.ToString)
        Next
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' Saves the record and returns the row count. The order is: require client or supplier data,
    ''' require at least one role for a team member, run VDDataEntry, then insert when there is no
    ''' number yet, or edit. A message is shown if any, the error text is logged, and on success the
    ''' form is reset.
    ''' </summary>
    Private Function UPDateForm() As Integer
        Dim RetUPDate As (ret As Integer, msg As String, snd As String) = (0, "", "")
        Dim DoType As (Cliente As Boolean, Fornecedor As Boolean) = (False, False)
        ' VDCliFor also checks or unchecks EhCliente and EhFornecedor to match the data.
        ' ExistNullValue reads those boxes later, so this call must come before VDDataEntry.
        DoType = VDCliFor()
        If DoType.Cliente = False And DoType.Fornecedor = False Then
            MessageBox.Show("Necessário informar dados de Cliente ou de Fornecedor.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Controls("Pessoa").Focus()
            Return 0
        End If
        ' A team member must be allowed to sell, buy or produce; with none checked, the save stops
        ' before any validation.
        With Me.Controls("dkEquipe")
            If CType(.Controls("EhEquipe"), Galdenix.Check).Checked Then
                If Not (CType(.Controls("vender"), Galdenix.Check).Checked) And
                   Not (CType(.Controls("comprar"), Galdenix.Check).Checked) And
                   Not (CType(.Controls("Produzir"), Galdenix.Check).Checked) Then

                    MessageBox.Show("Necessário definir se membro da equipe esta habilitado a vender, compra ou produzir.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    .Controls("EhEquipe").Focus()
                    Return 0
                End If

            End If
        End With

        Select Case True
            Case Not VDDataEntry()
                Return RetUPDate.ret
            ' An empty number means a new record and goes to InsertForm; otherwise EditForm.
            Case Me.Controls.Item("ColaboradorNr").Text = "" : RetUPDate = InsertForm(DoType.Cliente, DoType.Fornecedor)
            Case Else : RetUPDate = EditForm(DoType.Cliente, DoType.Fornecedor)
        End Select
        'Salvar LOG
        If RetUPDate.snd <> "" Then DGCodes.AGESaveLog("Colaborador-UPDateForm", RetUPDate.msg, RetUPDate.snd)
        If RetUPDate.msg <> "" Then
            MessageBox.Show(RetUPDate.msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' Only a committed save clears the form and reopens the commercial address tab.
        If RetUPDate.ret > 0 Then
            CancelInput(True)
            ShowEndereco(CType(Me.Controls.Item("dkEndereco").Controls("EComercial"), Galdenix.Button))
        End If

        Return RetUPDate.ret

    End Function
    ''' <summary>
    ''' Copies the commercial address into the logistics panel only when every logistics text box is
    ''' empty; a partly filled logistics address is left as it is.
    ''' </summary>
    Private Sub VDELogistica()
        Dim dkLogistica As Panel = Me.Controls.Item("dkEndereco").Controls.Item("dkLogistica")
        If dkLogistica.Controls.OfType(Of TextBox).All(Function(X) X.Text = "") Then
            With Me.Controls.Item("dkEndereco").Controls.Item("dkComercial")
                For Each Item As Control In .Controls
                    ' Maps each commercial control to its logistics twin by trimming trailing C or
                    ' c and adding "E": UFC becomes UFE, CEPC becomes CEPE, Logradouroc becomes
                    ' LogradouroE. The string key lookup ignores case, so Logradouroe is found.
                    ' Every control in dkComercial, labels included, needs a twin or this line
                    ' throws. A name ending in two c's would lose both. Mono's ErrorProvider puts
                    ' its icon windows, controls without a Tag, beside the fields; they are no field.
                    If Item.Tag Is Nothing Then Continue For
                    dkLogistica.Controls(Item.Name.TrimEnd("C"c, "c"c) & "E").Text = Item.Text
                Next
            End With
        End If
    End Sub
    ''' <summary>
    ''' Decides from the data whether client and supplier rows are needed. A panel counts as filled
    ''' when any of its text boxes selected by the panel's insert attribute has text. Its Eh box is
    ''' set to match.
    ''' </summary>
    Private Function VDCliFor() As (Cliente As Boolean, Fornecedor As Boolean)
        Dim Result As (Cliente As Boolean, Fornecedor As Boolean) = (False, False)
        Dim CliPanel As Panel = Me.Controls("dkColaborador").Controls.Item("dkCliente")
        Dim itens = OForm.Controls.SelectCtrls(CliPanel.Controls.OfType(Of TextBox), "insert", False, {OForm.XETag.Attribute(CliPanel, "insert")})

        ' All returns True on an empty set, so a panel with no selected boxes counts as empty.
        Result.Cliente = itens.All(Function(X) X.Text = "")

        CType(CliPanel.Parent.Controls("EhCliente"), Galdenix.Check).Checked = Not Result.Cliente
        itens = Enumerable.Empty(Of Control)

        Dim ForPanel As Panel = Me.Controls.Item("dkColaborador").Controls.Item("dkFornecedor")
        itens = OForm.Controls.SelectCtrls(ForPanel.Controls.OfType(Of TextBox), "insert", False, {OForm.XETag.Attribute(ForPanel, "insert")})

        Result.Fornecedor = itens.All(Function(X) X.Text = "")
        CType(ForPanel.Parent.Controls("EhFornecedor"), Galdenix.Check).Checked = Not Result.Fornecedor
        itens = Enumerable.Empty(Of Control)
        ' Result held "is empty", so it is negated to return "has data".
        Return (Not Result.Cliente, Not Result.Fornecedor)

    End Function
    ''' <summary>
    ''' Inserts the collaborator and, when flagged, its client and supplier rows in one transaction,
    ''' so a failure at any stage rolls back all of them. RT records the stage reached, for the
    ''' error message.
    ''' </summary>
    Private Function InsertForm(boCli As Boolean, boFor As Boolean) As (ret As Integer, msg As String, snd As String)
        Dim result As (ret As Integer, msg As String, snd As String) = (0, "", "")
        '-- Colaborador
        Dim Its = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", ".u-"})
        Dim Pars As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Its, Pars, False)

        ' For controls A and B with insert aliases x and y, this builds "Insert Into
        ' Colaborador(x,y) Values(@A,@B)", parameter names taken from the control names.
        Dim Qry = "Insert Into Colaborador("
        Dim Vls = ") Values("
        For Each Item As Control In Its
            Qry &= OForm.XETag.AliasIns(Item) & ","
            Vls &= "@" & Item.Name & ","
        Next
        Qry = Qry.TrimEnd(",")
        Vls = Vls.TrimEnd(",") & ")"

        '-- Cliente
        Dim QueryCli As String = ""
        Dim CliPars As New List(Of SqlParameter)
        If boCli Then
            QueryCli = QryCliente(CliPars)
        End If

        '-- Fornecedor
        Dim QueryFor As String = ""
        Dim ForPars As New List(Of SqlParameter)
        If boFor Then
            QueryFor = QryFornecedor(ForPars)
        End If

        Dim CmdText As String


        ' One batch looks for an existing row with the same CNPJCPF and IERG joined together. If
        ' none is found it inserts and returns the new identity; otherwise it returns a message
        ' naming the owner. @CNPJCPF and @IERG must therefore be among the selected parameters.
        CmdText = "Declare @ret as Decimal;" & CHR(13)
        CmdText &= "Select @ret=ColaboradorNr From Colaborador Where Concat(CNPJCPF,IERG)=Concat(@CNPJCPF,@IERG)" & CHR(13)
        CmdText &= "if @ret Is null begin " & CHR(13) & Qry & Vls & CHR(13)
        CmdText &= "  SELECT SCOPE_IDENTITY() ret end " & CHR(13)
        CmdText &= " else Select Concat('CNPJ/CPF e IE/RG pertence ao Colaborador nº ',@ret) ret "

        Dim RT As String = "colaborador"
        Using TRANSACT = ETL.[Global].SQLConnect.BeginTransaction

            Try
                Dim CMD As New SqlCommand
                CMD.CommandText = CmdText
                CMD.Connection = ETL.[Global].SQLConnect
                CMD.Transaction = TRANSACT

                Using DBCMD As SqlCommand = CMD
                    DBCMD.Parameters.AddRange(Pars.ToArray)

                    ' A numeric result is the new identity; any other result is the duplicate
                    ' message.
                    Dim ScalarRet = DBCMD.ExecuteScalar
                    Select Case True
                        Case IsNumeric(ScalarRet)
                            result.ret = 1
                            Me.Controls("ColaboradorNr").Text = CDec(ScalarRet)
                            ' Clear detaches the parameters; a SqlParameter can belong to only one
                            ' command collection at a time, so the command is emptied before each
                            ' reuse.
                            DBCMD.Parameters.Clear()
                            ' The While with Exit While works as an If: a single pass, only when
                            ' client data is present.
                            While boCli
                                If equipe Then
                                    ' For a team member, an empty seller is set to the new
                                    ' collaborator's own number.
                                    Dim Vendedor = CliPars.Find(Function(X) X.ParameterName = "@VendedorNr")
                                    If IsDBNull(Vendedor.Value) Then Vendedor.Value = CDec(ScalarRet)
                                End If
                                RT = "cliente"
                                DBCMD.CommandText = QueryCli

                                ' The new identity is added as @ColaboradorNr, which the client
                                ' statement's insert and update branches both use.
                                CliPars.Add(New SqlParameter("@ColaboradorNr", CDec(ScalarRet)))
                                DBCMD.Parameters.AddRange(CliPars.ToArray())
                                result.ret = DBCMD.ExecuteNonQuery()
                                If result.ret = 0 Then result.msg = "Não foi possível Inserir Cliente."
                                Exit While
                            End While
                            ' The supplier stage runs only when the client stage set no message.
                            If result.msg = "" Then
                                DBCMD.Parameters.Clear()
                                While boFor
                                    If equipe Then
                                        Dim Comprador = ForPars.Find(Function(X) X.ParameterName = "@CompradorNr")
                                        If IsDBNull(Comprador.Value) Then Comprador.Value = CDec(ScalarRet)
                                    End If
                                    RT = "fornecedor"
                                    DBCMD.CommandText = QueryFor
                                    ForPars.Add(New SqlParameter("@ColaboradorNr", CDec(ScalarRet)))
                                    DBCMD.Parameters.AddRange(ForPars.ToArray)
                                    result.ret = DBCMD.ExecuteNonQuery()
                                    If result.ret = 0 Then result.msg = "Não foi possível Inserir Fornecedor."
                                    Exit While
                                End While
                            End If
                            ' Clearing RT after every stage means a later exception is reported as
                            ' a database connection error.
                            RT = ""
                        Case Else
                            result.msg = ScalarRet.ToString
                    End Select
                End Using
            Catch ex As Exception
                ' Exceptions zero the count and keep the exception text for the log; the message
                ' depends on the stage RT had reached.
                result.ret = 0
                result.snd = "InsertForm-" & ex.Message
                Select Case RT
                    Case "colaborador" : result.msg = "Não foi possível Inserir Colaborador."
                    Case "cliente" : result.msg = "Não foi possível Inserir Cliente."
                    Case "fornecedor" : result.msg = "Não foi possível Inserir Fornecedor."
                    Case Else : result.msg = "Erro de conexão com Banco de Dados."
                End Select
            Finally
                ' A positive count commits and replaces any earlier message with the new number.
                ' Otherwise everything rolls back and ColaboradorNr is blanked, so the form stays
                ' in insert mode.
                If result.ret > 0 Then
                    TRANSACT.Commit()
                    result.msg = "Colaborador gravado com o nº " & Me.Controls("ColaboradorNr").Text
                Else
                    TRANSACT.Rollback()
                    Me.Controls("ColaboradorNr").Text = ""
                End If
            End Try
        End Using
        Return result
    End Function
    ''' <summary>
    ''' Updates the collaborator and upserts the client and supplier rows in one transaction, with
    ''' the same staging and rollback as InsertForm.
    ''' </summary>
    Private Function EditForm(boCli As Boolean, boFor As Boolean) As (ret As Integer, msg As String, snd As String)
        Dim result As (ret As Integer, msg As String, snd As String) = (0, "", "")
        '-- Colaborador
        Dim Pars As New List(Of SqlParameter)
        ' Pars holds only @ColaboradorNr; it is attached to every statement in turn, next to that
        ' statement's own parameters.
        Pars.Add(New SqlParameter("@ColaboradorNr", CDec(Me.Controls("ColaboradorNr").Text)))

        Dim Its = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", ".u+"})
        Dim InsPars As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Its, InsPars, False)

        Dim Qry As String = "UPDate Colaborador Set "
        For Each Item As Control In Its
            Qry &= OForm.XETag.AliasIns(Item) & "=@" & Item.Name & ","
        Next
        Qry = Qry.TrimEnd(",")
        Dim ClausulaWhere = " Where ColaboradorNr=@ColaboradorNr"

        Dim CmdText As String

        CmdText = "Declare @ret as Decimal;" & CHR(13)
        ' The duplicate check skips the record being edited, so saving it again with its own
        ' documents is not a conflict.
        CmdText &= "Select @ret=ColaboradorNr From Colaborador Where Concat(CNPJCPF,IERG)=Concat(@CNPJCPF,@IERG) and Not ColaboradorNr=@ColaboradorNr" & CHR(13)
        CmdText &= "if @ret Is null begin " & CHR(13) & Qry & ClausulaWhere & CHR(13)
        ' @@ROWCOUNT returns the rows updated. If the record no longer exists the result is 0, and
        ' the Finally rolls back.
        CmdText &= " Select @@ROWCOUNT ret end"
        CmdText &= " else Select Concat('CNPJ/CPF e IE/RG pertence ao Colaborador nº ',@ret) ret "


        Dim QueryCli As String = ""
        Dim QueryFor As String = ""
        Dim CliPars As New List(Of SqlParameter)
        Dim ForPars As New List(Of SqlParameter)
        If boCli Then
            QueryCli = QryCliente(CliPars)
        End If
        If boFor Then
            QueryFor = QryFornecedor(ForPars)
        End If
        Dim RT As String = "colaborador"
        Using TRANSACT = ETL.[Global].SQLConnect.BeginTransaction
            Try
                Dim CMD As New SqlCommand
                CMD.CommandText = CmdText
                CMD.Connection = ETL.[Global].SQLConnect
                CMD.Transaction = TRANSACT

                Using DBCMD As SqlCommand = CMD
                    DBCMD.Parameters.AddRange(InsPars.Concat(Pars).ToArray)
                    Dim ScalarRet = DBCMD.ExecuteScalar
                    Select Case True
                        Case IsNumeric(ScalarRet)
                            result.ret = CInt(ScalarRet)
                            DBCMD.Parameters.Clear()
                            While boCli
                                If equipe Then
                                    Dim Vendedor = CliPars.Find(Function(X) X.ParameterName = "@VendedorNr")
                                    If IsDBNull(Vendedor.Value) Then Vendedor.Value = CDec(Me.Controls("ColaboradorNr").Text)
                                End If
                                RT = "cliente"
                                DBCMD.CommandText = QueryCli
                                ' The same @ColaboradorNr parameter objects can be attached again
                                ' because Clear detached them from the earlier statement.
                                DBCMD.Parameters.AddRange(CliPars.Concat(Pars).ToArray)
                                result.ret = DBCMD.ExecuteNonQuery()
                                If result.ret = 0 Then result.msg = "Não foi possível Editar Cliente."
                                Exit While
                            End While
                            If result.msg = "" Then
                                DBCMD.Parameters.Clear()
                                While boFor
                                    If equipe Then
                                        Dim Comprador = ForPars.Find(Function(X) X.ParameterName = "@CompradorNr")
                                        If IsDBNull(Comprador.Value) Then Comprador.Value = CDec(Me.Controls("ColaboradorNr").Text)
                                    End If
                                    RT = "fornecedor"
                                    DBCMD.CommandText = QueryFor
                                    DBCMD.Parameters.AddRange(ForPars.Concat(Pars).ToArray)
                                    result.ret = DBCMD.ExecuteNonQuery()
                                    If result.ret = 0 Then result.msg = "Não foi possível Editar Fornecedor."
                                    Exit While
                                End While
                            End If
                            RT = ""
                        Case Else
                            result.msg = ScalarRet.ToString
                    End Select
                End Using
            Catch ex As Exception
                result.ret = 0
                result.snd = "EditForm-" & ex.Message
                Select Case RT
                    Case "colaborador" : result.msg = "Não foi possível Editar Colaborador."
                    Case "cliente" : result.msg = "Não foi possível Editar Cliente."
                    Case "fornecedor" : result.msg = "Não foi possível Editar Fornecedor."
                    Case Else : result.msg = "Erro de conexão com Banco de Dados."

                End Select
            Finally
                ' Any non-positive count, from a duplicate, an exception or a stage that changed
                ' no row, rolls back every stage.
                If result.ret > 0 Then
                    TRANSACT.Commit()
                Else
                    TRANSACT.Rollback()
                End If
            End Try
        End Using
        Return result
    End Function
    ''' <summary>
    ''' Fills CliPars, which the caller's list receives since List is a reference type, and returns
    ''' an upsert batch for the client row. The user and time fields come from the form's ".u-" and
    ''' ".u+" controls. The client and notes panel fields tagged ".cli+" feed both branches.
    ''' </summary>
    Private Function QryCliente(ByVal CliPars As List(Of SqlParameter)) As String

        Dim CliNotas As Panel = Me.Controls("dkColaborador").Controls("dkNotas")
        Dim CliPanel As Panel = Me.Controls("dkColaborador").Controls("dkCliente")
        Dim hue = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".u-", ".u+"})
        DBSQL.Funcs.CtrlsParameters(hue, CliPars, False)
        Dim qcli = OForm.Controls.SelectCtrls(CliPanel.Controls.OfType(Of Control).Concat(CliNotas.Controls.OfType(Of Control)), "insert", False, {".cli+"})
        DBSQL.Funcs.CtrlsParameters(qcli, CliPars, False)
        ' For a field LimiteCredito with alias X, the insert gains ",X" and ",@LimiteCredito", and
        ' the update gains "X=@LimiteCredito".
        Dim Qry As String = "Insert Into Cliente(ColaboradorNr,UserCad,Cadastrado"

        Dim Split = ") Values(@ColaboradorNr,@UserCad,@Cadastrado"
        Dim [Alias] As String = ""
        Dim QryUPDate As String = "UPDate Cliente Set UserAlt=@UserAlt,Atualizado=@Atualizado,"
        For Each Item As Control In qcli
            [Alias] = OForm.XETag.AliasIns(Item)
            Qry &= "," & [Alias]

            Split &= ",@" & Item.Name
            QryUPDate &= [Alias] & "=@" & Item.Name & ","

        Next
        Split &= ")"
        QryUPDate = QryUPDate.TrimEnd(",") & " Where ColaboradorNr=@ColaboradorNr"
        qcli = Enumerable.Empty(Of Control)


        ' The insert and the update use the same parameter names, so one list serves whichever
        ' branch SQL Server takes. ExecuteNonQuery returns the rows that branch changed.
        Dim QueryCli As String = String.Format("if Exists(Select 1 From Cliente Where ColaboradorNr=@ColaboradorNr) {0} else {1}{2} Select @@ROWCOUNT",
                                               QryUPDate, Qry & Split, CHR(13))
        Return QueryCli
    End Function
    ''' <summary>
    ''' Supplier twin of QryCliente, selecting ".for+" fields from the supplier and notes panels
    ''' into the list passed in.
    ''' </summary>
    Private Function QryFornecedor(ByVal CliPars As List(Of SqlParameter)) As String
        Dim CliNotas As Panel = Me.Controls("dkColaborador").Controls("dkNotas")
        Dim CliPanel As Panel = Me.Controls("dkColaborador").Controls("dkFornecedor")
        Dim hue = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".u-", ".u+"})
        DBSQL.Funcs.CtrlsParameters(hue, CliPars, False)
        Dim qfor = OForm.Controls.SelectCtrls(CliPanel.Controls.OfType(Of Control).Concat(CliNotas.Controls.OfType(Of Control)), "insert", False, {".for+"})
        DBSQL.Funcs.CtrlsParameters(qfor, CliPars, False)
        Dim Qry As String = "Insert Into Fornecedor(ColaboradorNr,UserCad,Cadastrado"

        Dim Split = ") Values(@ColaboradorNr,@UserCad,@Cadastrado"
        Dim [Alias] As String = ""
        Dim QryUPDate As String = "UPDate Fornecedor Set UserAlt=@UserAlt,Atualizado=@Atualizado,"
        For Each Item As Control In qfor
            [Alias] = OForm.XETag.AliasIns(Item)
            Qry &= "," & [Alias]

            Split &= ",@" & Item.Name
            QryUPDate &= [Alias] & "=@" & Item.Name & ","

        Next
        Split &= ")"
        QryUPDate = QryUPDate.TrimEnd(",") & " Where ColaboradorNr=@ColaboradorNr"
        qfor = Enumerable.Empty(Of Control)

        Dim QueryFor As String = String.Format("if Exists(Select 1 From Fornecedor Where ColaboradorNr=@ColaboradorNr) {0} else {1}{2} Select @@ROWCOUNT",
                                               QryUPDate, Qry & Split, CHR(13))
        Return QueryFor
    End Function

    ''' <summary>
    ''' Deletes after a confirmation. The guard queries look for sales and purchase orders,
    ''' receivables and payables, or seller, manager and buyer roles that still refer to this
    ''' collaborator. With no number loaded, no query runs and the form is simply reset.
    ''' </summary>
    Private Function DeleteForm() As Integer
        Dim RetDelete As Integer = 0
        Dim RetMsg$ = ""
        Dim DeleteCtl As (Msg As String, Snd As String) = ("", "")

        Select Case True
            Case Me.Controls.Item("ColaboradorNr").Text = ""
            Case MessageBox.Show("Deseja realmente excluir o Colaborador?", "Colaborador " & Me.Controls("Colaborador").Text,
                                 MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No
                Me.ActiveControl.Focus()
                Return RetDelete
            Case Else

                Dim QueryDel As String = "Delete From Colaborador Where ColaboradorNr=@ColaboradorNr"

                Dim psDel = New List(Of SqlParameter)
                psDel.Add(New SqlParameter("@ColaboradorNr", CDec(Me.Controls("ColaboradorNr").Text)))

                Dim data = New ArrayList
                data.Add("Select Top 1 Concat('Pedido de Venda ',Serie,'-',PedidoNr,', pertence este Colaborador') ret From PedidoVenda Where ColaboradorNr=@ColaboradorNr")
                data.Add("Select Top 1 Concat('Pedido de Compra ',Serie,'-',PedidoNr,', pertence este Colaborador') ret From PedidoCompra Where ColaboradorNr=@ColaboradorNr")
                data.Add("Select Top 1 'Colaborador possui títulos a receber, recebidos ou cancelados.' ret From Receber PE where PE.ColaboradorNr=@ColaboradorNr")
                data.Add("Select Top 1 'Colaborador possui títulos a pagar, pagos ou cancelados.' ret From Pagar PE where PE.ColaboradorNr=@ColaboradorNr")
                data.Add("Select Top 1 Concat('Pedido de Venda ',Serie,'-',PedidoNr,', pertence este Vendedor') ret From PedidoVenda Where VendedorNr=@ColaboradorNr")
                data.Add("Select Top 1 Concat('Pedido de Venda ',Serie,'-',PedidoNr,', pertence este Gerente') ret From PedidoVenda Where GerenteNr=@ColaboradorNr")
                data.Add("Select Top 1 Concat('Pedido de Compra ',Serie,'-',PedidoNr,', pertence este Comprador') ret From PedidoCompra Where CompradorNr=@ColaboradorNr")

                ' DeleteRow gets the guard queries, the delete and its parameter; the message and
                ' log text it returns decide what happens next.
                DeleteCtl = DBSQL.Funcs.DeleteRow(data, QueryDel, psDel)
        End Select
        If DeleteCtl.Snd <> "" Then
            DGCodes.AGESaveLog("Colaborador - Exclui Colaborador", DeleteCtl.Snd, "")
        End If
        ' Any returned message is shown and the form is kept. An empty message resets the form.
        If DeleteCtl.Msg <> "" Then
            MessageBox.Show(DeleteCtl.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Me.ActiveControl.Focus()
        Else
            CancelInput(True)
        End If
        Return RetDelete
    End Function
    ''' <summary>
    ''' Sets up balloon tooltips, including the size thresholds shown for porte, which is static
    ''' text only.
    ''' </summary>
    Private Function SetComps() As Boolean
        TTipForm = New ToolTip With {
            .AutoPopDelay = 5000,
            .InitialDelay = 1000,
            .ReshowDelay = 500,
            .ShowAlways = True,
            .IsBalloon = True
        }
        TTipForm.SetToolTip(Me.Controls("Emails"), "E-mail para recebimento de documentos fiscais eletrônicos.")
        TTipForm.SetToolTip(Me.Controls("porte"), "Sugestão de classificação segundo BNDES, baseado no faturamento anual:" & CHR(13) & CHR(13) &
                                                       "Microsempresa - menor ou igual a R$ 360 mil" & CHR(13) &
                                                       "Pequena Empresa - Maior que R$ 360 mil e menor ou igual a R$ 4,8 milhões" & CHR(13) &
                                                       "Média Empresa - Maior que R$ 4,8 milhões e menor igual a R$ 300 milhões" & CHR(13) &
                                                       "Grande Empresa - Maior que R$ 300 milhões")

        With Me.Controls("dkColaborador").Controls("dkCliente")
            TTipForm.SetToolTip(.Controls("descontopg"), "Desconto concedido no pagamento até data de vencimento - dias limite")
            TTipForm.SetToolTip(.Controls("descontonc"), "Desconto concedido nas operações de saída que geram fatura")

            TTipForm.SetToolTip(.Controls("Cluster"), "Agrupamento criado por inteligência artificial baseado no perfil do cliente")
            TTipForm.SetToolTip(.Controls("CodigoI"), "Seu código de cadastro na base de dados do Cliente")
        End With

        Return True
    End Function

    ''' <summary>
    ''' Removes the shared Validating and Validated handlers from a focused text box and returns it,
    ''' so the caller can reset or close without triggering validation. CancelInput gives the box to
    ''' RestoreTextValidating afterwards; MeClose does not, since the form is closing.
    ''' </summary>
    Private Function CheckExitForm() As Control
        Dim Ctrl As Control
        Select Case True
            Case Me.ActiveControl Is Nothing : Return Nothing
            Case Me.ActiveControl.[GetType] Is GetType(TextBox)
                Ctrl = CType(Me.ActiveControl, TextBox)
                RemoveHandler Ctrl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Ctrl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Ctrl
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Puts back the handlers that CheckExitForm removed. Call it only once per removal, or the
    ''' handlers run twice.
    ''' </summary>
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub

    ''' <summary>
    ''' Any exception from the handler removal is ignored, and the Finally closes the form in every
    ''' case.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch
        Finally
            Me.Close()
        End Try
        Return True
    End Function
End Class
