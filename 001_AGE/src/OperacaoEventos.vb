' Edits OperacaoEvento records from a Windows form whose fields, lookups and rules are described
' by an XML configuration loaded under the form's name. Each control is paired with the XML row at
' position TabIndex - 1, and every handler locates its configuration that way, so tab order and
' row order must stay aligned. The user picks a movement, operation, use and purpose through a
' single shared browse grid, and vtControlCall(0) records which text box opened it. Saving
' validates the entry, then updates or inserts one row per selected company inside one SQL
' transaction. Access rights are checked in Load and again to enable the save buttons.
Imports System.Drawing
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Net.Http.Headers
Imports System.Xml
Imports LandeDor.Rotinas
Imports AGE.AGEForms
Imports Newtonsoft.Json
Imports System.Data.Common

''' <summary>
''' Data-entry form for operation events; depends on module-level helpers (XmlInitControls,
''' NodesMeClear, ShowBrowse and others) that take this form's controls and XML rows as arguments.
''' </summary>
Public Class OperacaoEventos
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Cache of PVenda company numbers, filled once on the first save and reused by both save
    ''' paths.
    ''' </summary>
    Private dtEmpresas As New DataTable
    Private drAcesso As DataRow
    ''' <summary>
    ''' Slot 0 holds the name of the text box whose browse grid is open; the grid's Enter, Escape
    ''' and LostFocus handlers rely on it being empty when no browse is pending.
    ''' </summary>
    Private vtControlCall() As String = {"", "", ""}
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    ''' <summary>
    ''' Root of the XML configuration; child row N-1 describes the control with TabIndex N.
    ''' </summary>
    Private xmlForm As XmlElement
    ''' <summary>
    ''' Schema-only table for OperacaoEvento, created lazily by EditarForm and used only to build
    ''' rows.
    ''' </summary>
    Private dtio As DataTable
    ''' <summary>
    ''' Lookup lists are loaded lazily on first browse and kept for the life of the form; entry and
    ''' exit operations are cached separately.
    ''' </summary>
    Private clsOPEntrada As New List(Of AGEClass.Operacaocls)
    Private clsOPSaida As New List(Of AGEClass.Operacaocls)
    Private clsUso As New List(Of AGEClass.Usocls)
    Private clsMovimento As New List(Of AGEClass.Movimentocls)
    Private clsDestino As New List(Of AGEClass.Destinocls)
    Private clsZF As New List(Of AGEClass.ZFCls)
    Private clsFinalidade As New List(Of AGEClass.Finalidadecls)
    Private clsKeyb As New KeyBoard
    Private clsAcesso As AGEClass.Acessocls
    ''' <summary>
    ''' Adds an extended window style bit to the base creation parameters before the window handle
    ''' is created.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Central keyboard router. F-keys become form actions, Enter or Tab in single-line text boxes
    ''' and Enter on check boxes advance focus, and Down opens a lookup. Mula.key is cleared first
    ''' so that other code sees only the key recorded here.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Mula.key = 0
        Dim senderCpntrl As Control
        Select Case True
            ' Matches F1 through F9 only; modifier flags sit in the high bits of keyData, so
            ' combinations such as Shift+F1 fall outside this range.
            Case keyData >= Keys.F1 And keyData < Keys.F10
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Delete Or keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            ' Reverse tab is recorded in Mula.key before default handling, so focus handlers can
            ' tell backward movement from Enter.
            Case keyData = (Keys.Tab Or Keys.Shift)
                Mula.key = Keys.Tab
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else
                ' Control.FromHandle resolves the focused child window; only the types listed
                ' below get special handling, and everything else falls through to default
                ' processing.
                senderCpntrl = Control.FromHandle(msg.HWnd)
                Select Case senderCpntrl.GetType()
                    Case GetType(TextBox)
                        Dim sender As TextBox = CType(senderCpntrl, TextBox)
                        Select Case keyData
                            Case Keys.Tab, Keys.Enter
                                ' Multiline boxes keep Tab and Enter for their own text and reach
                                ' the default call at the end.
                                If Not sender.Multiline Then
                                    Mula.key = Keys.Enter
                                    senderCpntrl.Parent.SelectNextControl(sender, True, True, False, True)
                                    Return True
                                End If
                            Case Keys.Down
                                ' Down opens the lookup only when this field's XML row names a
                                ' browse code; afterwards control still reaches the default
                                ' processing below.
                                If xmlForm.ChildNodes(sender.TabIndex - 1).Attributes("brwcodigo").InnerText <> "" Then
                                    ClickDown(sender)
                                Else
                                    Return MyBase.ProcessCmdKey(msg, keyData)

                                End If
                            Case Else
                                ' KeybTxtBox decides per key: true lets the default processing
                                ' run, false swallows the key by returning True.
                                Dim tratatecla As Boolean = clsKeyb.KeybTxtBox(sender, New KeyEventArgs(keyData))
                                Return If(tratatecla, MyBase.ProcessCmdKey(msg, keyData), True)
                        End Select
                    Case GetType(DataGridViewTextBoxEditingControl)

                    Case GetType(CheckBox)
                        If keyData = Keys.Enter Then
                            senderCpntrl.Parent.SelectNextControl(senderCpntrl, True, True, False, True)
                            Return True
                        End If
                End Select
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select

    End Function
    Private Sub TeclasAcao(ByVal Tecla As System.Windows.Forms.Keys)
        Select Case Tecla
            Case Keys.F1
                Dim SearchTerm As String
                SearchTerm = Replace(Text, " ", "+")
                ' F1 opens a support search in the default URL handler, using the form caption
                ' with spaces turned into '+' as the term.
                System.Diagnostics.Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" & SearchTerm)
                Exit Sub
            Case Keys.F3
                CancelInput()
        End Select
    End Sub
    ''' <summary>
    ''' Each activation re-registers this window with the MDI parent and re-enables saving only when
    ''' the access record grants Gravar &gt; 0.
    ''' </summary>
    Private Sub OperacaoEventos_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = Me.Handle
        Call MenuBotoes(0, 1, 1, 0, 0, 0)
        Controls("GravarOperacao").Enabled = clsAcesso.Gravar > 0
        Controls("GravarEmpresas").Enabled = clsAcesso.Gravar > 0
    End Sub

    ''' <summary>
    ''' Debug-only aid: with a debugger attached and no programmer window active, passes this form's
    ''' name to the programmer window.
    ''' </summary>
    Private Sub OperacaoEventos_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        If Debugger.IsAttached Then
            If Mula.prgActive = 0 Then
                Programador.DDE.Text = Me.Name & "," & Me.Name & ","
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releases caches, grid binding and XML, resets the menu buttons and unregisters the form. The
    ''' lists are set to Nothing, so nothing may use them after close.
    ''' </summary>
    Private Sub OperacaoEventos_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        My.Computer.Clipboard.Clear()
        fgBrowse.DataSource = Nothing
        dtio = Nothing
        dtEmpresas.Rows.Clear()
        dtEmpresas.Dispose()
        Mula.actPoint = Nothing
        clsOPEntrada = Nothing
        clsOPSaida = Nothing
        clsUso = Nothing
        clsMovimento = Nothing
        clsDestino = Nothing
        clsZF = Nothing
        clsFinalidade = Nothing
        clsKeyb = Nothing
        clsAcesso = Nothing
        Me.BackgroundImage = Nothing
        xmlForm = Nothing
        Call MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' GetAcesso returns the access row and fills clsAcesso; the form may open only when a row came
    ''' back and Ler &gt; 0.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim Sqluser As New QSQL.UserApl
        drAcesso = Sqluser.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(EPC.UserNr), clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    ''' <summary>
    ''' Start-up order matters: access check, database and XML load, control init from XML, layout,
    ''' event wiring, then the Movimento and Finalidade lists. Any failure closes the form before
    ''' later steps run.
    ''' </summary>
    Private Sub OperacaoEventos_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If
        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If
        Call XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
        ' Centres the form within the MDI client rectangle; lbCaption_DoubleClick repeats this.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
        lbClose.Location = New Point(Me.Width - lbClose.Width - 1, 3)
        lbCaption.Location = New Point(2, 3)
        lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height - 1)
        Mula.actPoint = New Point(Me.Left, Me.Top)
        Dim ctrl As Control
        Dim datatype As String
        ' Wires handlers from the XML: the datafield attribute must name an existing control,
        ' otherwise ctrl is Nothing and ctrl.GetType fails.
        For Each node As XmlNode In xmlForm
            ctrl = Controls(node.Attributes("datafield").Value)
            Select Case ctrl.GetType
                Case GetType(TextBox)
                    AddHandler ctrl.Enter, AddressOf TextFocusGot
                    AddHandler ctrl.Leave, AddressOf TextFocusLost
                    AddHandler ctrl.DoubleClick, AddressOf TextDoubleClick
                    AddHandler ctrl.Validating, AddressOf ValidControl
                    ' A field with a browse attribute has a companion label named "bw" + field
                    ' name; that label opens the lookup and follows the field's Enabled and
                    ' Visible state.
                    If node.Attributes("browse").InnerText <> "" Then
                        AddHandler Controls("bw" & ctrl.Name).Click, AddressOf ClickBrowse
                        AddHandler ctrl.EnabledChanged, AddressOf TextEnabledChanged
                        AddHandler ctrl.VisibleChanged, AddressOf TextVisibleChanged
                    End If
                Case GetType(CheckBox)
                    AddHandler ctrl.Enter, AddressOf FocusGot
                    AddHandler ctrl.Leave, AddressOf FocusLost
                    ' Check boxes get a click handler only when their row names a callfunction;
                    ' CkbCick itself acts only on the one named "zf".
                    If node.Attributes("callfunction").InnerText <> "" Then
                        AddHandler ctrl.Click, AddressOf CkbCick
                    End If
            End Select
        Next
        ' Loads movement types and preselects the first one, which the Finalidade defaults and the
        ' Operacao lookup depend on.
        clsMovimento = DIMDTtoList(Of AGEClass.Movimentocls)(xmlForm.ChildNodes(Controls("Movimento").TabIndex - 1))
        If clsMovimento.Count > 0 Then
            Controls("Movimento").Text = clsMovimento(0).Movimento
            Controls("MovimentoNr").Text = clsMovimento(0).MovimentoNr
        Else
            MessageBox.Show("Tabela de Movimento vazia.", "Dicionário de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
            Me.Close()
            Exit Sub
        End If
        ' InitFinalidade needs MovimentoNr already filled, so it must run after the Movimento
        ' preset above.
        clsFinalidade = DIMDTtoList(Of AGEClass.Finalidadecls)(xmlForm.ChildNodes(Controls("Finalidade").TabIndex - 1))
        If clsFinalidade.Count > 0 Then
            Call InitFinalidade()
        Else
            MessageBox.Show("Tabela de Finalidade vazia.", "Dicionário de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
            Me.Close()
            Exit Sub
        End If
        Controls("UsuarioNr").Text = EPC.UserNr
        lbCaption.SendToBack()
    End Sub

    Private Sub TextEnabledChanged(sender As Object, e As EventArgs)
        ' Keeps the "bw" browse label enabled in step with its text box.
        CType(Controls("bw" & sender.name), Label).Enabled = CType(sender, TextBox).Enabled
    End Sub
    Private Sub TextVisibleChanged(sender As Object, e As EventArgs)
        CType(Controls("bw" & sender.name), Label).Visible = CType(sender, TextBox).Visible
        CType(Controls("bw" & sender.name), Label).BringToFront()
    End Sub
    ''' <summary>
    ''' Maps the label back to its text box by dropping the "bw" prefix, e.g. "bwUso" gives "Uso".
    ''' </summary>
    Private Sub ClickBrowse(Sender As Label, e As EventArgs)
        Dim ctrl As TextBox = Controls(Sender.Name.ToString.Substring(2, Sender.Name.ToString.Length - 2))
        Call ClickDown(ctrl)
    End Sub
    ''' <summary>
    ''' Opens the shared browse grid for a text box. Known fields bind a cached typed list, loading
    ''' it on first use; any other field goes through the generic ShowBrowse using its XML browse
    ''' codes.
    ''' </summary>
    Private Sub ClickDown(sender As TextBox)
        vtControlCall(0) = sender.Name
        Dim node As XmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        ' Puts the grid right after the field in tab order so focus moves into it.
        fgBrowse.TabIndex = sender.TabIndex + 1
        ' The Leave handler is detached while the grid is being shown, so moving focus into the
        ' grid does not run the field's focus-lost processing; it is reattached at the end.
        RemoveHandler sender.Leave, AddressOf TextFocusLost
        Select Case sender.Name.ToLower
            Case "movimento"
                If clsMovimento.Count = 0 Then
                    clsMovimento = DIMDTtoList(Of AGEClass.Movimentocls)(node)
                End If
                fgBrowse.DataSource = clsMovimento
                Call ShowListBrowse(sender.Text, node, fgBrowse)
            Case "operacao"
                Select Case Controls("MovimentoNr").Text
                    ' MovimentoNr "0" or "3" selects the entry operation list, any other value the
                    ' exit list. The row's browse attributes are rewritten before loading and stay
                    ' changed in the XML.
                    Case "0", "3"
                        If clsOPEntrada.Count = 0 Then
                            node.Attributes("browse").Value = "Operacao"
                            node.Attributes("brwcodigo").Value = "Entradabw"
                            clsOPEntrada = DIMDTtoList(Of AGEClass.Operacaocls)(node)
                        End If
                        fgBrowse.DataSource = clsOPEntrada
                    Case Else
                        If clsOPSaida.Count = 0 Then
                            node.Attributes("browse").Value = "Operacao"
                            node.Attributes("brwcodigo").Value = "Saidabw"
                            clsOPSaida = DIMDTtoList(Of AGEClass.Operacaocls)(node)
                        End If
                        fgBrowse.DataSource = clsOPSaida
                End Select
                Call ShowListBrowse(sender.Text, node, fgBrowse)
            Case "uso"
                If clsUso.Count = 0 Then
                    clsUso = DIMDTtoList(Of AGEClass.Usocls)(node)
                End If
                fgBrowse.DataSource = clsUso
                Call ShowListBrowse(sender.Text, node, fgBrowse)
            Case "finalidade"
                If clsFinalidade.Count = 0 Then
                    clsFinalidade = DIMDTtoList(Of AGEClass.Finalidadecls)(node)
                End If
                fgBrowse.DataSource = clsFinalidade
                Call ShowListBrowse(sender.Text, node, fgBrowse)
            Case Else
                Call ShowBrowse(fgBrowse, sender, node, "browse", "brwcodigo", "")
        End Select
        AddHandler sender.Leave, AddressOf TextFocusLost
    End Sub
    ''' <summary>
    ''' Passes the focus-underline control and the field's XML row to the shared focus-got routine.
    ''' </summary>
    Private Sub TextFocusGot(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ctrl As TextBox = sender
        Call CtrlFocusGot(ctrl, e, LineFocus, xmlForm.ChildNodes(ctrl.TabIndex - 1))
    End Sub

    Private Sub TextFocusLost(ByVal Sender As Object, ByVal e As System.EventArgs)
        LineFocus.Visible = False
        Dim ctrl As TextBox = Sender
        Call CtrlFocusLost(ctrl, xmlForm.ChildNodes(ctrl.TabIndex - 1))
    End Sub

    Private Sub FocusGot(ByVal sender As Object, ByVal e As System.EventArgs)
        LineFocus.Location = New Point(sender.Location.X + 0, sender.Location.Y + sender.Size.Height + 1)
        LineFocus.Size = New Point(sender.Size.Width - 0, 1)
        LineFocus.Visible = True
    End Sub
    Private Sub FocusLost(Sender As Object, e As EventArgs)
        LineFocus.Visible = False
    End Sub
    ''' <summary>
    ''' Cancelling keeps focus in the box while TextBoxValidating rejects the value using the row's
    ''' get/getcodigo attributes.
    ''' </summary>
    Private Sub ValidControl(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim ctrl As TextBox = sender
        e.Cancel = Not TextBoxValidating(ctrl, xmlForm.ChildNodes(ctrl.TabIndex - 1), "get", "getcodigo")
        ctrl = Nothing
    End Sub
    ''' <summary>
    ''' Ignores its argument and always clears from PVendaNr onward.
    ''' </summary>
    Private Sub ClearEmpresa(ByVal sender As Control)
        ClearAfter(Controls("PVendaNr"))
    End Sub
    ''' <summary>
    ''' Clears from the changed field onward, then tries to reload event data.
    ''' </summary>
    Private Sub ClearEventos(ByVal sender As Control)
        Call ClearAfter(sender)
        Call GETEventos(sender)
    End Sub
    ''' <summary>
    ''' Clears every control with TabIndex from the sender's up to, but not including,
    ''' GravarOperacao, leaving the movement and purpose pairs untouched. Example: sender at 5 and
    ''' GravarOperacao at 20 clears tab indexes 5 to 19.
    ''' </summary>
    Private Sub ClearAfter(ByVal sender As Control)
        Dim tabIni As Integer = sender.TabIndex
        Dim tabFim As Integer = Controls("GravarOperacao").TabIndex
        Dim CtrlColl = Controls.Cast(Of Object)().Select(Function(c) CType(c, Control)).Where(Function(c) c.TabIndex >= tabIni And c.TabIndex < tabFim).ToList
        For Each cpntrl In CtrlColl
            Select Case True
                Case {"Movimento", "MovimentoNr", "Finalidade", "FinalidadeNr"}.Contains(cpntrl.Name)
                Case TypeOf (cpntrl) Is TextBox
                    cpntrl.Text = ""
                Case TypeOf (cpntrl) Is Label
                    cpntrl.Text = ""
                Case TypeOf (cpntrl) Is CheckBox
                    CType(cpntrl, CheckBox).Checked = False
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Double-click clears a field according to its XML row. When the lock attribute text is not a
    ''' substring of "034", only callfunctionx methods whose names start with "Clear" are run.
    ''' Otherwise the related rows, or just this box, are cleared first, and then any named method
    ''' runs.
    ''' </summary>
    Private Sub TextDoubleClick(ByVal sender As TextBox, ByVal e As System.EventArgs)
        Dim node As XmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        If Not "034".Contains(node.Attributes("lock").InnerText) Then
            If node.Attributes("callfunctionx").InnerText.StartsWith("Clear") Then
                ' The method is looked up by name, case-insensitively, among private instance
                ' members and called with the text box as its only argument. If the name is not
                ' found, GetMethod returns Nothing and the resulting exception is caught and
                ' shown.
                Dim functionevento As Reflection.MethodInfo = Me.GetType().GetMethod(node.Attributes("callfunctionx").InnerText, Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                Try
                    functionevento.Invoke(Me, {sender})
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                End Try
            End If
        Else
            If node.Attributes("relation").InnerText <> "" Then
                ' All rows sharing this field's relation value are cleared together.
                Dim nodes As XmlNodeList = xmlForm.SelectNodes("//row[@relation='" & node.Attributes("relation").InnerText & "']")
                Call NodesMeClear(Controls, nodes, New Object() {})
            Else
                sender.Text = ""
                sender.Tag = ""
            End If
            If node.Attributes("callfunctionx").InnerText <> "" Then
                Dim functionevento As Reflection.MethodInfo = Me.GetType().GetMethod(node.Attributes("callfunctionx").InnerText, Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                Try
                    functionevento.Invoke(Me, {sender})
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Toggling the "zf" check box reloads event data through the MovimentoNr field.
    ''' </summary>
    Private Sub CkbCick(Sender As Object, e As EventArgs)
        Dim Ckbox As CheckBox = Sender
        Select Case Ckbox.Name.ToLower
            Case "zf"
                Call GETEventos(Controls("MovimentoNr"))

        End Select
    End Sub
    ''' <summary>
    ''' Resets the form for a new entry: clears every row whose notify attribute lacks '9',
    ''' reapplies the movement-based defaults and restores the current user number.
    ''' </summary>
    Private Sub CancelInput()
        Controls("Movimento").Focus()
        Dim nodes As XmlNodeList = xmlForm.SelectNodes("//row[not(contains(@notify,'9'))]")
        Call NodesMeClear(Controls, nodes, New Object() {})
        Call InitFinalidade()
        Controls("UsuarioNr").Text = EPC.UserNr
    End Sub
    ''' <summary>
    ''' Applies defaults for the current movement. All check boxes are re-enabled, then the default
    ''' Finalidade and the CDPerfil nullvalue are chosen. Example: MovimentoNr 3 selects Finalidade
    ''' 4 with nullvalue 1, while 0 or 1 select Finalidade 1 with nullvalue 0.
    ''' </summary>
    Private Sub InitFinalidade()
        Dim vlFinalidade As Integer = 0
        Dim nodeControl As XmlNode = xmlForm.ChildNodes(Controls("CDPerfil").TabIndex - 1)
        Dim nodes As XmlNodeList = xmlForm.SelectNodes("//row[@vbtype='checkbox']")
        Call NodesMeEnabled(Controls, nodes, True, New Object() {}, New Object() {})
        Select Case Controls("MovimentoNr").Text
            Case 0
                vlFinalidade = 1
                nodeControl.Attributes("nullvalue").Value = 0
            Case 1
                vlFinalidade = 1
                nodeControl.Attributes("nullvalue").Value = 0
            Case 3
                vlFinalidade = 4
                nodeControl.Attributes("nullvalue").Value = 1
            ' Any other movement keeps vlFinalidade 0, so the loop below sets Finalidade only if
            ' an entry numbered 0 exists.
            Case Else
        End Select
        ' Rows whose notify attribute contains the movement number are cleared and disabled for
        ' that movement.
        nodes = xmlForm.SelectNodes("//row[contains(@notify,'" & Controls("MovimentoNr").Text & "')]")
        Call NodesMeClear(Controls, nodes, New Object() {})
        Call NodesMeEnabled(Controls, nodes, False, New Object() {}, New Object() {})
        For i As Integer = 0 To clsFinalidade.Count - 1
            If clsFinalidade(i).FinalidadeNr = vlFinalidade Then
                Controls("Finalidade").Text = clsFinalidade(i).Finalidade
                Controls("FinalidadeNr").Text = clsFinalidade(i).FinalidadeNr
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Runs only when Movimento, Operacao and Uso are all filled, and always queries through the
    ''' MovimentoNr row whatever the sender is.
    ''' </summary>
    Private Sub GETEventos(ByVal sender As TextBox)
        Dim PodeBuscar As Boolean
        PodeBuscar = Controls("Movimento").Text <> "" And Controls("Operacao").Text <> "" And Controls("Uso").Text <> ""
        If Not PodeBuscar Then Exit Sub
        Dim node As XmlNode = xmlForm.ChildNodes(Controls("MovimentoNr").TabIndex - 1)
        Call xmlControlGet(CType(Controls("MovimentoNr"), TextBox), node, 1, 0, 1, Nothing)
    End Sub
    ''' <summary>
    ''' Saves the form's values for each company in rows within one transaction. It tries an update
    ''' first, falls back to an insert, and rolls back everything at the first company where both
    ''' affect no rows. Returns the last affected-row count, or 0 on failure.
    ''' </summary>
    Private Function EditarForm(ByVal rows As List(Of DataRow)) As Integer
        Dim Resultado As Integer = 0
        Dim Sqltext As String = ""
        If dtio Is Nothing Then
            ' The query is used only for its column layout; any returned rows are cleared right
            ' after.
            Sqltext = "Select * From OperacaoEvento Where MovimentoNr Is Null And OperacaoNr Is Null And UsoNr Is Null"
            dtio = RetDataTable(Sqltext, Nothing, Nothing, 1, True, False)
            dtio.Rows.Clear()
        End If
        ' One DataRow is filled once from the controls mapped by insert 'oe' and 'oe.key' rows and
        ' is reused per company, with only PVendaNr and the audit fields overwritten.
        Dim dr As DataRow = dtio.NewRow
        Dim nodes As XmlNodeList = xmlForm.SelectNodes("//row[@insert='oe' or @insert='oe.key']")
        Call NodesControlsDTRow(Me, nodes, dr)
        Dim xml As New XMLForm
        ' The key columns from the 'oe.key' rows form the WHERE clause of the update.
        Dim chaves() As String = xml.NodesKeyStr(xmlForm.SelectNodes("//row[@insert='oe.key']"))

        Dim Msg As String = ""
        Using cm As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
            For Each emp In rows
                ' The update path sets the change user and date and nulls the creation fields; the
                ' insert path below does the reverse.
                dr("UserAlt") = EPC.UserNr
                dr("Atualizado") = Now.ToShortDateString
                dr("UserCad") = DBNull.Value
                dr("Cadastrado") = DBNull.Value
                dr("PVendaNr") = emp("PVendaNr")
                Sqltext = TableToSqlEdit(dr, "OperacaoEvento", chaves)
                Resultado = moInsertSql(Sqltext, cm, Nothing)
                ' Zero affected rows means no existing record for this company, so it is inserted
                ' instead.
                If Resultado = 0 Then

                    dr("UserAlt") = DBNull.Value
                    dr("Atualizado") = DBNull.Value
                    dr("UserCad") = EPC.UserNr
                    dr("Cadastrado") = Now.ToShortDateString
                    Sqltext = TableToSqlInsert(dr, "OperacaoEvento")
                    Resultado = moInsertSql(Sqltext, cm, Nothing)
                End If
                If Resultado = 0 Then
                    Msg = String.Format("Empresa {0}, não foi possível efetuar gravação.", emp("PVendaNr"))
                    Exit For
                End If
            Next
            ' With an empty company list the loop never runs and Resultado stays 0, so the
            ' transaction is rolled back and 0 is returned.
            If Resultado = 0 Then
                cm.Rollback()
                MessageBox.Show(Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Else
                cm.Commit()
                MessageBox.Show("Operação gravada com sucesso.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        End Using
        ' Clears the caller's list.
        rows.Clear()
        Return Resultado
    End Function
    ''' <summary>
    ''' Checks the database connection, keeps the grid's designed height in its Tag and loads the
    ''' XML configuration named after the form; returns False when either is unavailable.
    ''' </summary>
    Private Function SetComps() As Boolean
        If Not CheckBDConect() Then Return False
        fgBrowse.Tag = fgBrowse.Height
        xmlForm = OpenXMLElement(Me.Name)
        Dim Result As Boolean = Not xmlForm Is Nothing
        If Not Result Then
            MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            Call GradeStyle(fgBrowse, "Green")
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Saves for the single company whose PVendaNr equals the PVendaNr field; the sender argument
    ''' is not used.
    ''' </summary>
    Private Function UpOperacao(sender As Galdenix.Button) As Boolean
        If Not VDDataEntry() Then Return False
        Dim rows As List(Of DataRow)
        If dtEmpresas.Rows.Count = 0 Then
            Using da As New SqlDataAdapter("Select PVendaNr From PVenda Order By PVendaNr", ETL.[Global].SQLConnect)
                da.Fill(dtEmpresas)
            End Using
        End If
        ' CDec on the field text fails if it is not numeric, so VDDataEntry must have accepted the
        ' entry first.
        rows = dtEmpresas.Rows.Cast(Of Object)().Select(Function(dr) CType(dr, DataRow)).Where(Function(dr) dr("PVendaNr") = CDec(Controls("PVendaNr").Text)).ToList()
        Return UPDateForm(rows)
    End Function

    ''' <summary>
    ''' Same as UpOperacao but saves for every company in PVenda.
    ''' </summary>
    Private Function UpEmpresas(sender As Galdenix.Button) As Boolean
        If Not VDDataEntry() Then Return False
        Dim rows As List(Of DataRow)
        If dtEmpresas.Rows.Count = 0 Then
            Using da As New SqlDataAdapter("Select PVendaNr From PVenda Order By PVendaNr", ETL.[Global].SQLConnect)
                da.Fill(dtEmpresas)
            End Using
        End If
        rows = dtEmpresas.Rows.Cast(Of Object)().Select(Function(dr) CType(dr, DataRow)).ToList()
        Return UPDateForm(rows)
    End Function
    ''' <summary>
    ''' Moving focus forward first forces the active control's Leave and Validating handlers to run.
    ''' If anything during that step clears the shared Mula.Sucesso flag, nothing is saved. A
    ''' successful save resets the form through CancelInput.
    ''' </summary>
    Private Function UPDateForm(ByVal rows As List(Of DataRow)) As Boolean
        Dim Sucesso As Boolean = True
        Mula.Sucesso = True
        ActiveControl.Parent.SelectNextControl(ActiveControl, True, True, False, True)
        Select Case True
            Case Not Mula.Sucesso
                Sucesso = Mula.Sucesso
            Case Not CheckBDConect()
                Sucesso = False
            Case Else
                Sucesso = EditarForm(rows) > 0
                If Sucesso Then CancelInput()
        End Select
        Return Sucesso
    End Function
    ''' <summary>
    ''' VDUPDateForm returns the name of the first insert-mapped control failing its checks, or ""
    ''' when all pass. A disabled or hidden control redirects focus to the control named in its
    ''' row's focusfound attribute.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim nodes As List(Of XmlNode) = (From xn As XmlNode In xmlForm.SelectNodes("//row[@insert='oe' or @insert='oe.key']") Select xn).ToList
        Dim Ctrl As String = VDUPDateForm(Me, nodes)
        nodes.Clear()
        If Ctrl <> "" Then
            If Not Controls(Ctrl).Enabled Or Not Controls(Ctrl).Visible Then
                Ctrl = xmlForm.ChildNodes(Controls(Ctrl).TabIndex - 1).Attributes("focusfound").InnerText
            End If
            Controls(Ctrl).Focus()
            Return False
        Else
            Return True
        End If
    End Function
#Region "FUNCIONA"

    ''' <summary>
    ''' Detaches the active text box's Leave and Validating handlers so closing does not run its
    ''' validation or focus-lost processing.
    ''' </summary>
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        If TypeOf Me.ActiveControl Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf TextFocusLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf ValidControl

        End If
        Me.Close()
    End Sub

    Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
        GradeCellLeave(sender, e)
    End Sub

    ''' <summary>
    ''' Double-click on the grid behaves like pressing Enter.
    ''' </summary>
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        Call fgBrowse_KeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

    ''' <summary>
    ''' Enter copies the chosen row into the form and hands off to DGExitBrowseForm with validation
    ''' detached. Escape restores the field's Tag value. Other keys drive DGFindKey.
    ''' </summary>
    Private Sub fgBrowse_KeyDown(sender As Object, e As KeyEventArgs) Handles fgBrowse.KeyDown
        Dim vlFinalidade As Integer = 0

        Select Case e.KeyCode
            Case Keys.Enter
                DGRowToControls(Me, fgBrowse.CurrentRow)
                Dim ctrl As TextBox
                Dim node As XmlNode
                ctrl = Controls(vtControlCall(0))
                node = xmlForm.ChildNodes(ctrl.TabIndex - 1)
                ' Clearing the slot before leaving the grid stops fgBrowse_LostFocus from
                ' overwriting the value just chosen.
                vtControlCall(0) = ""
                RemoveHandler ctrl.Validating, AddressOf ValidControl
                Call DGExitBrowseForm(ctrl, node)
                AddHandler ctrl.Validating, AddressOf ValidControl
            Case Keys.Escape
                Select Case True
                    ' With no field waiting on the grid, Escape just moves focus onward.
                    Case vtControlCall(0) <> ""
                        Dim ctrl As TextBox
                        ctrl = Controls(vtControlCall(0))
                        vtControlCall(0) = ""
                        ctrl.Text = ctrl.Tag
                        ctrl.Focus()
                    Case Else
                        fgBrowse.SelectNextControl(fgBrowse, True, True, False, True)
                End Select
            Case Else
                Call DGFindKey(fgBrowse, e)
        End Select
    End Sub

    ''' <summary>
    ''' Leaving the grid with a browse still pending restores the field's Tag value. The grid is
    ''' then unbound, hidden and reset, and vtControlCall is emptied.
    ''' </summary>
    Private Sub fgBrowse_LostFocus(sender As Object, e As EventArgs) Handles fgBrowse.LostFocus
        If vtControlCall(0) <> "" Then
            Dim ctrl As TextBox
            ctrl = Controls(vtControlCall(0))
            ctrl.Text = ctrl.Tag
        End If

        fgBrowse.DataSource = Nothing
        fgBrowse.Visible = False
        fgBrowse.TabIndex = 0
        vtControlCall = {"", "", ""}
    End Sub


    ''' <summary>
    ''' Same reset as CancelInput, without moving focus or restoring the user number.
    ''' </summary>
    Private Sub EscMovimento(ByVal sender As TextBox)
        Dim nodes As XmlNodeList = xmlForm.SelectNodes("//row[not(contains(@notify,'9'))]")
        Call NodesMeClear(Controls, nodes, New Object() {})
        Call InitFinalidade()
    End Sub

    ''' <summary>
    ''' After a Finalidade change: reloads events and enables the rows whose notify contains ".rg."
    ''' only for Finalidade 1 or 4. It disables rows tied to the movement number, sets the CDPerfil
    ''' nullvalue to 0 for Finalidade 1 and 1 otherwise, and enables the perfil-related rows only
    ''' for Finalidade 1.
    ''' </summary>
    Private Sub EscFinalidade(ByVal sender As TextBox)
        Call GETEventos(Controls("FinalidadeNr"))

        Dim vtEnabled As Boolean = Controls("finalidadeNr").Text = "1" Or Controls("finalidadeNr").Text = "4"
        Dim nodes As XmlNodeList = xmlForm.SelectNodes("//row[contains(@notify,'.rg.')]")
        Call NodesMeClear(Controls, nodes, New Object() {})
        Call NodesMeEnabled(Controls, nodes, vtEnabled, New Object() {}, New Object() {})
        nodes = xmlForm.SelectNodes("//row[contains(@notify,'" & Controls("MovimentoNr").Text & "')]")
        Call NodesMeClear(Controls, nodes, New Object() {})
        Call NodesMeEnabled(Controls, nodes, False, New Object() {}, New Object() {})
        Dim nodeControl As XmlNode = xmlForm.ChildNodes(Controls("CDPerfil").TabIndex - 1)
        nodeControl.Attributes("nullvalue").Value = If(Controls("finalidadeNr").Text = "1", 0, 1)
        nodes = xmlForm.SelectNodes("//row[contains(@relation,'perfil')]")
        Call NodesMeClear(Controls, nodes, New Object() {})
        Call NodesMeEnabled(Controls, nodes, If(Controls("finalidadeNr").Text = "1", 1, 0), New Object() {}, New Object() {})
    End Sub


    Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
        GradeCellLeave(sender, e)
    End Sub

    Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
        GradeCellPainting(sender, e)
    End Sub
#End Region

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)

    End Sub

    ''' <summary>
    ''' Stores the negated click point inside the caption so the drag keeps the same grab offset.
    ''' </summary>
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    ''' <summary>
    ''' While the button is held, the form's top-left follows the screen cursor shifted by the
    ''' stored offset.
    ''' </summary>
    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove

        If isMouseDown Then
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Location = mousePos
        End If

    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    ''' <summary>
    ''' Reloads the XML configuration and reinitialises the controls from it.
    ''' </summary>
    Private Sub XBrowse()
        xmlForm = OpenXMLElement(Me.Name)
        Call XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
    End Sub
End Class
