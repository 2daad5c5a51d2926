Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Strings
Imports AGE.AGEDeclares
Imports System.Windows.Forms.Application
Imports AGE.AGEForms

''' <summary>
''' Form for keeping a product's quality specifications. FGrade lists one row per saved item.
''' Double-clicking a row copies it into the edit controls, cmdIns inserts or updates a row, and
''' Delete on the grid removes one. The layout comes from a background image and XML control
''' definitions. Which controls feed each SQL statement is chosen by the "insert" and "notify"
''' attributes in their XML tags.
''' </summary>
Public Class EspQualidade

    ''' <summary>
    ''' True only while the left caption label is held down. lbCaption_MouseMove drags the form only
    ''' while it is set.
    ''' </summary>
    Private isMouseDown As Boolean = False
    ''' <summary>
    ''' Negated click point inside lbCaption. It is added to the screen cursor position to place the
    ''' form while dragging.
    ''' </summary>
    Private mouseOffset As Point
    ''' <summary>
    ''' First grid row that query results and InitDefault use. It is not reassigned in this class,
    ''' so PosCodigo fills FGrade from row 0.
    ''' </summary>
    Dim nRowItens As Integer = 0
    Dim clsForm As New AGEForm
    Dim clsCtrls As New FormControls
    Dim clsKeyb As New KeyBoard
    Dim clsRotina As New QSQL.UserApl
    Dim clsGetTable As New AGETables.GetTables
    Dim clsValue As New AGEForms.AGEValue
    Private drAcesso As DataRow
    Private clsAcesso As New AGEClass.Acessocls
    Private TTipForm As System.Windows.Forms.ToolTip

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            ' &H2000000 is the Win32 WS_EX_COMPOSITED extended style. It paints the form and its
            ' children double-buffered, which reduces flicker when the grid is rebuilt.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Dim sender As Control

        ' keyData carries modifier bits, so only bare F1..F9 (112..120) match. Shift+F1 is
        ' 65536+112 and falls through. All nine keys are swallowed here, even though TeclasAcao
        ' acts only on F1 and F3.
        If keyData >= Keys.F1 And keyData <= Keys.F9 Then
            TeclasAcao(keyData)
            Return True
        End If
        If keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
        If keyData = Keys.Delete Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If

        sender = Control.FromHandle(msg.HWnd)
        ' Matches the exact runtime type, so subclasses of TextBox or CheckBox take Case Else and
        ' go to the base handler.
        Select Case sender.GetType()
            Case GetType(System.Windows.Forms.TextBox)
                With CType(sender, TextBox)
                    Select Case keyData
                        Case Keys.Enter, Keys.Tab
                            ' Multiline text boxes keep Enter and Tab: with no Return here,
                            ' control reaches the base call at the end of the function.
                            If Not CType(sender, TextBox).Multiline Then
                                ' Records Enter in Mula.key. EspQualidade_Deactivate skips
                                ' active-control validation when Mula.key is Enter or F5.
                                Mula.key = Keys.Enter
                                sender.Parent.SelectNextControl(sender, True, True, False, True)
                                Return True
                            End If
                        Case Keys.Down
                            If Keyb.Num.Brw Then
                                clsCtrls.ClickBrowse(sender, New System.EventArgs)
                                Return True
                            Else
                                Return MyBase.ProcessCmdKey(msg, keyData)
                            End If
                        Case Else
                            ' KeybTxtBox returning True passes the key to the base class. False
                            ' means the key was consumed, so True is returned to stop further
                            ' handling.
                            Return If(clsKeyb.KeybTxtBox(sender, New KeyEventArgs(keyData)), MyBase.ProcessCmdKey(msg, keyData), True)
                    End Select
                End With
            Case GetType(System.Windows.Forms.CheckBox)
                If keyData = Keys.Enter Then
                    sender.Parent.SelectNextControl(sender, True, True, False, True)
                    Return True
                End If
            Case Else
        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)

        Select Case Tecla
            Case Keys.F1
                ' Opens the help search with the form caption as the search term, spaces turned
                ' into '+'. For example, "Espec Qualidade" becomes "Espec+Qualidade".
                Process.Start("https://ajuda.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
        End Select

    End Sub

    Private Sub EspQualidade_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Sends this form's handle, as decimal text, as the window text of the window whose handle
        ' is in the first row of tbForms.
        SetWindowText(CType(tbForms.Rows(0)(0), IntPtr), CStr(CInt(Me.Handle)))
        SetCurDecimal(1)
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    Private Sub EspQualidade_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        If System.Diagnostics.Debugger.IsAttached Then
            ' Only while a debugger is attached: writes the form name twice, comma-separated, into
            ' Programador.DDE.
            Programador.DDE.Text = Me.Name & "," & Me.Name & ","
        End If
    End Sub

    Private Sub EspQualidade_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Drops the cached query for this form name, the counterpart of GetFormQuery in PosCodigo.
        ' Helper references are then released before ExitForm and Dispose.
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

    Private Function FormAcessos() As Boolean
        ' This local shadows the clsRotina field. GetAcesso fills clsAcesso, which Load later
        ' reads for Gravar.
        Dim clsRotina As New QSQL.UserApl
        drAcesso = clsRotina.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        ' Access needs both a permission row and a Ler value above zero.
        Return Not drAcesso Is Nothing And clsAcesso.Ler > 0
    End Function

    Private Sub EspQualidade_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim elem As XElement

        ' Registers the handle first, so even a form closed for lack of access has been added to
        ' tbForms.
        tbForms.Rows.Add(Me.Handle)
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If

        ' SetComps returns False when there is no connection, no background image, failed XML
        ' control setup or a failed grid setup. The form then closes before anything else is
        ' built.
        If Not SetComps() Then Me.Close() : Exit Sub
        FGrade.BringToFront()
        lbCaption.SendToBack()

        ' One border label per element of the "BorderBlue" XML. It is named from the element's
        ' Name attribute, and its position and properties come from XEControlsProp.
        For Each elem In OForm.Controls.OpenXElement("BorderBlue", ETL.Global.PathXML).Elements
            Dim lbBorder As New Label With {.Name = elem.@Name, .Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"}
            With lbBorder
                .Parent = Me
                .BringToFront()
            End With
            OForm.Funcs.XEControlsProp(lbBorder, elem, True)
        Next

        InitDefault()
        ' Saving is enabled only when Gravar is exactly 1. Any other value leaves cmdIns disabled.
        Controls("cmdIns").Enabled = clsAcesso.Gravar = 1

    End Sub

    Private Sub fgBrowse_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgBrowse.DoubleClick
        clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

    Private Sub fgBrowse_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgBrowse.GotFocus
        ' fgBrowse's Tag is XML whose datafield attribute names the control the browse list is
        ' serving.
        Dim elem As XElement = XElement.Parse(sender.tag)

        If TypeOf Controls(elem.@datafield) Is TextBox Then
            ' Removing before adding keeps exactly one TxtLost subscription. VB's RemoveHandler
            ' does nothing when the handler is not attached.
            RemoveHandler Controls(elem.@datafield).Leave, AddressOf clsCtrls.TxtLost
            AddHandler Controls(elem.@datafield).Leave, AddressOf clsCtrls.TxtLost
        End If
    End Sub

    Private Sub fgBrowse_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim bSendDGV As Boolean = False

        Select Case e.KeyData
            Case Keys.Tab
                bSendDGV = True
            ' Shift+Tab is matched as a combined value, so it is listed separately from plain Tab.
            Case Keys.Tab Or Keys.Shift
                bSendDGV = True
        End Select

        If bSendDGV Then
            Dim elem As XElement = XElement.Parse(fgBrowse.Tag)
            Dim dgv As DataGridView
            If TypeOf Controls(elem.@datafield) Is DataGridView Then
                dgv = CType(Controls(elem.@datafield), DataGridView)
                ' When the browse serves a grid, the current cell value is pushed into the grid's
                ' editing control before focus moves.
                dgv.EditingControl.Text = dgv.CurrentCell.Value
                Mula.key = Keys.Escape
                ' Only plain Tab returns focus to the grid editor and sets Mula.key to -27.
                ' Shift+Tab leaves Mula.key at Escape.
                If e.KeyData = Keys.Tab Then
                    dgv.EditingControl.Focus()
                    Mula.key = -27
                End If
            End If
        End If

    End Sub


    Private Function VDUPDate() As Boolean
        VDUPDate = True
        With FGrade
            If Not CheckBDConect() Then
                VDUPDate = False
            Else
                ' With a live connection, the result is whatever VDNullValue decides.
                VDUPDate = VDNullValue()
            End If
        End With
    End Function

    Private Function VDNullValue() As Boolean
        Dim result As Control
        ' Controls whose nullvalue attribute is "0" are the required ones. TextNullValue returns
        ' the first empty one, or Nothing when all are filled.
        Dim ctrlList = clsForm.SelectTexts(Me.Controls, "nullvalue", {"0"})

        VDNullValue = True
        result = clsCtrls.TextNullValue(ctrlList)

        If result IsNot Nothing Then
            ' An empty required control that is hidden or disabled can't take focus. Focus goes to
            ' the control named in its focusfound attribute instead.
            If Not result.Visible Or Not result.Enabled Then
                Dim elem As XElement = XElement.Parse(result.Tag)
                Me.Controls(elem.@focusfound).Focus()
            Else
                result.Focus()
            End If
            VDNullValue = False
        End If

    End Function

    Private Sub CancelInput()
        ' Clears and resets the controls chosen by SelectControls for the range
        ' 1..Controls.Count-1 with notify "s.". The grid is then rebuilt empty, and input restarts
        ' at Codigo.
        Dim ctrlList = clsForm.SelectControls(Me.Controls, 1, Me.Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(ctrlList)
        clsCtrls.MCControls(ctrlList)
        InitDefault()
        Me.Controls("Codigo").Focus()
    End Sub

    Private Sub InitDefault()
        ' Rebuilds FGrade with 200 blank rows, then runs GradeCellLeave for the current column at
        ' row nRowItens. This applies the leave logic to the fresh grid.
        InitGradeRows(200)
        GradeCellLeave(FGrade, New DataGridViewCellEventArgs(FGrade.CurrentCell.ColumnIndex, nRowItens))
    End Sub

    Private Function SetComps() As Boolean
        Dim frmSize As New Size
        SetComps = False
        If CheckBDConect() Then
            Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", frmSize)
            ' A zero width means FormImage returned no image size. The function exits with
            ' SetComps still False, and Load closes the form.
            If frmSize.Width = 0 Then Exit Function
            ' Centers inside mdiRect. For example, a 1200x800 area and an 800x600 image give (200,
            ' 100).
            Me.Location = New Point((mdiRect.Width - frmSize.Width) / 2, (mdiRect.Height - frmSize.Height) / 2)
            lbClose.Location = New Point(frmSize.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Point(2, 2)
            ' The caption spans from the left edge up to the close label, at the same height, so
            ' dragging works across the whole title strip.
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
            Me.Size = frmSize

            SetDecimais()
            SetComps = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)

            If SetComps Then
                GradeStyle(FGrade, "Green")
                ' DGVBlue's font is swapped to the form font only around the fgBrowse styling
                ' call, then restored. FGrade is styled before the swap.
                Dim fnt = DGVBlue.Font
                DGVBlue.Font = Me.Font
                GradeStyle(fgBrowse, "Green")
                DGVBlue.Font = fnt
                lbCaption.SendToBack()
                FGrade.BringToFront()
                ' The final result depends on InitGrade, which builds FGrade's columns from the
                ' "GR" controls.
                SetComps = InitGrade()
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
    End Function

    Private Function VDRegras() As Boolean
        ' Save-time rules are currently just the required-field check.
        VDRegras = VDNullValue()
        If Not VDRegras Then
        End If
    End Function

    Private Function PosCodigo(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        Dim ctrlList As IEnumerable(Of Control)
        PosCodigo = True

        ' Clears FGrade through DGCodes.ClearDGV, passing the Especificacao column index, before
        ' reloading.
        DGCodes.ClearDGV(FGrade, 0, 0, FGrade.Columns("Especificacao").Index, -1, -1)
        Dim elemCtrl As XElement = XElement.Parse(Me.Controls("FGrade").Tag)

        ' The query is looked up by form name and the get/getcodigo attributes of FGrade's Tag. An
        ' empty first element means there is no query, and the function returns True without
        ' loading.
        Dim result1 = clsGetTable.GetFormQuery(Me.Name, elemCtrl.@get, elemCtrl.@getcodigo)
        If result1(0) = "" Then Exit Function

        ' The query text is filled with current control values by ReplaceCtrlString, passing ':'
        ' as the marker.
        Dim result2 = clsValue.ReplaceCtrlString(Me.Controls, result1(0), result1(1), 1, ":")

        ' PosCodigo is passed as DTReturn's success flag, so the branch below depends on whether
        ' the query ran.
        Dim dt = clsGetTable.DTReturn(result2, Nothing, ETL.Global.SQLConnect, False, False, PosCodigo)
        If PosCodigo Then
            Dim i = nRowItens
            For Each row As DataRow In dt.Rows
                ' Copies each result row into consecutive grid rows starting at nRowItens.
                dtrowTodgrow(row, FGrade.Rows(i))
                i += 1
            Next
        Else
            ' On failure, clears every "s." control from Especificacao's TabIndex onward. True is
            ' still returned so the caller carries on.
            ctrlList = clsForm.SelectControls(Me.Controls, Me.Controls("Especificacao").TabIndex, Me.Controls.Count - 1, "notify", "s.")
            clsCtrls.ClearCtrls(ctrlList)
            PosCodigo = True
        End If

    End Function

    Private Function PosXCodigo(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        Dim ctrlList As IEnumerable(Of Control)
        PosXCodigo = True
        ' Same clearing as PosCodigo's failure path, without running a query. It always returns
        ' True.
        DGCodes.ClearDGV(FGrade, 0, 0, FGrade.Columns("Especificacao").Index, -1, -1)
        ctrlList = clsForm.SelectControls(Me.Controls, Me.Controls("Especificacao").TabIndex, Me.Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(ctrlList)
    End Function

    Private Function InsertForm() As Integer
        Dim result As Integer = 0
        ' The target is the first grid row with an empty Item cell, that is, the first free row.
        Dim drow = (From r As DataGridViewRow In FGrade.Rows.Cast(Of Object)()
                    Where r.Cells("Item").FormattedValue = "" Select r).FirstOrDefault()

        Dim ctrlList = clsForm.SelectCtrls(Me.Controls, "insert", "EQ")
        Using tr As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            ' Numbers the new item inside the transaction as the highest Item for this ProdutoNr
            ' plus one. For example, existing items 1, 2 and 5 give 6; a product with none gets
            ' ISNULL(...,0)+1 = 1.
            Me.Controls("Item").Text = CStr(EXECSQL("Select ISNULL(max(Item),0)+1 From EspQualidade Where ProdutoNr=" & DBNumber(Me.Controls("ProdutoNr").Text), tr, "1"))
            ' Column and value lists come from the controls whose insert attribute is "EQ".
            Dim ctrlStrings = clsForm.ControlsInsert(ctrlList, 1)
            Dim insertsql As String = "Insert Into EspQualidade(" & ctrlStrings(0).ToString & ")" & " Values(" & ctrlStrings(1).ToString & ")"

            result = DGCodes.moInsertSql(insertsql, tr, Nothing)
            ' Select Case True takes the first true branch: success, then a failure without a
            ' message in Mula.Var, then a failure with one.
            Select Case True
                Case result > 0
                    tr.Commit()
                    ctrlList = clsForm.SelectCtrls(Me.Controls, "notify", "GR")
                    For Each ctrl In ctrlList
                        ' Each "GR" control writes into the grid cell of the same name, so control
                        ' names must match FGrade's column names.
                        drow.Cells(ctrl.Name).Value = ctrl.Text
                    Next
                    clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "notify", "GR"))
                    ' When the last row was used, a blank row is appended so a free row stays
                    ' available for the next insert.
                    If drow.Index = FGrade.Rows.Count - 1 Then
                        FGrade.Rows.Add()
                    End If
                    Me.Controls("Especificacao").Focus()
                Case Mula.Var = ""
                    tr.Rollback()
                    ' Item is blanked after rollback so the next cmdIns click tries an insert
                    ' again rather than an edit.
                    Me.Controls("Item").Text = ""
                    MessageBox.Show("Não foi possível gravar Especificação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Case Else
                    tr.Rollback()
                    Me.Controls("Item").Text = ""
                    MessageBox.Show(Mula.Var, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    ' Mula.Var is reset after being shown, so a later failure without its own
                    ' message shows the default text.
                    Mula.Var = ""
            End Select
        End Using

        Return result

    End Function

    Private Function EditForm() As Integer
        Dim result As Integer = 0
        Dim drow = (From r As DataGridViewRow In FGrade.Rows.Cast(Of Object)()
                    Where r.Cells("Item").FormattedValue = Me.Controls("Item").Text Select r).FirstOrDefault()

        ' The WHERE clause comes from the "EQ-" controls and the SET list from the "EQ+" controls.
        Dim controlw = clsForm.SelectCtrls(Me.Controls, "insert", "EQ-")
        Dim controlu = clsForm.SelectCtrls(Me.Controls, "insert", "EQ+")
        Dim WhereStr = clsForm.ControlsWhere(controlw, 0)
        Dim UpdateStr = clsForm.ControlsUpdate(controlu, 1)
        Dim updatesql As String = "UPDate EspQualidade Set " & UpdateStr & " Where " & WhereStr
        Using tr As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            result = DGCodes.moInsertSql(updatesql, tr, Nothing)
            Select Case True
                Case result > 0
                    tr.Commit()
                    Dim ctrlList = clsForm.SelectCtrls(Me.Controls, "notify", "GR")
                    For Each ctrl In ctrlList
                        drow.Cells(ctrl.Name).Value = ctrl.Text
                    Next
                    clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "notify", "GR"))
                    Me.Controls("Especificacao").Focus()
                Case Mula.Var = ""
                    ' Unlike InsertForm, Item is kept on failure, so a retry still goes through
                    ' EditForm.
                    tr.Rollback()
                    MessageBox.Show("Não foi possível gravar Especificação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Case Else
                    tr.Rollback()
                    MessageBox.Show(Mula.Var, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    Mula.Var = ""
            End Select
        End Using

        Return result

    End Function

    Private Sub cmdIns_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdIns.Click

        If Not VDRegras() Then Exit Sub
        ' An empty Item means a new specification. A filled Item, set by double-clicking a grid
        ' row, means an update.
        If Controls("Item").Text = "" Then
            InsertForm()
        Else
            EditForm()
        End If
    End Sub

    Private Sub FGrade_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FGrade.KeyDown
        Select Case e.KeyData
            Case Keys.Delete
                Dim drow = FGrade.CurrentRow
                Dim ctrlList As IEnumerable(Of Control)
                Dim updatesql As String
                ' Only rows holding a saved Item can be deleted. Blank rows ignore Delete.
                If Not drow.Cells("Item").FormattedValue = "" Then
                    ctrlList = clsForm.SelectCtrls(Me.Controls, "notify", "GR")
                    ' Loads the row into the "GR" controls first, because the WHERE clause is
                    ' built from the "EQ-" controls' text.
                    For Each ctrl In ctrlList
                        ctrl.Text = drow.Cells(ctrl.Name).FormattedValue
                    Next
                    Dim controlw = clsForm.SelectCtrls(Me.Controls, "insert", "EQ-")
                    Dim WhereStr = clsForm.ControlsWhere(controlw, 0)
                    ' The transaction starts before the confirmation prompt. Answering No leaves
                    ' it uncommitted, and disposing an uncommitted SqlTransaction rolls it back.
                    Using tr As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                        If MessageBox.Show("Confirma a exclusão da Especificação?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                            updatesql = "Delete From EspQualidade Where " & WhereStr
                            Dim result = DGCodes.moInsertSql(updatesql, tr, Nothing)
                            If result > 0 Then
                                tr.Commit()
                                FGrade.Rows.Remove(FGrade.Rows(drow.Index))
                                ' A blank row replaces the deleted one, so the grid keeps the row
                                ' count InitGradeRows set.
                                FGrade.Rows.Add()
                            Else
                                tr.Rollback()
                                MessageBox.Show(IIf(Mula.Var = "", "Não foi possível excluir Especificação.", Mula.Var), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                            End If
                        End If
                    End Using
                    ' The edit controls are cleared after the attempt whatever the outcome,
                    ' including a declined confirmation.
                    clsCtrls.ClearCtrls(ctrlList)
                    FGrade.Focus()
                End If
        End Select
    End Sub


    Private Function InitGrade() As Boolean
        InitGrade = True
        With FGrade
            .Rows.Clear()
            ' New rows are read-only. Editing happens in the form controls, not in the grid.
            .RowTemplate.ReadOnly = True
            Dim dgvObj As New AGEGrid.DGV

            ' One column per "GR" control, all unsortable, so row order stays as loaded. The
            ' function always returns True.
            dgvObj.CtrlsDGV(FGrade, clsForm.SelectCtrls(Me.Controls, "notify", "GR"), DataGridViewColumnSortMode.NotSortable, 1)
        End With
    End Function

    Private Sub InitGradeRows(ByVal nRows As Integer)
        With FGrade
            ' Hidden during the rebuild so adding many rows does not repaint the grid for each
            ' one.
            .Visible = False
            .Rows.Clear()
            .Rows.Add(nRows)
            .ClearSelection()
            .Visible = True
        End With
    End Sub

    Private Sub lbCaption_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbCaption.DoubleClick
        ' Double-clicking the caption re-centers the form in mdiRect using its current size.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseDown
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            ' Cursor screen position plus the negated click offset gives the new form location.
            ' For example, a click at (30,10) with the cursor at (500,300) moves the form to
            ' (470,290).
            Dim mousePos As Point = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    Private Sub lbClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbClose.Click
        ' Detaches the text box's Leave and Validating handlers so closing does not trigger their
        ' checks.
        If Me.ActiveControl.GetType Is GetType(TextBox) Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If
        Me.Close()
    End Sub


    Private Sub EspQualidade_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        ' Skips validation when the last recorded key was F5 or Enter, when nothing has focus, or
        ' after FormClosed has released clsCtrls.
        If Mula.key = Keys.F5 Or Mula.key = Keys.Enter Then Exit Sub
        If Me.ActiveControl Is Nothing Then Exit Sub
        If clsCtrls Is Nothing Then Exit Sub

        clsCtrls.VDActiveCtrl(Me.ActiveControl)

    End Sub

    Private Sub XBrowse()
        ' Re-runs the same XML control setup that SetComps performs.
        clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
    End Sub

    Private Sub FGrade_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles FGrade.DoubleClick
        For Each cell As DataGridViewCell In FGrade.CurrentRow.Cells
            ' Each cell goes into the control named after its column. This fills Item, so the next
            ' cmdIns click edits this row.
            Me.Controls(cell.OwningColumn.Name).Text = cell.FormattedValue
        Next
        Me.Controls("Especificacao").Focus()

    End Sub

End Class
