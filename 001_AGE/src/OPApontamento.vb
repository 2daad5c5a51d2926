Imports ACBrLib.Core
Imports System.Data.Common
Imports System.Data.SqlClient
Imports AGE.QSQL
Imports AGE.AGEGrid
Imports AGE.AGETables
Imports System.Xml.Linq

Public Class OPApontamento
    ''' <summary>
    ''' isMouseDown and mouseOffset let the user drag the borderless form by its caption label:
    ''' MouseDown sets them, MouseMove reads them and MouseUp clears the flag.
    ''' </summary>
    Dim isMouseDown As Boolean = False
    Dim mouseOffset As Point
    ''' <summary>
    ''' First grid row used when loading or leaving the grid. It starts at 0, so PosTurno writes
    ''' query rows from the top and InitDefault leaves row 0.
    ''' </summary>
    Dim nRowItens As Integer = 0
    ''' <summary>
    ''' SerieEstoque and SerieDoc are filled by SetComps from the counter series row. InsertForm
    ''' passes them to Contadores to reserve the occurrence and document numbers.
    ''' </summary>
    Dim SerieEstoque As String = ""
    Dim SerieDoc As String = ""
    ''' <summary>
    ''' Set from personal parameter 8400 in SetComps, or 0 when that row is missing. VDRegras
    ''' rejects scrap above the produced quantity when it is 0, and only asks for confirmation
    ''' otherwise.
    ''' </summary>
    Dim RSP As Integer
    Dim drAcesso As DataRow
    Dim clsForm As New AGEForms.AGEForm
    Dim clsCtrls As New AGEForms.FormControls
    Dim clsKeyb As New AGEForms.KeyBoard
    ''' <summary>
    ''' Filled through GetAcesso in FormAcessos. Ler decides whether the form opens, Gravar enables
    ''' the insert button on activation, and Excluir is tested by the grid's Delete key.
    ''' </summary>
    Dim clsAcesso As AGEClass.Acessocls
    Dim clsRotina As New QSQL.UserApl
    Dim clsGetTable As New AGETables.GetTables
    Dim clsValue As New AGEForms.AGEValue
    Dim TTipForm As ToolTip
#Region "Form"
    ''' <summary>
    ''' Applied when the window handle is created, so the form and all child controls paint together
    ''' double-buffered, which reduces flicker over the background image.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or 33554432 'Turn on WS_EX_COMPOSITED
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Runs before the focused control sees the key. Keys.F1 through Keys.F9 (112 to 120) are
    ''' consumed and sent to TeclasAcao; F10 is 121 and falls outside the range. A modifier such as
    ''' Shift adds 65536, so Shift+F1 also falls outside. Back and Delete always go to the base
    ''' handling.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If (keyData >= Keys.F1) And (keyData < Keys.F10) Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = Keys.Delete Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
        Dim cTrl As Control = Control.FromHandle(msg.HWnd)
        Select Case cTrl.GetType()
            Case GetType(TextBox)
                Dim ctrlText As TextBox = CType(cTrl, TextBox)
                Select Case keyData
                    ' A single-line TextBox treats Enter and Tab alike: focus moves forward in tab
                    ' order, wrapping at the end, and the key is consumed. Multiline boxes keep
                    ' Enter for new lines.
                    Case Keys.Enter, Keys.Tab
                        If Not (ctrlText.Multiline) Then
                            ' The Deactivate handler checks Mula.key and skips VDActiveCtrl while
                            ' it holds Enter.
                            Mula.key = Keys.Enter
                            cTrl.Parent.SelectNextControl(ctrlText, True, True, False, True)
                            Return True
                        End If
                        Return MyBase.ProcessCmdKey(msg, keyData)
                    Case Keys.Down
                        ' When Keyb.Num.Brw is false, the Select ends without returning and the
                        ' key reaches the base handling at the bottom.
                        If Keyb.Num.Brw Then
                            clsCtrls.ClickBrowse(ctrlText, New System.EventArgs)
                            Return True
                        End If
                    Case Else
                        ' KeybTxtBox decides the key: True lets the base class process it, and
                        ' False swallows it by returning True.
                        Return If(clsKeyb.KeybTxtBox(ctrlText, New KeyEventArgs(keyData)), MyBase.ProcessCmdKey(msg, keyData), True)
                End Select
            Case GetType(CheckBox)
                ' Enter on a CheckBox moves to the next control instead of toggling it.
                If keyData = Keys.Enter Then
                    cTrl.Parent.SelectNextControl(cTrl, True, True, False, True)
                    Return True
                End If
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' Action keys come from ProcessCmdKey. F1 opens the default browser on a help search built
    ''' from the form caption, with spaces turned into '+'. F3 runs CancelInput. Every other key in
    ''' the range is swallowed without action.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                Process.Start("https://help.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
        End Select
    End Sub
    ''' <summary>
    ''' Runs each time the form gains focus. The caption is re-registered and the insert button
    ''' follows the current write permission (Gravar = 1) every time the user returns to the form.
    ''' </summary>
    Private Sub OPApontamento_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetWindowText(tbForms.Rows(0).Item(0), Me.Handle)
        MenuBotoes(0, 0, 1, 0, 0, 0)
        cmdIns.Enabled = IIf(clsAcesso.Gravar = 1, True, False)
        SetCurDecimal(1)
    End Sub
    Private Sub OPApontamento_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If System.Diagnostics.Debugger.IsAttached Then Programador.DDE.Text = Me.Name & "," & Me.Name & ","
    End Sub
    ''' <summary>
    ''' Removes the queries stored for this form name, drops the helper references and calls
    ''' ExitForm with the handle. Deactivate checks clsCtrls for Nothing so it does nothing after
    ''' this point.
    ''' </summary>
    Private Sub OPApontamento_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        clsGetTable.DelFormQuery(Me.Name)
        TTipForm = Nothing
        fgBrowse.DataSource = Nothing
        Me.BackgroundImage = Nothing
        drAcesso = Nothing
        clsRotina = Nothing
        clsAcesso = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing
        ExitForm(Me.Handle.ToInt32)
        MyBase.Dispose()
    End Sub
    ''' <summary>
    ''' The order matters. SetComps sizes the form and builds the XML-driven controls that
    ''' FormAcessos and the later steps use, and either failure closes the form. GetParametros must
    ''' run before InitDefault because InitDefault's PreSerie reads the default series that
    ''' GetParametros writes into the OPSerie tag.
    ''' </summary>
    Private Sub OPApontamento_Load(sender As Object, e As EventArgs) Handles Me.Load
        tbForms.Rows.Add(Me.Handle)
        If Not SetComps() Then
            Me.Close()
        ElseIf Not FormAcessos() Then
            Me.Close()
        Else
            GetParametros()
            FGrade.BringToFront()
            VisualFind.BringToFront()
            lbCaption.SendToBack()
            InitDefault()
            ' Each element of the "BorderBlue" XML becomes a Label on the form, named from its
            ' Name attribute, with its other properties applied by XEControlsProp.
            Dim XEFile As XElement = OForm.Controls.OpenXElement("BorderBlue", PathXML)
            For Each control In XEFile.Elements
                Dim ctrl As New Label With {.Name = control.@Name, .Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"}
                With ctrl
                    .Parent = Me
                    .BringToFront()
                    OForm.Funcs.XEControlsProp(ctrl, control, True)
                End With
            Next
        End If
    End Sub
    ''' <summary>
    ''' Uses a local UserApl that shadows the field of the same name. The result is True only when
    ''' an access row is returned and the read level Ler is above zero.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim clsRotina As New UserApl
        drAcesso = clsRotina.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        Return (drAcesso IsNot Nothing) And (clsAcesso.Ler > 0)
    End Function
    ''' <summary>
    ''' A double click in the browse grid acts like pressing Enter in it, so both paths pick a row
    ''' through DGVNavKeyDown.
    ''' </summary>
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub
    ''' <summary>
    ''' The grid tag's datafield attribute names the control the browse grid feeds. Removing TxtLost
    ''' before adding it keeps exactly one subscription, however many times the grid gains focus.
    ''' </summary>
    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus
        Dim xElem As XElement = XElement.Parse(sender.tag)
        Dim cTrl As Control = Me.Controls(xElem.@datafield)
        If TypeOf cTrl Is TextBox Then RemoveHandler cTrl.Leave, AddressOf clsCtrls.TxtLost : AddHandler cTrl.Leave, AddressOf clsCtrls.TxtLost
    End Sub
    ''' <summary>
    ''' Tab and Shift+Tab are caught only when the datafield target is itself a DataGridView. The
    ''' current cell value is copied into its editing control. Plain Tab also returns focus to that
    ''' editor and stores the negated Escape code in Mula.key instead of Escape.
    ''' </summary>
    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim bFlag As Boolean = False
        Select Case e.KeyData
            Case Keys.Tab
                bFlag = True
            Case Keys.Shift Or Keys.Tab
                bFlag = True
        End Select
        If bFlag Then
            Dim xElem As XElement = XElement.Parse(Me.fgBrowse.Tag)
            Dim cTrl As Control = Me.Controls(xElem.@datafield)
            If TypeOf cTrl Is DataGridView Then
                With CType(cTrl, DataGridView)
                    .EditingControl.Text = .CurrentCell.Value
                    Mula.key = Keys.Escape
                    If e.KeyData = Keys.Tab Then
                        .EditingControl.Focus()
                        Mula.key = -Keys.Escape
                    End If
                End With
            End If
        End If
    End Sub
#End Region
#Region "rotinas Padrao Indexador"
    ''' <summary>
    ''' Puts the default series in OPSerie, then returns False without a database connection.
    ''' Otherwise it returns the result of the required-field check.
    ''' </summary>
    Private Function VDUPDate() As Boolean
        Dim bFlag As New Boolean
        bFlag = True
        PreSerie(CType(Me.Controls("OPSerie"), TextBox), XElement.Parse(Me.Controls("OPSerie").Tag))
        With Me.FGrade
            If True = (Not CheckBDConect()) Then
                bFlag = False
            Else
                bFlag = VDNullValue() 'seta valores nulos
            End If
        End With
        Return bFlag
    End Function
    ''' <summary>
    ''' Checks the controls whose tag has nullvalue "0". If TextNullValue returns a control, focus
    ''' goes to it, or to the control named by its focusfound attribute when it is hidden or
    ''' disabled, and the check fails.
    ''' </summary>
    Private Function VDNullValue() As Boolean
        Dim bFlag As New Boolean
        Dim cTrls As IEnumerable(Of Control) = clsForm.SelectTexts(Me.Controls, "nullvalue", {"0"})
        Dim cTrl As Control = clsCtrls.TextNullValue(cTrls)
        If Not cTrl Is Nothing Then
            If (Not cTrl.Visible) Or (Not cTrl.Enabled) Then ' Se campo não visível passa foco para focusfound
                Dim elem As XElement = XElement.Parse(cTrl.Tag)
                Me.Controls(elem.@focusfound).Focus()
            Else
                cTrl.Focus()
            End If
            bFlag = False
        Else
            bFlag = True
        End If
        Return bFlag
    End Function
#End Region

    ''' <summary>
    ''' Bound to F3. It clears the controls from index 1 to the last one whose notify tag matches
    ''' "s.", then rebuilds the empty grid and the default series. It refills the user and member
    ''' numbers from EPC and returns focus to the date.
    ''' </summary>
    Private Sub CancelInput()
        Dim cTrl As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, 1, Me.Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(cTrl)
        clsCtrls.MCControls(cTrl)
        InitDefault()
        Me.Controls("UsuarioNr").Text = EPC.UserNr
        Me.Controls("MembroNr").Text = EPC.MembroNr
        Me.Controls("Dia").Focus()
    End Sub
    ''' <summary>
    ''' InitGradeRows must run first so that row nRowItens exists when GradeCellLeave is called for
    ''' it; PreSerie then restores the default series.
    ''' </summary>
    Private Sub InitDefault()
        InitGradeRows(200)
        GradeCellLeave(FGrade, New DataGridViewCellEventArgs(FGrade.CurrentCell.ColumnIndex, nRowItens))
        PreSerie(CType(Me.Controls("OPSerie"), TextBox), XElement.Parse(Me.Controls("OPSerie").Tag))
    End Sub
    ''' <summary>
    ''' Returns False, and the Load handler closes the form, when any step fails: no connection, no
    ''' background image, control setup failing, an empty or failing operation query, a missing
    ''' series or InitGrade.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim Flag As Boolean = False
        If CheckBDConect() Then
            Dim FormSize As New Size
            Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", FormSize)
            ' The form's size comes from its background image, so a width of 0 means the image
            ' could not be loaded.
            If FormSize.Width = 0 Then
                Return False
            End If
            ' Centres the form in mdiRect. For example, an area of 1200×800 and a form of 800×600
            ' place it at (200, 100).
            Me.Location = New Point((mdiRect.Width - FormSize.Width) / 2, (mdiRect.Height - FormSize.Height) / 2)
            lbClose.Location = New Point(FormSize.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Point(2, 2)
            ' The caption label spans from the left edge to just before the close label, at the
            ' same height.
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
            Me.Size = FormSize
            SetDecimais()
            Flag = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
            If Flag Then
                Dim ctrl As XElement = XElement.Parse(Me.Controls("OperacaoNr").Tag)
                Dim QSQLItem() As String = clsGetTable.GetFormQuery(Me.Name, ctrl.@get, ctrl.@getcodigo)
                ' An empty query text fails setup silently, with no message.
                Flag = QSQLItem(0) <> ""
                If Flag Then
                    ' DTReturn reports through Flag whether the query ran. Exactly one operation
                    ' row is required, and its values are copied into the controls whose relation
                    ' tag is "APT".
                    Dim dm As DataTable = clsGetTable.DTReturn(QSQLItem(0), Nothing, SQLConnect, False, False, Flag)
                    If Flag And (dm.Rows.Count = 1) Then
                        Dim Assoc As IEnumerable(Of Control)
                        Assoc = clsForm.SelectCtrls(Me.Controls, "relation", {"APT"})
                        clsForm.DROfCtrls(Assoc, dm.Rows(0))
                        GradeStyle(FGrade, "Blue")
                        ' DGVBlue's font is swapped only while styling fgBrowse, so the browse
                        ' grid uses the form's font while other grids styled with "Blue" keep the
                        ' original.
                        Dim saveFont As Font = DGVBlue.Font
                        DGVBlue.Font = Me.Font
                        GradeStyle(fgBrowse, "Blue")
                        DGVBlue.Font = saveFont
                        TTipForm = New ToolTip With {.AutoPopDelay = 5000, .InitialDelay = 1000, .ReshowDelay = 500, .ShowAlways = True, .IsBalloon = True}
                        TTipForm.SetToolTip(VisualFind, "Também F10")
                        lbCaption.SendToBack()
                        FGrade.BringToFront()
                        Dim clsRotina As New QSQL.Personal
                        ' Requests the "Estoque" series and the series named by the Contador
                        ' control in one row. If Contador holds X, the call gets "Estoque,X" and
                        ' the row's columns Estoque and X are read.
                        Dim nSeries As DataRow = clsRotina.NSeries("Estoque," & Me.Controls("Contador").Text)
                        If True = IsDBNull(nSeries("Estoque")) Then
                            MessageBox.Show("Não encontrado Série Estoque", "Menu Tabela/Contadores", MessageBoxButtons.OK, MessageBoxIcon.None)
                            Flag = False
                        ElseIf True = IsDBNull(nSeries(Me.Controls("Contador").Text)) Then
                            MessageBox.Show("Não encontrado Série " & Me.Controls("Contador").Text, "Menu Tabela/Contadores", MessageBoxButtons.OK, MessageBoxIcon.None)
                            Flag = False
                        Else
                            SerieEstoque = nSeries("Estoque")
                            SerieDoc = nSeries(Me.Controls("Contador").Text)
                            ' The grid columns are built only when both series exist. A missing
                            ' series shows a message and leaves Flag False.
                            Flag = InitGrade()
                        End If
                        ' This runs even when a series was missing, and it does not change Flag.
                        Dim RowPer As DataRow = clsRotina.NPersonal("8400,8500")
                        If RowPer IsNot Nothing Then
                            RSP = Val(RowPer("8400")) 'Trabalha Responsavel Pela Produção
                            Me.Controls("BlockLocal").Text = Val(RowPer("8500"))
                        Else
                            RSP = 0 'Trabalha Responsavel Pela Produção
                            Me.Controls("BlockLocal").Text = 0
                        End If
                        ' The entry date defaults to today; PosDia later rejects later dates.
                        Me.Controls("Dia").Text = Now.ToShortDateString
                        Me.Controls("UsuarioNr").Text = EPC.UserNr
                        Me.Controls("MembroNr").Text = EPC.MembroNr
                    Else
                        MsgBox("Não foi localizada operação Produção.", MsgBoxStyle.Information, "Apontamento de Produção")
                        Flag = False
                    End If
                End If
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        Return Flag
    End Function
    ''' <summary>
    ''' Checks run in order and the first failure stops, with focus on the offending field. Text
    ''' that does not parse counts as 0. For example, Qtde 10, QtdeR1 3 and QtdeR2 8 give 11
    ''' scrapped, which is rejected when RSP is 0 and needs a Yes otherwise.
    ''' </summary>
    Private Function VDRegras() As Boolean
        Dim bFlag As New Boolean
        Dim QtdeOP As Decimal = 0.0
        Dim QtdeR1 As Decimal = 0.0
        Dim QtdeR2 As Decimal = 0.0
        Dim QtdeQ As Decimal = 0.0
        Dim nLimite As Decimal = 0.0
        Dim Saldo As Decimal = 0.0
        Decimal.TryParse(Me.Controls("Qtde").Text, QtdeOP)
        Decimal.TryParse(Me.Controls("QtdeR1").Text, QtdeR1)
        Decimal.TryParse(Me.Controls("QtdeR2").Text, QtdeR2)
        QtdeQ = QtdeR1 + QtdeR2
        bFlag = VDNullValue()
        ' VDNullValue has already moved focus and returned False, so nothing more is needed here.
        If Not bFlag Then
        ElseIf Me.Controls("hTermino").Text < Me.Controls("hInicio").Text Then
            MessageBox.Show("Horário término deve ser maior ou igual a horário início.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Controls("hTermino").Focus()
            bFlag = False
        ElseIf QtdeQ > QtdeOP Then
            If RSP = 0 Then
                MessageBox.Show("Total quantidade refugada não pode ser maior que quantidade produzida.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Controls("QtdeR1").Focus()
                bFlag = False
            ElseIf MessageBox.Show("Confirma lançamento com quantidade refugada maior do que produzida?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                Me.Controls("QtdeR1").Focus()
                bFlag = False
            End If
        ElseIf CType(Me.Controls("ExResponsavel"), CheckBox).Checked And (Me.Controls("ResponsavelNr").Text = "") Then
            MessageBox.Show("Ordem de produção exige apontamento do responsável pela produção.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Controls("ResponsavelNr").Focus()
            bFlag = False
        ElseIf (QtdeR1 <> 0) And (Me.Controls("RefugoNr1").Text = "") Then
            MessageBox.Show("Necessário informar motivo do refugo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Controls("RefugoNr1").Focus()
            bFlag = False
        ElseIf (QtdeR1 = 0) And (Me.Controls("RefugoNr1").Text <> "") Then
            MessageBox.Show("Necessário informar quantidade refugada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Controls("QtdeR1").Focus()
            bFlag = False
        ElseIf (QtdeR2 <> 0) And (Me.Controls("RefugoNr2").Text = "") Then
            MessageBox.Show("Necessário informar motivo do refugo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Controls("RefugoNr2").Focus()
            bFlag = False
        ElseIf (QtdeR2 = 0) And (Me.Controls("RefugoNr2").Text <> "") Then
            MessageBox.Show("Necessário informar quantidade refugada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Controls("QtdeR2").Focus()
            bFlag = False
        Else
            ' On success, each scrap value is cost times scrap quantity, rounded half away from
            ' zero to SDec.Total decimals. With 2 decimals, 2.345 × 3 = 7.035 becomes 7.04.
            Me.Controls("ValorR1").Text = Math.Round(CDec(Me.Controls("PrecoCusto").Text) * QtdeR1, SDec.Total, MidpointRounding.AwayFromZero)
            Me.Controls("ValorR2").Text = Math.Round(CDec(Me.Controls("PrecoCusto").Text) * QtdeR2, SDec.Total, MidpointRounding.AwayFromZero)
        End If
        Return bFlag
    End Function
    ''' <summary>
    ''' Fills OPSerie with the tag's defaultvalue only when it is empty, so a series the user typed
    ''' is kept. The sender argument is not read, and the result is always True.
    ''' </summary>
    Private Function PreSerie(sender As TextBox, ByVal Elem As XElement) As Boolean
        Dim bFlag As Boolean = True
        If Me.Controls("OPSerie").Text = "" Then Me.Controls("OPSerie").Text = Elem.@defaultvalue
        Return bFlag
    End Function
    ''' <summary>
    ''' Clears the tag attribute of the element it receives and always returns True.
    ''' </summary>
    Private Function PreDia(sender As TextBox, elem As XElement) As Boolean
        Dim bFlag As Boolean = True
        elem.@tag = ""
        Return bFlag
    End Function
    ''' <summary>
    ''' A date later than today returns False. The grid from the OPNr column is cleared in either
    ''' case, as are the "s."-notified controls after the date in tab order, and the default series
    ''' is put back.
    ''' </summary>
    Private Function PosDia(sender As TextBox, elem As XElement) As Boolean
        Dim bFlag As Boolean = True
        If CDate(Me.Controls("Dia").Text) > Now.ToShortDateString Then
            MessageBox.Show("Data apontamento não deve ser maior do que hoje.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            bFlag = False
        End If
        ClearDGV(FGrade, 0, 0, FGrade.Columns("OPNr").Index, -1, 0)
        Dim cTrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, sender.TabIndex + 1, Me.Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(cTrls)
        PreSerie(CType(Me.Controls("OPSerie"), TextBox), XElement.Parse(Me.Controls("OPSerie").Tag))
        Return bFlag
    End Function
    ''' <summary>
    ''' Same reset as PosDia, without the date check, and always returns True.
    ''' </summary>
    Private Function PosXDia(sender As TextBox, elem As XElement) As Boolean
        Dim bFlag As Boolean = True
        ClearDGV(FGrade, 0, 0, FGrade.Columns("OPNr").Index, -1, 0)
        Dim cTrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, sender.TabIndex + 1, Me.Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(cTrls)
        PreSerie(CType(Me.Controls("OPSerie"), TextBox), XElement.Parse(Me.Controls("OPSerie").Tag))
        Return bFlag
    End Function
    ''' <summary>
    ''' Reloads the grid for the chosen shift. The FGrade tag names the stored query, and
    ''' ReplaceCtrlString builds the final SQL from its text and the form's control values. Rows are
    ''' written from nRowItens onward. If the query fails, the later fields are reset and True is
    ''' still returned so focus can move on.
    ''' </summary>
    Private Function PosTurno(sender As TextBox, elem As XElement) As Boolean
        Dim bFlag As Boolean = True
        ClearDGV(FGrade, 0, 0, FGrade.Columns("OPNr").Index, -1, 0)
        Dim SQLItem As XElement = XElement.Parse(Me.Controls("FGrade").Tag)
        Dim ConsultaItem() As String = clsGetTable.GetFormQuery(Me.Name, SQLItem.@get, SQLItem.@getcodigo)
        If ConsultaItem(0) = "" Then
        Else
            Dim QSQL As String = clsValue.ReplaceCtrlString(Me.Controls, ConsultaItem(0), ConsultaItem(1), 1, ":")
            Dim TbConsulta As DataTable = clsGetTable.DTReturn(QSQL, Nothing, SQLConnect, False, False, bFlag)
            If bFlag Then
                Dim i As Integer = nRowItens
                For Each R As DataRow In TbConsulta.Rows
                    dtrowTodgrow(R, FGrade.Rows(i))
                    i += 1
                Next
            Else
                Dim cTrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, sender.TabIndex + 1, Me.Controls.Count - 1, "notify", "s.")
                clsCtrls.ClearCtrls(cTrls)
                PreSerie(CType(Me.Controls("OPSerie"), TextBox), XElement.Parse(Me.Controls("OPSerie").Tag))
                bFlag = True
            End If
        End If
        Return bFlag
    End Function
    ''' <summary>
    ''' Same reset as PosXDia, applied when leaving the shift field this way.
    ''' </summary>
    Private Function PosXTurno(sender As TextBox, elem As XElement) As Boolean
        Dim bFlag As Boolean = True
        ClearDGV(FGrade, 0, 0, FGrade.Columns("OPNr").Index, -1, 0)
        Dim cTrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, sender.TabIndex + 1, Me.Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(cTrls)
        PreSerie(CType(Me.Controls("OPSerie"), TextBox), XElement.Parse(Me.Controls("OPSerie").Tag))
        Return bFlag
    End Function
    ''' <summary>
    ''' Valor = PrecoCusto × Qtde with SDec.Unitario decimals; text that does not parse counts as 0.
    ''' For example, 2.5 × 4 gives 10 shown with that many decimals, and FormatNumber groups
    ''' thousands by the current culture.
    ''' </summary>
    Private Function PosQtde(sender As TextBox, elem As XElement) As Boolean
        Dim bFlag As Boolean = True
        Dim QtdeOP As Decimal = 0.0
        Dim PUni As Decimal = 0.00
        Decimal.TryParse(Me.Controls("Qtde").Text, QtdeOP)
        Decimal.TryParse(Me.Controls("PrecoCusto").Text, PUni)
        Me.Controls("Valor").Text = FormatNumber(PUni * QtdeOP, SDec.Unitario)
        Return bFlag
    End Function
    ''' <summary>
    ''' Posts one production entry inside a single transaction. It reserves occurrence and document
    ''' numbers, checks the quantity still allowed by the order, inserts the MVEstoque header, then
    ''' one MVEstoqueItem per produced or scrap line, updating Estoque as it goes. Any message left
    ''' in Mula.var rolls everything back.
    ''' </summary>
    Private Function InsertForm() As Integer
        Dim Ret As Integer = 0
        ' The first grid row without an OPNr receives the saved entry's values after commit.
        Dim FirstDGV = FGrade.Rows.OfType(Of DataGridViewRow)().Where(Function(r) r.Cells("OPNr").FormattedValue = "").FirstOrDefault
        Dim Max As Double = 0
        Dim Item As Integer = 0
        Dim nD As Integer = 1
        ' Item becomes the highest index, from 1 to 4, of a RefugoNr control that has text. The
        ' loop stops at the first missing control. With RefugoNr1 empty and RefugoNr2 filled, Item
        ' is 2.
        While Me.Controls.ContainsKey("RefugoNr" & nD)
            If Me.Controls("RefugoNr" & nD).Text <> "" Then Item = nD
            nD += 1
            If nD > 4 Then Exit While
        End While
        Dim cMVES As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", {"MV"})
        Using Transact As SqlTransaction = SQLConnect.BeginTransaction
            ' A non-numeric counter result is treated as message text, and then no document number
            ' is reserved.
            Dim OC As String = Contadores(0, "Estoque", Val(SerieEstoque), 1, Transact) 'Número controle Ocorrencia
            Dim doc As String = ""
            If IsNumeric(OC) Then doc = Contadores(0, Me.Controls("Contador").Text, SerieDoc, 1, Transact) 'Número controle Documento
            ' Max is the order quantity plus its VariacaoProd percent, minus the positive item
            ' quantities already posted for that order and operation. For example, 1000 at 5%
            ' gives 1050, and 600 already posted leaves 450. Negative scrap lines are not
            ' subtracted.
            Max = Convert.ToDouble(CDec(EXECSQL("select (OP.Qtde*(100+OP.VariacaoProd)/100)-(select isnull(sum(MVI.Qtde),0.00) from MVEstoque MV Inner Join MVEstoqueItem MVI on MVI.Ocorrencianr=MV.OcorrenciaNr where MVI.Qtde>0 and MV.OPSerie=OP.OPSerie and MV.OPNr=OP.OPNr and MV.OperacaoNr=OP.OperacaoNr) Qtde
                    from OrdemProducao OP
                    where  OP.OPSerie='" & Replace(Me.Controls("OPSerie").Text, "'", "''") & "' and OP.OPNr=" & DBNumber(Me.Controls("OPNr").Text), Transact, "")))
            If True = (CDec(Me.Controls("Qtde").Text) > Max) Then
                Mula.var = "A quantidade informada ultrapassa o limite da Ordem de Produção. Não será possivel realizar apontamento." & vbCr & vbCr & "Quantidade máxima: " & Max
            ElseIf Not IsNumeric(OC) Then
                Mula.validar = "Contador Ocorrência" & vbCr & OC
            ElseIf Not IsNumeric(doc) Then
                Mula.validar = "Contador Comprovante" & vbCr & doc
            Else
                ' The reserved numbers and series are stored in their controls before the insert
                ' column lists are built from the controls.
                Me.Controls("OcorrenciaNr").Text = CDec(OC)
                Me.Controls("ComprovanteNr").Text = doc
                Me.Controls("ComprovanteSerie").Text = SerieDoc
                Dim cET As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", {"ET"})
                Dim cETD As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", {"ET-"})
                Dim cpMVESIns() As String = clsForm.ControlsInsert(cMVES, 2)
                Dim cpMVESSql As String = "Insert Into MVEstoque(" & cpMVESIns(0).ToString & ") Values(" & cpMVESIns(1).ToString & ")"
                Ret = moInsertSql(cpMVESSql, Transact, Nothing)
                ' moInsertSql's result is treated as a row count: above 0 means the header was
                ' written.
                If Ret > 0 Then
                    Dim cAno As Integer = 0
                    For cRef As Integer = 0 To Item 'Laço refugos em QtdeRx (inverter sinal em valor refugado)
                        If cRef > 0 AndAlso Me.Controls("RefugoNr" & cRef).Text = "" Then Continue For
                        If cRef > 0 Then Me.Controls("QtdeR" & cRef).Text = "-" & Me.Controls("QtdeR" & cRef).Text
                        cAno += 1
                        Me.Controls("Item").Text = cAno
                        ' Item columns come from the controls tagged "MI." plus those tagged for
                        ' this line, "MI" followed by its index.
                        Dim cMVESITms As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", {"MI.", "MI" & cRef})
                        Dim cpMVESITIns() As String = clsForm.ControlsInsert(cMVESITms, 0)
                        Dim cpMVESITSql As String = "Insert Into MVEstoqueItem(" & cpMVESITIns(0).ToString & ") Values(" & cpMVESITIns(1).ToString & ")"
                        Ret = moInsertSql(cpMVESITSql, Transact, Nothing)
                        If Ret > 0 Then
                            Dim Qt As Decimal = 0.0
                            If cRef = 0 Then Qt = Me.Controls("Qtde").Text Else Qt = Me.Controls("QtdeR" & cRef).Text
                            Dim UPDate As String = clsForm.ControlsWhere(cETD, 0)
                            ' Adds Qt to the Ano 0 stock row matched by the "ET-" controls. For
                            ' scrap, the extra condition stops stock going below zero: stock 2 and
                            ' scrap 3 update no row and fail the whole entry.
                            UPDate = "UPDate Estoque Set EstoqueFisico=EstoqueFisico+" & DBNumber(Qt) & " Where Ano=0 And " & UPDate
                            If cRef > 0 Then UPDate &= " And EstoqueFisico-" & DBNumber(Qt * -1) & ">=0.0"
                            Ret = moInsertSql(UPDate, Transact, Nothing)
                            ' Only the produced line may create a missing stock row, inserted with
                            ' Ano 0 and the quantity; scrap never creates one.
                            If Ret = 0 And cRef = 0 Then
                                Dim ETCMP() As String = clsForm.ControlsInsert(cET, 0)
                                ETCMP(0) &= ",Ano,EstoqueFisico"
                                ETCMP(1) &= ",0," & DBNumber(Qt)
                                Dim cpESTIns As String = "Insert Into Estoque (" & ETCMP(0) & ") Values(" & ETCMP(1) & ")"
                                Ret = moInsertSql(cpESTIns, Transact, Nothing)
                            End If
                            If Ret = 0 Then
                                ' An earlier message is kept so the first failure is the one
                                ' shown.
                                Mula.var = IIf(Mula.var = "", "Não foi possível atualizar Estoque Físico.", Mula.var)
                                Exit For
                            End If
                        ElseIf Mula.var = "" Then
                            Mula.var = "Não foi possível gravar Item no Estoque."
                            Exit For
                        End If
                    Next
                ElseIf Mula.var = "" Then
                    Mula.var = "Não foi possível gravar Movimento Estoque."
                End If
            End If
            ' On commit, the values of the "GR"-notified controls are copied by name into the free
            ' grid row, and then those controls are cleared. A new blank row is appended when the
            ' filled row was the last one, and focus returns to the order number.
            If Mula.var = "" Then
                Transact.Commit()
                Dim eOrdenProd As IEnumerable(Of Control)
                eOrdenProd = clsForm.SelectCtrls(Me.Controls, "notify", {"GR"})
                For Each ctrl As Control In eOrdenProd
                    FirstDGV.Cells(ctrl.Name).Value = ctrl.Text
                Next
                clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "notify", {"GR"}))
                PreSerie(CType(Me.Controls("OPSerie"), TextBox), XElement.Parse(Me.Controls("OPSerie").Tag))
                If FirstDGV.Index = FGrade.Rows.Count - 1 Then FGrade.Rows.Add()
                Me.Controls("OPNr").Focus()
            Else
                ' The rollback undoes every insert and stock update of this entry. The message is
                ' shown and then cleared so the next attempt starts empty.
                Transact.Rollback()
                MessageBox.Show(Mula.var, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Mula.var = ""
                clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "notify", {"GR"}))
                PreSerie(CType(Me.Controls("OPSerie"), TextBox), XElement.Parse(Me.Controls("OPSerie").Tag))
                Me.Controls("OPNr").Focus()
            End If
        End Using
        ' Returns the result of the last statement run, or 0 when a check stopped the entry before
        ' any insert.
        Return Ret
    End Function
#Region "Botões"
    Private Sub cmdIns_Click(sender As Object, e As EventArgs) Handles cmdIns.Click
        ' Nothing is written unless every VDRegras check passes.
        If VDRegras() Then InsertForm()
    End Sub
#End Region
    Private Sub FGrade_KeyDown(sender As Object, e As KeyEventArgs) Handles FGrade.KeyDown
        Dim KAcao As Keys = e.KeyData
        Select Case KAcao
            Case Keys.Delete And (clsAcesso.Excluir = 1)
                ' Deleting an entry copies the row into the "GR"-notified controls so the stock
                ' condition built from the "ET-" controls matches this entry. Then it reverses the
                ' stock, deletes the items and the header, and commits only when every step
                ' affects rows.
                Dim Row As DataGridViewRow = FGrade.CurrentRow
                Dim nQtdeOP As Decimal = 0
                Dim nQtdeTot As Decimal = 0
                Dim nQtdeR1 As Decimal = 0
                Dim nQtdeR2 As Decimal = 0
                Dim RefugoQ As Decimal = 0
                Dim Saldo As Decimal = 0
                Decimal.TryParse(Row.Cells("Qtde").FormattedValue, nQtdeOP)
                Decimal.TryParse(Row.Cells("QtdeR1").FormattedValue, nQtdeR1)
                Decimal.TryParse(Row.Cells("QtdeR2").FormattedValue, nQtdeR2)
                ' When the grid holds the negated scrap quantities written at insert, Qtde 10 and
                ' QtdeR1 -3 total 7, which is the net amount posted and now subtracted.
                nQtdeTot = nQtdeOP + nQtdeR1 + nQtdeR2
                Dim eOrdemProd As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "notify", {"GR"})
                For Each ctrl As Control In eOrdemProd
                    ctrl.Text = Row.Cells(ctrl.Name).FormattedValue
                Next
                Dim cET As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", {"ET"})
                Dim cETD As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", {"ET-"})

                Using Transact As SqlTransaction = SQLConnect.BeginTransaction
                    ' An order with a termination date cannot have entries deleted; an empty
                    ' result means it is still open.
                    Dim DTEncerramento As Object = EXECSQL("Select DTTermino From OrdemProducao Where OPSerie='" & Replace(CStr(Row.Cells("OPSerie").FormattedValue), "'", "''") & "'" & " And OPNr=" & DBNumber(Row.Cells("OPNr").FormattedValue), Transact, "")
                    If DTEncerramento = "" Then
                        If MessageBox.Show("Confirma a exclusão do lançamento?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbYes Then
                            Dim UPDate As String = clsForm.ControlsWhere(cETD, 0)
                            ' The reversal is refused when it would leave stock below zero, and
                            ' the delete is then abandoned with the balance message.
                            UPDate = "UPDate Estoque Set EstoqueFisico=EstoqueFisico-" & DBNumber(nQtdeTot) & " Where Ano=0 And " & UPDate & " And EstoqueFisico-" & DBNumber(nQtdeTot) & ">=0.0"
                            Dim Ret As Integer = moInsertSql(UPDate, Transact, Nothing)
                            If Ret > 0 Then
                                UPDate = "Delete From MVEstoqueItem Where OcorrenciaNr=" & DBNumber(Row.Cells("OcorrenciaNr").FormattedValue) & " And LocalNr=" & DBNumber(Row.Cells("LocalNr").FormattedValue)
                                Ret = moInsertSql(UPDate, Transact, Nothing)
                                If Ret > 0 Then
                                    UPDate = "Delete From MVEstoque Where OcorrenciaNr=" & DBNumber(Row.Cells("OcorrenciaNr").FormattedValue) & " And LocalNr=" & DBNumber(Row.Cells("LocalNr").FormattedValue)
                                    Ret = moInsertSql(UPDate, Transact, Nothing)
                                    If Ret > 0 Then
                                        Transact.Commit()
                                        ' The row is removed and a blank one added, which keeps
                                        ' the grid's row count.
                                        FGrade.Rows.Remove(FGrade.Rows(Row.Index))
                                        FGrade.Rows.Add()
                                    Else
                                        Transact.Rollback()
                                        MessageBox.Show(IIf(Mula.var = "", "Não foi possível excluir lançamento documento.", Mula.var), Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                                    End If
                                Else
                                    Transact.Rollback()
                                    MessageBox.Show(IIf(Mula.var = "", "Não foi possível excluir lançamento produto.", Mula.var), Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                                End If
                            Else
                                Transact.Rollback()
                                MessageBox.Show(IIf(Mula.var = "", "Verifique saldo do produto.", Mula.var), Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                            End If
                        End If
                    Else
                        MessageBox.Show("Ordem de Produção Encerrada em " & DTEncerramento, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    End If
                End Using
                ' This runs whatever the outcome, so the row values copied into the controls never
                ' stay on the form.
                clsCtrls.ClearCtrls(eOrdemProd)
                PreSerie(CType(Me.Controls("OPSerie"), TextBox), XElement.Parse(Me.Controls("OPSerie").Tag))
                Row = Nothing
                FGrade.Focus()
        End Select
    End Sub
    ''' <summary>
    ''' Builds one column per "GR"-notified control, not sortable, on read-only rows. Flag is never
    ''' changed, so it always returns True.
    ''' </summary>
    Private Function InitGrade() As Boolean
        Dim Flag As Boolean = True
        Dim Gr As DataGridView = Me.FGrade
        With Gr
            .Rows.Clear()
            .RowTemplate.ReadOnly = True
            Dim dg As New AGEGrid.DGV
            Dim cg As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "notify", {"GR"})
            dg.CtrlsDGV(FGrade, cg, DataGridViewColumnSortMode.NotSortable, 1)
        End With
        Return Flag
    End Function
    ''' <summary>
    ''' Hiding the grid while it is cleared and refilled with nRows blank rows avoids repainting for
    ''' each row.
    ''' </summary>
    Private Sub InitGradeRows(ByVal nRows As Integer)
        With FGrade
            .Visible = False
            .Rows.Clear()
            .Rows.Add(nRows)
            .ClearSelection()
            .Visible = True
        End With
    End Sub
    ''' <summary>
    ''' Reads the default order series from Contadores. XElement.Parse works on a copy of the tag
    ''' text, so the updated XML must be written back to Tag for PreSerie to see it.
    ''' </summary>
    Private Sub GetParametros()
        Dim xElem As XElement = XElement.Parse(Me.Controls("OPSerie").Tag)
        xElem.@defaultvalue = EXECSQL("Select Serie From Contadores Where PVendaNr=0 And Doc='OrdemProducao'", Nothing, "")
        Me.Controls("OPSerie").Tag = xElem.ToString
    End Sub
#Region "Caption Form"
    ''' <summary>
    ''' Double-clicking the caption centres the form again in mdiRect.
    ''' </summary>
    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub
    Private Sub lbCaption_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles _
                    lbCaption.MouseDown
        ' Storing the negated click point lets MouseMove place the form so that the grabbed point
        ' stays under the cursor. A click at (30, 10) with the cursor at screen (500, 300) moves
        ' the form to (470, 290).
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub
    Private Sub lbCaption_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles _
                    lbCaption.MouseMove
        If (isMouseDown) Then
            Dim mousePos As Point
            mousePos = System.Windows.Forms.Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub
    Private Sub lbCaption_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles _
                    lbCaption.MouseUp
        isMouseDown = False
    End Sub
    ''' <summary>
    ''' A TextBox losing focus to the close label would otherwise run TxtLost and TextValidating.
    ''' Detaching them lets the form close without validating a half-filled field.
    ''' </summary>
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        Dim cT As Type = Me.ActiveControl.GetType()
        If cT = GetType(TextBox) Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If
        Me.Close()
    End Sub
#End Region
    ''' <summary>
    ''' Cases are tested in order. Validation of the active control is skipped when the last key was
    ''' F5 or Enter, when no control is active, or after FormClosed has released clsCtrls.
    ''' </summary>
    Private Sub OPApontamento_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        Select Case True
            Case Mula.key = Keys.F5 Or Mula.key = Keys.Enter
            Case Me.ActiveControl Is Nothing
            Case clsCtrls Is Nothing
            Case Else
                clsCtrls.VDActiveCtrl(Me.ActiveControl)
        End Select
    End Sub
    ''' <summary>
    ''' Re-runs the XML control setup with the same icon size and mode that SetComps uses.
    ''' </summary>
    Private Sub XBrowse()
        clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
    End Sub
    ''' <summary>
    ''' For a filled row, lbMotivos lists each scrap reason code with its description, joined by " /
    ''' ". Empty rows clear the label.
    ''' </summary>
    Private Sub FGrade_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.RowEnter
        Dim DGVR As DataGridViewRow = Me.FGrade.Rows(e.RowIndex)
        If Not (DGVR.Cells("OPNr").FormattedValue = "") Then
            Dim Mtvs As String = ""
            If Not (DGVR.Cells("RefugoNr1").FormattedValue = "") Then
                Mtvs &= "Motivos Refugo: " & DGVR.Cells("RefugoNr1").FormattedValue & " - " & DGVR.Cells("Refugo1").FormattedValue
            End If
            If Not (DGVR.Cells("RefugoNr2").FormattedValue = "") Then
                Mtvs &= " / " & DGVR.Cells("RefugoNr2").FormattedValue & " - " & DGVR.Cells("Refugo2").FormattedValue
            End If
            Me.Controls("lbMotivos").Text = Mtvs
        Else
            Me.Controls("lbMotivos").Text = ""
        End If
    End Sub

End Class
