' Edits ICMS incentive rows, one per Brazilian state (UFA), for a key made of the CRTNr, UFR and
' IPICodigo controls. Each form control is tied to the XML row at its TabIndex minus one, and each
' grid column to the XML row in its header cell's Tag; these rows drive validation, lookups and
' reflective calls. Load checks access, loads both XML definitions, fills FGrade with the states
' and wires the handlers, in that order. ProcessCmdKey sends keys to the text boxes,
' FGrade_KeyDown and the fgBrowse lookup list, and passes results back through AGEDeclares.Mula.
' F5 runs UPDateForm, which in one transaction deletes, updates or inserts one row per grid line.
Imports System.ComponentModel
Imports System.Xml
Imports System.Drawing.Drawing2D
Imports System.Xml.Linq
Imports System.Data.SqlClient
Imports System.Reflection


Public Class Incentivos

    ''' <summary>
    ''' Access row and rights for this form, filled by FormAcessos; Gravar gates F5 and Excluir is
    ''' passed to the menu buttons.
    ''' </summary>
    Dim drAcesso As DataRow
    Dim clsAcesso As AGEClass.Acessocls
    ''' <summary>
    ''' Drag state for moving the borderless form by its caption label; set on MouseDown and cleared
    ''' on MouseUp.
    ''' </summary>
    Dim isMouseDown As Boolean = False
    Dim mouseOffset As Point
    ''' <summary>
    ''' Records what opened fgBrowse: slot 0 holds the calling control's name, and after F10 in the
    ''' grid slots 1 and 2 hold the row and column. An empty slot 0 means no caller is pending.
    ''' </summary>
    Dim vtControlCall() As String = {"", "", ""}
    ''' <summary>
    ''' Row that ActiveCell moves to; CellEnter sets it to the current row, and DGVExitCell moves it
    ''' one row down when focus stays in the same column.
    ''' </summary>
    Dim nRowChange As Int32 = 0
    ' Set while DGVCellValidating ends the edit: Mono's EndEdit raises CellValidating again.
    Dim EndEditing As Boolean = False

    Dim xmlForm As XmlElement
    Dim xmlGrade As XmlElement

    Dim clsForm As New AGEForms.AGEForm
    Dim clsCtrls As New AGEForms.FormControls
    Dim clsKeyb As New AGEForms.KeyBoard
    Dim clsCellType As New Keyb.DGCellType

    ''' <summary>
    ''' Regime lookup list, loaded once on first use in ClickDown and then reused as fgBrowse's data
    ''' source.
    ''' </summary>
    Dim clsRegime As New List(Of AGEClass.Regimecls)

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' Adds an extra extended-style bit to the window's creation parameters; every other
            ' style the base class set is kept.
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean

        ' Clears the shared key marker on every key, so later handlers only see a key that this
        ' call sets.
        AGEDeclares.Mula.key = 0

        ' Unmodified F1 to F9 only: F1 is 112 and F10 is 121, and any modifier adds at least
        ' 65536, so Shift+F1 falls outside the range. F10 passes on to the grid's KeyDown to open
        ' the column browse.
        If keyData >= Keys.F1 And keyData < Keys.F10 Then
            TeclasAcao(keyData)
            Return True
        End If

        If keyData = Keys.Delete Or keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If

        ' Shift+Tab is recorded as Tab so the grid exit logic treats it as navigation, then
        ' default handling moves focus backwards.
        If keyData = (Keys.Tab Or Keys.Shift) Then
            AGEDeclares.Mula.key = Keys.Tab
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If

        ' The handle belongs to the focused control, which can be an ordinary text box, a grid's
        ' editing box, the grid itself or a check box.
        Dim tipo As Type = Control.FromHandle(msg.HWnd).GetType()
        If (tipo Is GetType(System.Windows.Forms.TextBox)) Then
            Dim txt As TextBox = CType(Control.FromHandle(msg.HWnd), TextBox)
            Select Case keyData
                Case Keys.Enter, Keys.Tab
                    ' Enter and Tab in a single-line box both move to the next control in tab
                    ' order; in a multiline box they fall through to the default handling at the
                    ' end.
                    If txt.Multiline = False Then
                        AGEDeclares.Mula.key = Keys.Return
                        Control.FromHandle(msg.HWnd).Parent.SelectNextControl(Control.FromHandle(msg.HWnd), True, True, False, True)
                        Return True
                    End If

                Case Keys.Down
                    ' Down opens the lookup only when the control's XML row has a brwcodigo value;
                    ' after ClickDown, control falls through to the default handling at the end.
                    If xmlForm.ChildNodes(txt.TabIndex - 1).Attributes("brwcodigo").InnerText <> "" Then
                        ClickDown(txt)
                    Else
                        Return MyBase.ProcessCmdKey(msg, keyData)
                    End If

                Case Else
                    ' A True result from the keyboard filter lets the key through to normal
                    ' processing; False consumes it.
                    Return If(clsKeyb.KeybTxtBox(CType(Control.FromHandle(msg.HWnd), TextBox), _
                                                 New KeyEventArgs(keyData)), _
                              MyBase.ProcessCmdKey(msg, keyData), _
                              True)
            End Select
        ElseIf tipo Is GetType(System.Windows.Forms.DataGridViewTextBoxEditingControl) Then
            ' FGrade_KeyDown sets Sucesso to False first and back to True only when it has handled
            ' the key, so True here means the key is consumed.
            AGEDeclares.Mula.Sucesso = True
            ' The editing control's own grid: it sits in a panel of the grid on .NET and directly in
            ' the grid on Mono.
            Dim grade As DataGridView = _
            CType(Control.FromHandle(msg.HWnd), DataGridViewTextBoxEditingControl).EditingControlDataGridView
            Select Case grade.Name.ToLower
                Case "fgrade"
                    FGrade_KeyDown(FGrade, New KeyEventArgs(keyData))
                Case Else
                    Return MyBase.ProcessCmdKey(msg, keyData)
            End Select
            ' If the grid handler left Sucesso False, the key still gets default processing.
            Return If(AGEDeclares.Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))

        ElseIf tipo Is GetType(System.Windows.Forms.DataGridView) Then
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'CONTROLES DENTRO DE GRID
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            AGEDeclares.Mula.Sucesso = True
            Dim grade As DataGridView = CType(Control.FromHandle(msg.HWnd), DataGridView)
            Select Case grade.Name.ToLower
                Case "fgrade"
                    FGrade_KeyDown(FGrade, New KeyEventArgs(keyData))
                Case Else
                    Return MyBase.ProcessCmdKey(msg, keyData)
            End Select
            Return If(AGEDeclares.Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))
        ElseIf tipo Is GetType(System.Windows.Forms.CheckBox) Then
            ' Return in a check box moves to the next control instead of toggling it.
            If keyData = Keys.Return Then
                Control.FromHandle(msg.HWnd).Parent.SelectNextControl(Control.FromHandle(msg.HWnd), True, True, False, True)
                Return True
            End If
        End If
            Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a help search for the form's caption, with each space replaced by '+'.
                System.Diagnostics.Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F5
                ' Saving runs only when the access row's Gravar flag is exactly 1.
                If (clsAcesso.Gravar = 1) Then
                    UPDateForm()
                End If
            Case Else
        End Select

    End Sub

    Private Sub ClickBrowse(ByVal Sender As Label, ByVal e As EventArgs)
        ' Browse labels are named "bw" plus the text box name (see Load), so dropping the first
        ' two characters gives the box: "bwRegime" becomes "Regime".
        Dim txt As TextBox = _
        CType(Me.Controls(Sender.Name.ToString.Substring(2, Sender.Name.ToString.Length - 2)), TextBox)
        ClickDown(txt)
    End Sub

    Private Sub ClickDown(ByVal sender As TextBox)

        vtControlCall(0) = sender.Name
        Dim Node As XmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        ' Puts the lookup list right after the calling box in tab order.
        fgBrowse.TabIndex = sender.TabIndex + 1
        ' Leave is detached while the list is shown so that focus moving into fgBrowse does not
        ' run TextFocusLost's lost-focus logic; it is attached again at the end.
        RemoveHandler sender.Leave, AddressOf TextFocusLost

        Select Case sender.Name.ToLower
            Case "regime"
                ' Regime uses the cached typed list and ShowListBrowse; every other field builds
                ' its lookup from the node's "browse" and "brwcodigo" attributes.
                If clsRegime.Count = 0 Then
                    clsRegime = Aplicacao.DIMDTtoList(Of AGEClass.Regimecls)(Node)
                End If
                fgBrowse.DataSource = clsRegime

                Aplicacao.ShowListBrowse(sender.Text, Node, fgBrowse)
            Case Else

                Aplicacao.ShowBrowse(fgBrowse, sender, Node, "browse", "brwcodigo", "")
        End Select

        AddHandler sender.Leave, AddressOf TextFocusLost

    End Sub

    Private Sub TextDoubleClick(ByVal sender As TextBox, ByVal e As EventArgs)

        Dim Node As XmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)

        ' When the field belongs to a relation group, every XML row with the same relation value
        ' is cleared together; otherwise only this box's text and its Tag, which holds the
        ' previous value, are emptied.
        If Node.Attributes("relation").InnerText <> "" Then
            Dim nodelist As XmlNodeList = _
            xmlForm.SelectNodes("//row[@relation='" & Node.Attributes("relation").InnerText & "']")
            Aplicacao.NodesMeClear(Me.Controls, nodelist, {})
        Else
            sender.Text = ""
            sender.Tag = ""
        End If

        ' Fields from this box through NDescricao by tab index are cleared as well, and the grid
        ' is emptied and locked, because it depends on these keys.
        ClearForm(sender, Me.Controls("NDescricao"))

        DGCodes.ClearDGV(FGrade, 0, 2, 0, 0, 0)
        FGrade.Enabled = False

    End Sub

    Private Sub TextFocusGot(ByVal sender As Object, ByVal e As EventArgs)
        Dim txt As TextBox = CType(sender, TextBox)
        Aplicacao.CtrlFocusGot(txt, e, LineFocus, xmlForm.ChildNodes(txt.TabIndex - 1))
    End Sub

    Private Sub TextFocusLost(ByVal Sender As Object, ByVal e As EventArgs)
        LineFocus.Visible = False
        Dim txt As TextBox = CType(Sender, TextBox)
        Aplicacao.CtrlFocusLost(txt, xmlForm.ChildNodes(txt.TabIndex - 1))
    End Sub

    Private Sub FocoControls(ByVal sFoco As String)
        Try
            ' A missing control name gives Nothing here, and the error from Focus is swallowed, so
            ' a bad name does nothing.
            Dim xCtrl As Control = Me.Controls(sFoco)
            xCtrl.Focus()
            If TypeOf xCtrl Is TextBox Then
                Dim tb As TextBox = CType(xCtrl, TextBox)
                ' Puts the caret at the end of the existing text.
                tb.SelectionStart = tb.TextLength
                tb.SelectionLength = tb.TextLength
            End If
        Catch xe As Exception

        End Try

    End Sub

    Private Sub ValidControl(ByVal sender As Object, ByVal e As CancelEventArgs)
        ' A False result from the shared validator cancels the event, so focus stays in the box
        ' until the value passes or is cleared.
        e.Cancel = Not Aplicacao.TextBoxValidating(CType(sender, TextBox), _
                                                   xmlForm.ChildNodes(CType(sender, TextBox).TabIndex - 1), "get", "getcodigo")
    End Sub

    Private Sub ClickObject(ByVal sender As Object, ByVal e As EventArgs)

        ' sender is typed Object, so TabIndex is resolved at run time.
        With xmlForm.ChildNodes(sender.TabIndex - 1)
            ' Looks up a private instance method named in the control's "callfunction" attribute;
            ' it must take exactly the sender and the event arguments.
            Dim mInfo As System.Reflection.MethodInfo = _
            Me.GetType().GetMethod(.Attributes("callfunction").InnerText, _
            Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.InvokeMethod)
            Dim obj(1) As Object
            obj(0) = sender
            obj(1) = e
            mInfo.Invoke(Me, obj)

        End With
    End Sub

    Private Sub Incentivos_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this form's window handle as text on the MDI parent's DDE control.
        AGEMDI.DDE.Text = CStr(CInt(Me.Handle))

        ' Enables the MDI menu buttons according to this user's save and delete rights each time
        ' the form becomes active.
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, 0)

    End Sub

    Private Sub Incentivos_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If System.Diagnostics.Debugger.IsAttached Then
            ' Only under a debugger: puts the form name on the developer window's DDE control.
            Programador.DDE.Text = Me.Name & "," & Me.Name & ","
        End If
    End Sub

    Private Sub Incentivos_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)

        ' On close the Clipboard is emptied, the data source and references are released and every
        ' menu button is disabled before the form is disposed.
        My.Computer.Clipboard.Clear()
        Me.BackgroundImage = Nothing
        fgBrowse.DataSource = Nothing

        clsAcesso = Nothing
        clsForm = Nothing
        clsCtrls = Nothing
        clsKeyb = Nothing
        clsCellType = Nothing
        clsRegime = Nothing
        xmlForm = Nothing
        xmlGrade = Nothing

        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    Private Function FormAcessos() As Boolean

        Dim clsAppuser As New AGE.QSQL.UserApl

        drAcesso = clsAppuser.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, clsAcesso)

        ' Access requires both a rights row and a positive Ler (read) value; anything else blocks
        ' the form in Load.
        Return If(((drAcesso IsNot Nothing) And (clsAcesso.Ler > 0)), True, False)

    End Function

    Private Sub Incentivos_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Access must be checked before SetComps, and SetComps must succeed before anything below,
        ' because every later step reads xmlForm and xmlGrade.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If

        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If

        Dim x As Control
        ' Centres the form in the MDI client area: with a client width of 1000 and a form width of
        ' 600, Left is (1000 - 600) / 2 = 200.
        Me.Location = New Point((AGEDeclares.mdiRect.Width - Me.Width) / 2, ((AGEDeclares.mdiRect.Height - Me.Height) / 2))
        lbClose.Location = New Point(Me.Width - lbClose.Width - 1, 3)
        lbCaption.Location = New Point(2, 3)
        ' The caption label spans from the left edge up to the close label and serves as the drag
        ' handle.
        lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height - 1)

        InitUFS()

        ' Each XML row's datafield must name an existing control on the form; a missing one leaves
        ' x as Nothing and GetType fails.
        For Each nodeX As XmlNode In xmlForm.ChildNodes
            x = Me.Controls(nodeX.Attributes("datafield").Value)
            Select Case x.GetType()

                Case GetType(TextBox)
                    AddHandler x.Enter, AddressOf TextFocusGot
                    AddHandler x.Leave, AddressOf TextFocusLost
                    AddHandler x.Validating, AddressOf ValidControl

                    AddHandler x.DoubleClick, AddressOf TextDoubleClick

                    If nodeX.Attributes("browse").InnerText <> "" Then
                        ' A non-empty "browse" attribute assumes a matching "bw"+name label exists
                        ' to act as the lookup button.
                        AddHandler Me.Controls("bw" & x.Name).Click, AddressOf ClickBrowse
                    End If
                Case GetType(Label)
                    ' Labels become clickable links only when their row names a callfunction;
                    ' ClickObject then invokes that method by name.
                    If nodeX.Attributes("callfunction").Value <> "" Then
                        x.Cursor = lbClose.Cursor
                        AddHandler x.MouseClick, AddressOf ClickObject
                    End If
                Case GetType(DataGridView)
                    ' The lookup list is excluded from cell validation; only data grids get
                    ' DGVCellValidating.
                    If x.Name <> fgBrowse.Name Then
                        AddHandler CType(x, DataGridView).CellValidating, AddressOf DGVCellValidating
                        AddHandler x.Enter, AddressOf clsCtrls.CtrlFocus
                    End If
                Case Else
                    AddHandler x.Enter, AddressOf clsCtrls.CtrlFocus
            End Select
        Next

        ' Builds the decorative border labels listed in the "BorderBlue" XML, each with a neutral
        ' row tag so generic routines that read Tag find the attributes they expect.
        Dim xe As XElement = OForm.Controls.OpenXElement("BorderBlue", ETL.Global.PathXML)

        For Each xel As XElement In xe.Elements
            Dim lb As New Label With {.Name = xel.@Name, _
                                      .Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"}
            With lb
                .Parent = Me
                .BringToFront()
            End With

            OForm.Funcs.XEControlsProp(CType(lb, Control), xel, True)

        Next


        ' The grid stays locked until GETDados loads values for a complete key.
        FGrade.Enabled = False
        lbCaption.SendToBack()


        fgBrowse.BringToFront()
    End Sub

    Private Sub PosRegime(ByVal sender As TextBox)
        ' Changing Regime makes everything from UFR through the grid stale; ClearForm skips grids,
        ' so the grid rows are emptied separately.
        ClearForm(Me.Controls("UFR"), FGrade)
        DGCodes.ClearDGV(FGrade, 0, 2, 0, 0, 0)
    End Sub

    Private Sub PosUF(ByVal sender As TextBox)
        ClearForm(Me.Controls("IPICodigo"), FGrade)
        DGCodes.ClearDGV(FGrade, 0, 2, 0, 0, 0)
    End Sub

    Private Sub PosIPICodigo(ByVal sender As TextBox)
        DGCodes.ClearDGV(FGrade, 0, 2, 0, 0, 0)
    End Sub

    Private Function SetComps() As Boolean
        If Not AUTIOSQL.CheckBDConect Then
            Return False
        End If
        AUTIOSQL.SetDecimais()

        ' The form definition is looked up by the form's own name and the grid definition by
        ' "grincentivos"; either one missing aborts the load.
        xmlForm = DGCodes.OpenXMLElement(Me.Name)
        xmlGrade = DGCodes.OpenXMLElement("grincentivos")
        If xmlForm Is Nothing Or xmlGrade Is Nothing Then
            MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Stores the lookup list's design height in its Tag.
        fgBrowse.Tag = fgBrowse.Height

        Aplicacao.XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)

        Aplicacao.GradeStyle(FGrade, "Green")
        Aplicacao.GradeStyle(fgBrowse, "Green")

        Return True

    End Function

    Private Sub InitUFS()
        Dim i As Int32 = 0
        ' Builds the grid's columns from the grid XML before any rows are added; the Rows.Add and
        ' named-cell writes below rely on those columns existing.
        DGCodes.XDGChangeFormatSource(FGrade, xmlGrade.ChildNodes, 0, 0, 0, 1, 1, 0, 0)
        ' Loads the states of Brazil ordered by code; UF is aliased UFA so it lands in the grid
        ' column of that name.
        Dim dt = AUTIOSQL.RetDataTable("Select UF UFA,Descricao From UFS where Pais = 'Brasil' Order By UF", Nothing, Nothing, 1, False, False)
        If dt.Rows.Count > 0 Then
            With FGrade
                ' Read-only first: under Mono, adding rows to an EditOnEnter grid puts its first cell in edit,
                ' and that empty editor wrote "" over the first UF when it closed.
                .Columns("UFA").ReadOnly = True
                .Columns("Descricao").ReadOnly = True
                ' Adds one row per state, then fills them by position in query order; both
                ' exemption flags start unchecked.
                .Rows.Add(dt.Rows.Count)

                For Each linha As DataRow In dt.Rows
                    .Rows(i).Cells("UFA").Value = linha.Item(0)
                    .Rows(i).Cells("Descricao").Value = linha.Item(1)
                    .Rows(i).Cells("Isento").Value = False
                    .Rows(i).Cells("Isentox").Value = False
                    i += 1
                Next

                dt.Clear()
                dt.Dispose()
            End With
        Else
            With FGrade
                ' With no states found, the grid still gets three blank rows with the first column
                ' frozen and locked.
                .Rows.Add(3)
                .Columns.Item(0).Frozen = True
                .Columns.Item(0).ReadOnly = True
                .Columns.Item("UFA").ReadOnly = True
                .Visible = True
            End With
        End If

        FGrade.Visible = True
    End Sub

    Private Sub GETDados(ByVal sender As TextBox)
        DGCodes.ClearDGV(FGrade, 0, 2, 0, 0, 0)
        Dim i As Int32 = 0

        ' The grid's own XML row (at its TabIndex minus one) holds the "get" query and its key
        ' field.
        Dim currow = FGrade.TabIndex - 1
        Dim Node As XmlNode = xmlForm.ChildNodes(currow)

        If Aplicacao.SetGetNode(Node, "get", "getcodigo") = False Then
            Exit Sub
        End If
        ' The XSQLReplace call fills the query from the form's current control values; an empty
        ' result skips loading.
        Dim sSQLGet = AUTIOSQL.XSQLReplace(Me, Node.Attributes("get").InnerText, Node.Attributes("getcodigo").InnerText)

        If sSQLGet <> "" Then

            'caso essa tabela de origem grade possua o mesmo campo de origem do form
            'nao sera substituído no form
            Dim field As String = ""
            With FGrade

                Dim childs As Integer = .Columns.Count - 1

                Dim dt As DataTable = _
                    AUTIOSQL.RetDataTable(sSQLGet, Nothing, Nothing, 1, False, False)
                For Each dw As DataRow In dt.Rows
                    ' Result rows are matched to grid rows by state code, and rows whose state is
                    ' not in the grid are skipped.
                    i = DGGetUF(dw("UFA").ToString)
                    If i > -1 Then
                        For cont = 0 To childs
                            field = .Columns(cont).Name

                            ' Only grid columns that also exist in the result set are copied, so
                            ' grid-only columns such as Descricao keep their values.
                            If dt.Columns(field) IsNot Nothing Then
                                .Item(field, i).Value = dw.Item(field)
                            End If

                        Next

                    End If

                Next
            End With

            sSQLGet = ""

            ' Puts the cursor on the first row and then sends Home and Right keystrokes to move it
            ' to the first editable column.
            FGrade.CurrentCell = FGrade("UFA", 0)

            FGrade.Enabled = True
            System.Windows.Forms.SendKeys.Send("{HOME}{RIGHT}")
        End If

    End Sub

    Private Function DGGetUF(ByVal sValue As String) As Integer


        Dim i As Integer = -1
        If sValue <> "" Then

            With FGrade

                ' Uses VB Like with both sides lower-cased, so "sp" finds "SP"; *, ?, # and [ in
                ' the value act as wildcards.
                Dim lsRow = (From r As DataGridViewRow In .Rows() _
                            Where _
                            r.Cells("UFA").FormattedValue.ToString.ToLower Like sValue.ToLower).ToList

                ' Gives the first matching row's index, or -1 when the value is empty or nothing
                ' matches.
                If lsRow.Count > 0 Then

                    Dim vCell As DataGridViewCell = lsRow.First.Cells("UFA")
                    i = vCell.RowIndex

                End If

                lsRow.Clear()
                lsRow = Nothing

            End With
        End If
        Return i

    End Function

    Private Function UPDateForm() As Int32
        Dim idDoc As Int32 = 0

        ' Only rows marked nullvalue=0 are checked as required before saving.
        Dim lsNode As List(Of XmlNode) = _
        xmlForm.SelectNodes("//row[@nullvalue=0]").Cast(Of XmlNode).ToList

        If VDUPDate(lsNode) = False Then
            Return idDoc
        End If

        Using SQLTrans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction

            With FGrade

                ' Insert uses the data columns plus key columns (insert='icmsincentivos.key');
                ' update sets only the data columns.
                Dim lsGrade As XmlNodeList = _
                xmlGrade.SelectNodes("//row[@insert='icmsincentivos' or @insert='icmsincentivos.key']")

                Dim lsUpdate As XmlNodeList = _
                    xmlGrade.SelectNodes("//row[@insert='icmsincentivos']")

                Dim clausulaX As String = "CRTNr,UFR,IPICodigo"
                ' Key columns and values shared by every inserted row; single quotes are doubled,
                ' so O'X is sent as O''X.
                Dim ValueX As String = Aplicacao.DBNumber(Me.Controls("CRTNr").Text) & _
                            ",'" & Replace(Me.Controls("UFR").Text, "'", "''") & _
                            "','" & Replace(Aplicacao.ClearString(Me.Controls("IPICodigo").Text, ".-"), "'", "''") & "'"
                ' WHERE prefix ending in an open quote; each row appends its UFA and a closing
                ' quote, giving for example ...IPICodigo='x' And UFA='SP'.
                Dim whereX As String = "CRTNr=" & Aplicacao.DBNumber(Me.Controls("CRTNr").Text) & _
                                    " And UFR='" & Replace(Me.Controls("UFR").Text, "'", "''") & _
                                    "' And IPICodigo='" & Replace(Aplicacao.ClearString(Me.Controls("IPICodigo").Text, ".-"), "'", "''") & "' And UFA='"

                Dim childs As Int32 = .Columns.Count - 1
                Dim col As Int32 = 0
                ' Starts at 1 so a run that only deletes rows still counts as success and commits.
                idDoc = 1
                For Each row As DataGridViewRow In .Rows
                    Dim cmarc As Boolean = False
                    Dim cmarcx As Boolean = False

                    ' Scans the cells from column 2 onward. The loop exits early when the row has
                    ' data, so col staying in range means keep the row and running past childs
                    ' means the row is empty.
                    For col = 2 To childs
                        Dim ct As Type = row.Cells(col).GetType

                        If ct Is GetType(DataGridViewTextBoxCell) Then
                            ' Any non-empty text cell marks the row as having data.
                            If Not String.IsNullOrEmpty(row.Cells(col).FormattedValue) Then
                                Exit For
                            End If
                        ElseIf ct Is GetType(DataGridViewCheckBoxCell) Then
                            Select Case row.DataGridView.Columns(col).Name.ToLower
                                Case "isento"
                                    Try
                                        ' Isento is read from its edited value, so a tick not yet
                                        ' committed still counts; an unreadable value is reset to
                                        ' False.
                                        cmarc = Convert.ToBoolean(row.Cells(col).EditedFormattedValue)
                                    Catch ex As Exception
                                        row.Cells(col).Value = False
                                    End Try
                                Case "isentox"
                                    Try
                                        cmarcx = Convert.ToBoolean(row.Cells("Isentox").Value)
                                        ' Isento checked while Isentox is not counts as data;
                                        ' Isento with Isentox also checked does not by itself. The
                                        ' Isento column must come before Isentox, since cmarc is
                                        ' set when Isento is scanned.
                                        If cmarc <> cmarcx And cmarc = True Then
                                            Exit For
                                        End If
                                    Catch ex As Exception
                                        row.Cells("Isentox").Value = False
                                        If cmarc = True Then
                                            Exit For
                                        End If
                                    End Try
                            End Select
                        Else
                        End If
                    Next

                    Dim ufaValue As String = Replace(CStr(row.Cells("UFA").FormattedValue), "'", "''")

                    ' An empty row has its stored record deleted; only an error text in Mula.var
                    ' fails the save, whatever the return value.
                    If col > childs Then
                        Dim sql As String = "Delete ICMSIncentivos Where " & whereX & ufaValue & "'"
                        DGCodes.moInsertSql(sql, SQLTrans, Nothing)
                        If AGEDeclares.Mula.var <> "" Then
                            idDoc = 0
                            Exit For
                        End If
                    Else

                        Dim sql As String = "UPDate ICMSIncentivos Set " & clsForm.DGVSQLUpdate(row, lsUpdate, 1) _
                                                & " Where " & whereX & ufaValue & "'"

                        '****************************************************************************
                        idDoc = DGCodes.moInsertSql(sql, SQLTrans, Nothing)
                        '****************************************************************************
                        'INSERÇÂO ITEM
                        '****************************************************************************

                        If idDoc = 0 Then

                            If String.IsNullOrEmpty(AGEDeclares.Mula.var) Then

                                sql = "Insert Into ICMSIncentivos " & clsForm.DGVSQLInsert(row, lsGrade, clausulaX, ValueX, 1)

                                idDoc = DGCodes.moInsertSql(sql, SQLTrans, Nothing)

                                If idDoc = 0 Then
                                    Exit For
                                End If
                            Else
                                idDoc = 0
                                Exit For
                            End If
                        End If
                    End If

                Next

            End With

            ' Commits only if no row failed; afterwards PosUF clears the form from IPICodigo down
            ' and empties and locks the grid so the next code can be entered.
            If idDoc > 0 Then
                SQLTrans.Commit()
                Me.Controls("IPICodigo").Focus()
                PosUF(Me.Controls("UFR"))
                FGrade.Enabled = False

                Me.Controls("IPICodigo").Focus()
            Else
                SQLTrans.Rollback()
                ' Shows the error text left in Mula.var if there is one; the text is cleared after
                ' the transaction either way.
                MessageBox.Show(IIf(AGEDeclares.Mula.var <> "", AGEDeclares.Mula.var, "Não foi possível inserir Incentivo(s)"), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Me.FGrade.Focus()

            End If

            SQLTrans.Dispose()
        End Using

        AGEDeclares.Mula.var = ""

        Return idDoc

    End Function

    Private Function VDUPDate(ByVal Nodes As List(Of XmlNode)) As Boolean
        VDUPDate = True

        ' Sucesso is set before focusing the grid; if a handler run by that focus change clears
        ' it, the save is refused.
        AGEDeclares.Mula.Sucesso = True

        FGrade.Focus()

        Select Case True
            Case Not AGEDeclares.Mula.Sucesso
                VDUPDate = False
                Exit Function
            Case Not AUTIOSQL.CheckBDConect
                VDUPDate = False
                Exit Function
            ' A text cell still being edited blocks the save; check boxes are allowed because
            ' their edited value is read directly in UPDateForm.
            Case FGrade.IsCurrentCellDirty And Not TypeOf FGrade.CurrentCell Is DataGridViewCheckBoxCell
                MessageBox.Show("Termine a edição da célula atual e solicite gravação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                FGrade.EditingControl.Focus()
                VDUPDate = False
                Exit Function
        End Select

        ' Returns the name of the first required control that fails, or an empty string when all
        ' pass.
        Dim VDF As String = Aplicacao.VDUPDateForm(Me, Nodes)

        If VDF <> "" Then
            ' A disabled or hidden failing control cannot take focus, so its "focusfound"
            ' attribute names the control to focus instead.
            If _
            Not Me.Controls(VDF).Enabled Or Not Me.Controls(VDF).Visible Then
                VDF = xmlForm.ChildNodes(Me.Controls(VDF).TabIndex - 1).Attributes("focusfound").InnerText
            End If

            Me.Controls(VDF).Focus()
            VDUPDate = False

            Exit Function
        End If

        Return True

    End Function

    Private Function CancelInput() As Int32
        ' Always returns 1.
        CancelInput = 1
        Me.Controls("Regime").Focus()
        ' Clears every non-grid field from Regime through NDescricao, then empties and locks the
        ' grid, leaving the form ready for a new key.
        ClearForm(Me.Controls("Regime"), Me.Controls("NDescricao"))
        DGCodes.ClearDGV(FGrade, 0, 2, 0, 0, 0)
        FGrade.Enabled = False

    End Function

    Private Sub ClearForm(ByVal sender As Control, ByVal senderx As Control)


        Dim lstabx As Int32 = sender.TabIndex
        Dim hstabx As Int32 = senderx.TabIndex

        ' Collects every non-grid control whose tab index lies in the inclusive range, in tab
        ' order; if the two bounds are 1 and 5, tabs 1 to 5 are cleared.
        Dim xlst = From Ctr As Control In Me.Controls.OfType(Of Control).ToList _
            Where Ctr.TabIndex >= lstabx And _
            Ctr.TabIndex <= hstabx And _
            Not TypeOf Ctr Is DataGridView _
        Order By Ctr.TabIndex

        clsCtrls.ClearControls(xlst)

    End Sub

    Private Sub FGrade_CellEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles FGrade.CellEnter
        With FGrade
            Aplicacao.GradeCellEnter(CType(sender, DataGridView), e)
            ' The header cell Tag holds the index of the column's row in the grid XML.
            Dim indexNode As Integer = CInt(.Columns(e.ColumnIndex).HeaderCell.Tag)

            With xmlGrade.ChildNodes(indexNode)
                ' Sets the type, length and decimal places that the shared Keyb.Num key filtering
                ' applies to this cell.
                Keyb.Num.Tipo = .Attributes("vbtype").InnerText.ToLower
                Keyb.Num.Tam = CInt(.Attributes("tamanho").Value)
                Keyb.Num.Dec = CInt(.Attributes("decimal").Value)
            End With

            nRowChange = e.RowIndex
        End With
    End Sub

    Private Sub FGrade_CellLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles FGrade.CellLeave
        Aplicacao.GradeCellLeave(CType(sender, DataGridView), e)
    End Sub

    Private Sub FGrade_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles FGrade.CellPainting
        Aplicacao.GradeCellPainting(CType(sender, DataGridView), e)
    End Sub

    Private Sub FGrade_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles FGrade.DataError
        ' Handling the event keeps the grid from showing its default error dialog for bad cell
        ' values.
        e.Cancel = False
    End Sub


    Private Sub FGrade_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles FGrade.EditingControlShowing
        With FGrade
            ' Configures the editing box from the column's XML row, found through the header Tag
            ' as in CellEnter.
            Dim indexNode As Integer = CInt(.Columns(.CurrentCell.ColumnIndex).HeaderCell.Tag)
            DGCodes.DGEditControlShow(e.Control, xmlGrade.ChildNodes(indexNode))
        End With
    End Sub

    Private Sub FGrade_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles FGrade.KeyDown
        With FGrade

            Dim childIndex = .CurrentCell.ColumnIndex

            Dim Indice As Integer = CInt(.Columns(childIndex).HeaderCell.Tag)

            Dim Node As XmlNode = xmlGrade.ChildNodes(Indice)

            ' Starts as unhandled; only paths that finish in DGVExitCell with a handled result or
            ' a rejected key set it True, which tells ProcessCmdKey to consume the key.
            AGEDeclares.Mula.Sucesso = False

            Select Case e.KeyData
                Case Keys.Enter, Keys.Tab

                    Select Case True
                        ' On a read-only cell Enter and Tab keep the grid's default behaviour.
                        Case .CurrentCell.ReadOnly
                            Exit Sub
                        Case Else
                            Select Case True
                                Case Node.Attributes("vbtype").InnerText.ToLower = "checkbox"
                                    AGEDeclares.Mula.key = e.KeyCode
                                    ' Check boxes need no validation and move straight to the next
                                    ' cell.
                                    DGVExitCell(Node, .CurrentCell, False)

                                Case Else
                                    ' Only columns with a "focusfound" target are validated and
                                    ' moved by hand; the others leave Enter and Tab to the grid.
                                    If Node.Attributes("focusfound").InnerText <> "" Then
                                        AGEDeclares.Mula.key = e.KeyCode

                                        ' The event-args class exposes no public constructor, so
                                        ' the internal one is invoked to build arguments for a
                                        ' direct validation call.
                                        Dim myObj As ConstructorInfo = GetType(DataGridViewCellValidatingEventArgs). _
                                        GetConstructors(BindingFlags.NonPublic Or BindingFlags.Instance)(0) ' only one constructor
                                        Dim ce As DataGridViewCellValidatingEventArgs = _
                                        DirectCast(myObj.Invoke(New Object() {childIndex, .CurrentRow.Index, .CurrentCell.Value}), DataGridViewCellValidatingEventArgs)

                                        DGVCellValidating(.CurrentCell, ce)
                                        ' Moves on only if validation accepted the value;
                                        ' ce.Cancel tells DGVExitCell to stay on the cell.
                                        DGVExitCell(Node, .CurrentCell, ce.Cancel)
                                    Else
                                        Exit Sub
                                    End If

                            End Select
                    End Select

                Case Keys.F10
                    ' Records the grid, row and column as the caller so the lookup list can return
                    ' to this cell.
                    vtControlCall(0) = "fgrade"
                    vtControlCall(1) = .CurrentRow.Index
                    vtControlCall(2) = .CurrentCell.ColumnIndex

                    DGCodes.XDGBrwColumn(fgBrowse, .CurrentRow, Node, Nothing)

                Case Keys.Delete And Math.Abs(clsAcesso.Excluir) = 1

                Case Else
                    If FGrade.IsCurrentCellInEditMode Then
                        ' A False result from KeybTextBox leaves Sucesso True, so ProcessCmdKey
                        ' consumes the key.
                        AGEDeclares.Mula.Sucesso = Not Aplicacao.KeybTextBox(CType(.EditingControl, TextBox), _
                                                                  New KeyEventArgs(e.KeyCode), _
                                                                  xmlGrade.ChildNodes(Indice))
                    End If


            End Select

        End With

    End Sub

    Private Sub DGVCellValidating(ByVal sender As Object, _
               ByVal e As DataGridViewCellValidatingEventArgs)

        ' Re-entry guard for the EndEdit call below.
        If EndEditing Then Exit Sub
        Dim grade As DataGridView

        If TypeOf sender Is DataGridView Then
            grade = CType(sender, DataGridView)
        ElseIf TypeOf sender Is DataGridViewCheckBoxCell Then
            ' Check box cells are never validated here.
            Exit Sub
        Else
            grade = CType(sender, DataGridViewTextBoxCell).DataGridView
        End If

        With grade
            ' Runs only while a cell is being edited; the typed text is compared with the cell's
            ' committed value after removing the "unformat" characters.
            If .EditingControl Is Nothing Then Exit Sub
            Dim indexRow As Int32 = e.RowIndex
            Dim childIndex As Int32 = e.ColumnIndex
            'COLUMN PK
            Dim Indice As Integer = CInt(.Columns(childIndex).HeaderCell.Tag)
            Dim Node As XmlNode = xmlGrade.ChildNodes(Indice)
            Dim oldValue As String = Aplicacao.ClearString(CStr(.CurrentCell.FormattedValue), Node.Attributes("unformat").InnerText)

            Select Case True

                ' Empty input goes to the column's "callfunctionx" method when one is set,
                ' otherwise to the null rule of CellNullEmpty.
                Case .EditingControl.Text = ""

                    If Node.Attributes("callfunctionx").InnerText.ToString <> "" Then
                        '**************************************************************
                        Try

                            Dim key0 As Int32 = AGEDeclares.Mula.key
                            ' The method is found by name, ignoring case, and receives the text,
                            ' row, column and XML row; it returns True to accept.
                            e.Cancel = Not (Me.GetType().InvokeMember(Node.Attributes("callfunctionx").InnerText, _
                             CType(System.Reflection.BindingFlags.NonPublic Or _
                                   System.Reflection.BindingFlags.IgnoreCase Or _
                                   System.Reflection.BindingFlags.Instance Or _
                                   System.Reflection.BindingFlags.InvokeMethod, System.Reflection.BindingFlags), _
                             Nothing, Me, New Object() {.EditingControl.Text, indexRow, e.ColumnIndex, Node}))

                            If Not e.Cancel Then
                                ' If the called method set key to -1 the key pressed before the
                                ' call is restored, otherwise it becomes 0: a Tab (9) saved as
                                ' key0 comes back as 9, so DGVExitCell still moves. Accepted empty
                                ' input skips EndEdit and callfunction.
                                AGEDeclares.Mula.key = IIf(AGEDeclares.Mula.key = -1, key0, 0)
                                Exit Sub
                            End If

                        Catch ex As Exception
                            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                            e.Cancel = True

                        End Try

                    Else

                        e.Cancel = Not clsCellType.CellNullEmpty(.EditingControl.Text, Node)

                    End If

                ' Unchanged text is accepted without further checks; if it is empty the key is
                ' zeroed so no navigation follows.
                Case .EditingControl.Text = oldValue
                    AGEDeclares.Mula.key = IIf(.EditingControl.Text = "", 0, AGEDeclares.Mula.key)
                    Exit Sub
                Case Else
                    'verifica numerico e tipo
                    Select Case clsCellType.CellType(.EditingControl.Text, oldValue, Node)
                        Case 1
                            e.Cancel = False
                        Case 0 : e.Cancel = True
                        Case 2
                            Exit Sub
                    End Select

            End Select

            If Not e.Cancel Then
                '*NODE COMPLEMENT VALIDATION
                If Node.Attributes("callfunction").InnerText.ToString <> "" Then
                    Try
                        e.Cancel = Not Me.GetType().InvokeMember(Node.Attributes("callfunction").InnerText, _
                             CType(System.Reflection.BindingFlags.NonPublic Or _
                                   System.Reflection.BindingFlags.IgnoreCase Or _
                                   System.Reflection.BindingFlags.Instance Or _
                                   System.Reflection.BindingFlags.InvokeMethod, System.Reflection.BindingFlags), _
                             Nothing, Me, New Object() {.EditingControl.Text, indexRow, e.ColumnIndex, Node})

                    Catch ex As Exception
                        MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                        e.Cancel = True

                    End Try

                End If
            End If

            If Not e.Cancel Then
                ' EndEditing is held True around EndEdit because ending the edit can raise
                ' CellValidating again.
                EndEditing = True : .EndEdit() : EndEditing = False

            Else
                ' A rejected value is replaced in the editor by the old value.
                clsCtrls.ResetTextValue(CType(.EditingControl, TextBox), oldValue)
            End If

        End With
    End Sub

    Private Sub DGVExitCell(ByVal Node As XmlNode, curcell As DataGridViewCell, ByVal ecancel As Boolean)

        Dim focusfound As String = Node.Attributes("focusfound").InnerText.ToLower
        Dim datafield As String = Node.Attributes("datafield").InnerText.ToLower

        Select Case True
            ' On accept with a navigation key, the target is the column's "focusfound" or else the
            ' next visible column; targeting the same column moves down a row, so from row 3
            ' nRowChange becomes 4.
            Case Not ecancel And AGEDeclares.Mula.key > 0

                Dim nextcolumn As DataGridViewColumn = _
                curcell.DataGridView.Columns.GetNextColumn(curcell.DataGridView.Columns(curcell.ColumnIndex), _
                                               DataGridViewElementStates.Visible, _
                                               DataGridViewElementStates.None)

                If focusfound = "" Then
                    focusfound = nextcolumn.Name.ToLower
                End If

                If focusfound = datafield Then
                    nRowChange = curcell.RowIndex + 1
                End If

                ActiveCell(focusfound)

            ' On accept without a key, the key is left for default processing.
            Case Not ecancel And AGEDeclares.Mula.key = 0
                AGEDeclares.Mula.Sucesso = False
                Exit Sub

        End Select

        ' Reached after moving, or after a rejection, which keeps the cell; both consume the key
        ' and clear the marker.
        AGEDeclares.Mula.Sucesso = True

        AGEDeclares.Mula.key = 0

    End Sub

    Private Sub ActiveCell(Optional ByVal ColFoco As Object = "Codigo")
        ' Makes the cell at nRowChange in the named column current; the default column name is
        ' "Codigo".
        clsCtrls.DGVActiveCell(FGrade, nRowChange, ColFoco)
    End Sub

#Region "Browse"

    Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
        Aplicacao.GradeCellEnter(CType(sender, DataGridView), e)
    End Sub

    Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
        Aplicacao.GradeCellLeave(CType(sender, DataGridView), e)
    End Sub

    Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
        Aplicacao.GradeCellPainting(CType(sender, DataGridView), e)
    End Sub

    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' Double-click picks the row just as Enter does.
        fgBrowse_KeyDown(sender, New System.Windows.Forms.KeyEventArgs(Keys.Enter))
    End Sub

    Private Sub fgBrowse_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) _
    Handles fgBrowse.KeyDown
        Dim n As Integer = 0
        Select Case e.KeyCode

            Case Keys.Enter
                ' Copies the chosen row into the form controls whose names match its columns.
                DGCodes.DGRowToControls(Me, fgBrowse.CurrentRow)

                Dim txt As TextBox = CType(Me.Controls(vtControlCall(0)), TextBox)
                'Node FORM
                Dim Node As XmlNode = xmlForm.ChildNodes(txt.TabIndex - 1)
                vtControlCall(0) = ""
                ' Validating is detached while the calling box is filled, so ValidControl does not
                ' re-check the value just taken from the list; it is attached again below.
                RemoveHandler txt.Validating, AddressOf ValidControl
                DGCodes.DGExitBrowseForm(txt, Node)

                ' With focusnfoundbw = "get" the related data is loaded at once, from the box
                ' named in "getcodigo" when this row has no "get" query of its own.
                If Node.Attributes("focusnfoundbw").InnerText.ToString.ToLower = "get" Then
                    Dim txtget As TextBox
                    If Node.Attributes("get").InnerText = "" Then
                        txtget = CType(Me.Controls(Node.Attributes("getcodigo").InnerText), TextBox)
                    Else
                        txtget = txt
                    End If

                    Aplicacao.XmlGetControls(txtget, _
                    xmlForm.ChildNodes(txtget.TabIndex - 1), 1, Nothing, "get", "getcodigo")
                End If

                AddHandler txt.Validating, AddressOf ValidControl


            Case Keys.Escape
                ' Escape restores the previous value when a text box opened the browse, returns
                ' to the calling grid when a grid opened it, and otherwise moves on to the next
                ' control.
                Select Case vtControlCall(0) <> ""
                    Case True

                        If TypeOf Me.Controls(vtControlCall(0)) Is TextBox Then
                            Dim txt As TextBox = CType(Me.Controls(vtControlCall(0)), TextBox)
                            vtControlCall(0) = ""
                            If txt.Tag.ToString <> "" Then
                                txt.Text = txt.Tag
                            End If
                            txt.Focus()
                        Else
                            Dim ctrlCall As Control = Me.Controls(vtControlCall(0))
                            vtControlCall(0) = ""
                            ctrlCall.Focus()
                        End If
                    Case False
                        fgBrowse.SelectNextControl(fgBrowse, True, True, False, True)
                End Select


            Case Else
                ' Other keys go to incremental search in the list.
                DGCodes.DGFindKey(fgBrowse, e)
        End Select

    End Sub

    Private Sub fgBrowse_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles fgBrowse.LostFocus
        ' A text-box caller still recorded here means the list closed without a pick or Escape, so
        ' the box gets back the previous value kept in its Tag.
        If vtControlCall(0) <> "" AndAlso TypeOf Me.Controls(vtControlCall(0)) Is TextBox Then
            Dim txt As TextBox = CType(Me.Controls(vtControlCall(0)), TextBox)
            If txt.Tag.ToString <> "" Then
                txt.Text = txt.Tag
            End If
        End If

        ' Leaving the list always hides it, drops its data, resets its tab position and forgets
        ' the caller.
        fgBrowse.DataSource = Nothing
        fgBrowse.Visible = False
        fgBrowse.TabIndex = 0

        vtControlCall = {"", "", ""}

    End Sub
#End Region

#Region "MOVER FORM"
    Private Sub lbCaption_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseMove

        If isMouseDown Then
            Dim mousePos As Point = Control.MousePosition
            ' The new location is the cursor position plus the negated click point: a press at
            ' (40,5) with the cursor at (300,200) gives (260,195).
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos

        End If
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseDown

        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True

    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseUp

        isMouseDown = False

    End Sub


    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        If TypeOf Me.ActiveControl Is TextBox Then
            ' The active box's Leave and Validating handlers and the grid's cell validation are
            ' removed first so that validation cannot cancel the close.
            RemoveHandler Me.ActiveControl.Leave, AddressOf TextFocusLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf ValidControl
        End If

        RemoveHandler Me.FGrade.CellValidating, AddressOf DGVCellValidating

        Me.Close()
    End Sub
#End Region

    Private Sub XBrowse()
        ' Reloads the form definition and sets up the controls again from it.
        xmlForm = DGCodes.OpenXMLElement(Me.Name)
        Aplicacao.XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)

    End Sub


End Class
