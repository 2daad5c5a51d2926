' Runs a Windows Forms edit screen for NCM codes stored in the TIPI table. It is driven by an XML
' element loaded under the form's name, and each child node describes the control whose TabIndex
' is the node's position plus one. On load the form checks access, builds its controls from that
' XML and attaches focus, validation and click handlers. ProcessCmdKey sends F3, F5 and F7 to
' cancel, save and delete, moves focus on Enter, and opens the fgBrowse grid on Down.
' vtControlCall(0) carries the name of the text box that opened the grid between ProcessCmdKey and
' the grid's KeyDown and LostFocus handlers.
Imports System.Xml
Imports System.Reflection
Imports AGE.DGCodes
Imports AGE.AUTIOSQL
Imports AGE.Aplicacao
Imports ETL.Global
Imports AGE.QSQL

Public Class NCM
  ''' <summary>
  ''' Only slot 0 is read or written here: the name of the text box that opened the browse grid. An
  ''' empty string means no browse is pending.
  ''' </summary>
  Private vtControlCall() As String = {"", "", ""}
  Private boPaint As Boolean = False
  ''' <summary>
  ''' Caption-drag state. mouseOffset holds the negated press point inside lbCaption, so adding it
  ''' to the screen cursor keeps the grab point under the cursor. For example, a press at (10,5)
  ''' gives (-10,-5), and a cursor at (300,200) moves the form to (290,195).
  ''' </summary>
  Private isMouseDown As Boolean
  Private mouseOffset As Point
  ''' <summary>
  ''' Every lookup indexes ChildNodes by TabIndex - 1, so control tab order and node order must stay
  ''' aligned.
  ''' </summary>
  Private xmlForm As XmlElement
  Private dtio As DataTable
  Private clsForm As New AGEForms.FormControls
  Private clsXML As New AGEForms.XMLForm
  Private clsKeyb As New AGEForms.KeyBoard
  Private drAcesso As DataRow
  Private clsAcesso As New AGEClass.Acessocls
  Private clsSql As New AGEDelete
  Private TTipForm As ToolTip

  Protected Overrides ReadOnly Property CreateParams As CreateParams
    Get
      Dim cp As CreateParams = MyBase.CreateParams
      ' ClassStyle is assigned to itself, so the base parameters are returned unchanged.
      cp.ClassStyle = cp.ClassStyle
      Return cp
    End Get
  End Property

  Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
    Dim CtlFocused As Control
    ' Reset on every key; only Shift+Tab and Enter/Tab in a single-line box set it below.
    AGEDeclares.Mula.key = 0
    ' Matches F2 through F9 only. These keys are always consumed, even though TeclasAcao acts on
    ' just three of them. A combination with a modifier, such as Shift+F5, has a numeric value far
    ' above F10 and falls through.
    Select Case keyData > Keys.F1 And keyData < Keys.F10
      Case True
        TeclasAcao(keyData)
        Return True
      Case Else
        ' Editing keys go straight to default handling, so KeybTextBox never sees them.
        Select Case keyData = Keys.Delete Or keyData = Keys.Back
          Case True
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        Select Case keyData = (Keys.Shift Or Keys.Tab)
          Case True
            AGEDeclares.Mula.key = Keys.Tab
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        CtlFocused = Control.FromHandle(msg.HWnd)
        Select Case CtlFocused.GetType
          Case GetType(System.Windows.Forms.TextBox)
            Dim TBox As TextBox
            TBox = CType(CtlFocused, System.Windows.Forms.TextBox)
            Select Case True
              ' Both Tab and Enter advance focus in a single-line box and record Enter in
              ' Mula.key. Multiline boxes keep Enter for new lines.
              Case keyData = Keys.Tab, keyData = Keys.Enter
                Select Case TBox.Multiline
                  Case True
                    Return MyBase.ProcessCmdKey(msg, keyData)
                  Case False
                    AGEDeclares.Mula.key = Keys.Enter
                    CtlFocused.Parent.SelectNextControl(TBox, True, True, False, True)
                    Return True
                End Select
              Case keyData = Keys.Down
                vtControlCall(0) = CtlFocused.Name
                ' The node for this box decides whether Down opens a browse: an empty brwcodigo
                ' leaves Down to default handling.
                With xmlForm.ChildNodes(TBox.TabIndex - 1)
                  Select Case .Attributes("brwcodigo").InnerText
                    Case ""
                      Return MyBase.ProcessCmdKey(msg, keyData)
                    Case Else
                      '
                      fgBrowse.TabIndex = CtlFocused.TabIndex + 1
                      ' Leave is detached while the grid opens, so moving focus into the grid does
                      ' not run the field's lost-focus processing. It is attached again
                      ' afterwards.
                      RemoveHandler CtlFocused.Leave, AddressOf TextFocusLost
                      Call ShowBrowse(fgBrowse, TBox, xmlForm.ChildNodes(TBox.TabIndex - 1), "browse", "brwcodigo", "6")
                      AddHandler CtlFocused.Leave, AddressOf TextFocusLost
                      '
                      Return True
                  End Select
                End With
                Return MyBase.ProcessCmdKey(msg, keyData)
            End Select
            ' If KeybTextBox returns True, default key handling runs; if it returns False, the key
            ' is treated as handled.
            Return If(KeybTextBox(TBox, New System.Windows.Forms.KeyEventArgs(keyData), xmlForm.ChildNodes(TBox.TabIndex - 1)), MyBase.ProcessCmdKey(msg, keyData), True)
          Case GetType(System.Windows.Forms.CheckBox), GetType(System.Windows.Forms.RadioButton)
            Select Case keyData
              Case Keys.Enter
                CtlFocused.Parent.SelectNextControl(CtlFocused, True, True, False, True)
                Return True
            End Select
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Select
    Return MyBase.ProcessCmdKey(msg, keyData)
  End Function

  ''' <summary>
  ''' The save and delete keys act only when the permission values loaded by FormAcessos are exactly
  ''' 1.
  ''' </summary>
  Private Sub TeclasAcao(ByVal Tecla As System.Windows.Forms.Keys)
    Select Case Tecla
      Case Keys.F3
        CancelInput()
      Case Keys.F5
        If clsAcesso.Gravar = 1 Then
          UPDateForm()
        End If
      Case Keys.F7
        If clsAcesso.Excluir = 1 Then
          DeleteForm()
        End If
    End Select
  End Sub
  ''' <summary>
  ''' Order matters: connection check, decimals, XML load and control setup. A missing XML element
  ''' aborts loading. fgBrowse.Tag keeps the grid's designed height.
  ''' </summary>
  Private Function SetComps() As Boolean
    If CheckBDConect() = False Then
      Return False
    End If
    Call SetDecimais()
    xmlForm = OpenXMLElement(Me.Name)
    If xmlForm Is Nothing Then
      MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", MessageBoxButtons.OK, MessageBoxIcon.None)
      Return False
    Else
      fgBrowse.Tag = fgBrowse.Height
      Call XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
      ' TPAIPI starts from its node's defaultvalue; CLKTPAIPI later toggles it between % and $.
      Me.Controls("TPAIPI").Text = xmlForm.ChildNodes(Me.Controls("TPAIPI").TabIndex - 1).Attributes("defaultvalue").InnerText
      Return True
    End If
  End Function

  ''' <summary>
  ''' Returns 0 when validation fails or nothing is written; otherwise returns moInsertSql's result.
  ''' Nodes marked insert="tipi" build the SET list and nodes marked "tipi.key" build the WHERE
  ''' clause.
  ''' </summary>
  Private Function UPDateForm() As Integer
    Dim InsertSQL As Integer = 0
    '
    Select Case VDUPDate()
      Case False
        Return InsertSQL
    End Select
    Dim lsNode As List(Of XmlNode)
    lsNode = (From T As XmlNode In xmlForm Where T.Attributes("insert").InnerText.ToLower = "tipi").ToList()
    Dim arr As String() = FormSqlUpdate(Me, lsNode, (From T As XmlNode In xmlForm Where T.Attributes("insert").InnerText.ToLower = "tipi.key").ToList(), 1)
    Dim SQLUp As String = "UPDate TIPI Set " & arr(0) & " where " & arr(1)
    'Using transação
    Using tsql As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
      '
      InsertSQL = moInsertSql(SQLUp, tsql, Nothing)
      ' If the UPDATE yields 0, an INSERT is tried with both node sets in the same transaction.
      ' For example, a new code gives UPDATE 0, then INSERT 1, then commit.
      Select Case InsertSQL
        Case 0
          lsNode = (From T As XmlNode In xmlForm Where T.Attributes("insert").InnerText.ToLower = "tipi" Or T.Attributes("insert").InnerText.ToLower = "tipi.key").ToList()
          arr = FormSqlInsert(Me, lsNode, 1)
          Dim SQLIN As String = "Insert Into TIPI(" & arr(0).ToString & ") Values(" & arr(1).ToString & ")"
          InsertSQL = moInsertSql(SQLIN, tsql, Nothing)
      End Select
      '
      Select Case InsertSQL
        Case 0
          ' Reached only when both statements yielded 0, so neither change is kept.
          tsql.Rollback()
          MessageBox.Show("Não foi possível efetuar gravação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Case Else
          tsql.Commit()
      End Select
      tsql.Dispose()
    End Using
    ' The form is cleared only when the result is exactly 1. Other non-zero results are committed
    ' but leave the fields filled.
    Select Case InsertSQL
      Case 1
        CancelInput()
    End Select
    Return InsertSQL
  End Function
  ''' <summary>
  ''' Moving focus to Descricao lets the previously focused control's Leave/Validating code run
  ''' first. Mula.Sucesso is set True beforehand and read back afterwards, so any of that code that
  ''' clears the flag stops the save.
  ''' </summary>
  Private Function VDUPDate() As Boolean
    Dim Obriga As String
    Dim Result As Boolean = True
    AGEDeclares.Mula.Sucesso = True
    FocoControls("Descricao")
    Result = AGEDeclares.Mula.Sucesso
    Select Case Result
      Case True
        ' Rejects every length other than 2 that is under 8. For example, "84" passes, "8471" and
        ' an empty box fail, and "84713012" passes.
        If (Not CBool(Me.Controls("IPICodigo").Text.Length = 2) And Me.Controls("IPICodigo").Text.Length < 8) Then
          Call MessageBox.Show("NCM necessita ter no mínimo 8 digitos, ou 2.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
          Call Me.FocoControls("IPICodigo")
          Return False
        End If
        Dim lsNode As List(Of XmlNode) = xmlForm.SelectNodes("//row[@insert='tipi' or @insert='tipi.key']").Cast(Of XmlNode).ToList()
        ' Returns a control name to send focus to, or an empty string when the required fields
        ' pass.
        Obriga = Aplicacao.VDUPDateForm(Me, lsNode)
        lsNode.Clear()
        Select Case Obriga
          Case ""
          Case Else
            ' A disabled or hidden control cannot take focus, so the node's focusfound control is
            ' used instead.
            Select Case Me.Controls(Obriga).Enabled
              Case False
                Obriga = xmlForm.ChildNodes(Me.Controls(Obriga).TabIndex - 1).Attributes("focusfound").InnerText
              Case Else
                Select Case Me.Controls(Obriga).Visible
                  Case False
                    Obriga = xmlForm.ChildNodes(Me.Controls(Obriga).TabIndex - 1).Attributes("focusfound").InnerText
                End Select
            End Select
            Call Me.FocoControls(Obriga)
            Result = False
        End Select
    End Select
    Return Result
  End Function
  ''' <summary>
  ''' Clears controls from IPICodigo's tab position up to the node count, in tab order, skipping
  ''' grids. Controls with a lower TabIndex keep their values. The return value is always 1.
  ''' </summary>
  Private Function CancelInput() As Integer
    Dim ctlids As Integer = 1
    Call Me.FocoControls("IPICodigo")
    Dim swTab As Integer = Me.Controls("IPICodigo").TabIndex
    Dim endTab As Integer = xmlForm.ChildNodes.Count
    Dim clsCtrs = From Ctr As Control
                  In Me.Controls.OfType(Of Control)().ToList
                  Where Ctr.TabIndex >= swTab And Ctr.TabIndex <= endTab And Not TypeOf Ctr Is DataGridView
                  Order By Ctr.TabIndex
    'Linq
    Call clsForm.ClearControls(clsCtrs)
    Return ctlids
  End Function

  ''' <summary>
  ''' Publishes the window handle to AGEMDI.DDE and enables the menu buttons according to this
  ''' user's save and delete rights.
  ''' </summary>
  Private Sub NCM_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
    Call Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, 0)
  End Sub

  Private Sub NCM_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
    If Debugger.IsAttached Then
      ' Acts only under a debugger and when Mula.prgActive is 0.
      If AGEDeclares.Mula.prgActive = 0 Then
        Programador.DDE.Text = Me.Name & "," & Me.Name & ","
      End If
    End If
  End Sub

  ''' <summary>
  ''' Drops references and resets every menu button to 0 before disposing the form and calling
  ''' ExitForm.
  ''' </summary>
  Private Sub NCM_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    Call OForm.Funcs.DelFormquery(Me.Name.ToString)
    My.Computer.Clipboard.Clear()
    dtio = Nothing
    '
    clsForm = Nothing
    clsXML = Nothing
    clsKeyb = Nothing
    clsAcesso = Nothing
    clsSql = Nothing
    '
    TTipForm = Nothing
    xmlForm = Nothing
    '
    Me.BackgroundImage = Nothing
    Call Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
    '
    Call MyBase.Dispose()
    Call OForm.Funcs.ExitForm()
  End Sub

  ''' <summary>
  ''' True only when an access row was found and its read permission is above zero.
  ''' </summary>
  Private Function FormAcessos() As Boolean
    Dim clsQS As New UserApl
    drAcesso = clsQS.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
    Return CBool((Not IsNothing(drAcesso)) And (clsAcesso.Ler > 0))
  End Function

  Private Sub NCM_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    ' Each failure closes the form before any handler is attached.
    If FormAcessos() = False Then
      MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Me.Close()
      Exit Sub
    End If
    If SetComps() = False Then
      Me.Close()
      Exit Sub
    End If
    Dim ctr As Control
    ' Puts the close label 2 px from the top-right corner and stretches the caption from x=2 up to
    ' it.
    lbClose.Location = New Point(Me.Width - lbClose.Width - 2, 2)
    lbCaption.Location = New Point(2, 2)
    lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
    ' Centres the form in the MDI area. For example, an area 1000 wide and a form 600 wide give X
    ' = 200.
    Me.Location = New Point((AGEDeclares.mdiRect.Width - Me.Width) / 2, (AGEDeclares.mdiRect.Height - Me.Height) / 2)
    Call GradeStyle(fgBrowse, "Green")
    ' Every node's datafield must name an existing control, or ctr is Nothing and the type checks
    ' fail.
    For Each Node As XmlNode In xmlForm
      ctr = Me.Controls(Node.Attributes("datafield").Value)
      Select Case True
        Case ctr.GetType = GetType(TextBox)
          AddHandler ctr.Enter, AddressOf TextFocusGot
          AddHandler ctr.Leave, AddressOf TextFocusLost
          AddHandler ctr.Validating, AddressOf ValidControl
          With Node
            Select Case True
              Case .Attributes("browse").InnerText <> ""
                ' A text box with a browse attribute has a companion label named "bw" plus the box
                ' name; clicking it opens the browse.
                AddHandler Me.Controls("bw" & ctr.Name).Click, AddressOf ClickLabel
            End Select
          End With
        Case ctr.GetType = GetType(Label)
          Select Case True
            Case Node.Attributes("callfunction").Value <> ""
              ' Labels with a callfunction get the close label's cursor to show they are
              ' clickable; ClickSelect runs the named method.
              ctr.Cursor = lbClose.Cursor
              AddHandler ctr.MouseClick, AddressOf ClickSelect
          End Select
        Case ctr.GetType = GetType(DataGridView)
        Case Else
          AddHandler ctr.Enter, AddressOf FocusGot
      End Select
    Next
    '
    TTipForm = New ToolTip
    ' Delays are in milliseconds.
    TTipForm.AutoPopDelay = 5000
    TTipForm.InitialDelay = 1000
    TTipForm.ReshowDelay = 500
    TTipForm.ShowAlways = True
    '
    TTipForm.SetToolTip(Me.Controls("TEC"), "Tarifa Externa Comum - MERCOSUL")
    TTipForm.SetToolTip(Me.Controls("TPAIPI"), "Clique para trocar % para $ ou vice e versa.")
  End Sub
  Private Sub ClickLabel(ByVal Sender As Label, ByVal e As EventArgs)
    Dim FCities As String
    ' Strips the two-character "bw" prefix, so "bwTEC" gives "TEC". Sending Down then reaches
    ' ProcessCmdKey, which opens the browse for that box.
    FCities = Sender.Name.ToString.Substring(2, Sender.Name.ToString.Length - 2)
    Me.Controls(FCities).Focus()
    SendKeys.Send("{DOWN}")
  End Sub
  Private Sub FocusGot(ByVal sender As Object, ByVal e As System.EventArgs)
    ' Draws the 1 px LineFocus underline just below the focused control; it stays hidden for
    ' grids.
    LineFocus.Location = New Point(sender.Location.X + 0, sender.Location.Y + sender.Size.Height + 1)
    LineFocus.Size = New Point(sender.Size.Width - 0, 1)
    LineFocus.Visible = Not (TypeOf sender Is DataGridView)
  End Sub
  Private Sub TextFocusGot(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim TBox As TextBox
    TBox = CType(sender, TextBox)
    Call CtrlFocusGot(TBox, e, LineFocus, xmlForm.ChildNodes(TBox.TabIndex - 1))
  End Sub
  Private Sub TextFocusLost(ByVal Sender As Object, ByVal e As System.EventArgs)
    Dim TBox As TextBox
    LineFocus.Visible = False
    TBox = CType(Sender, TextBox)
    Call CtrlFocusLost(TBox, xmlForm.ChildNodes(TBox.TabIndex - 1))
  End Sub
  ''' <summary>
  ''' Selects the named control and puts the caret at the end of its text. An unknown name makes
  ''' Controls return Nothing, and the resulting exception is swallowed, so nothing happens.
  ''' </summary>
  Private Sub FocoControls(ByVal sFoco As String)
    Dim ctr As Control
    Try
      ctr = Me.Controls(sFoco)
      ctr.Focus()
      Select Case TypeOf ctr Is TextBox
        Case True
          Dim t = CType(ctr, TextBox)
          t.SelectionStart = t.TextLength
          t.SelectionLength = t.TextLength
      End Select
    Catch ex As Exception
      ex = Nothing
    End Try
  End Sub
  Private Sub ValidControl(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
    Dim Node As XmlNode
    Node = xmlForm.ChildNodes(CType(sender, System.Windows.Forms.TextBox).TabIndex - 1)
    ' Cancelling keeps focus in the box while TextBoxValidating reports failure.
    e.Cancel = Not TextBoxValidating(CType(sender, TextBox), Node, "get", "getcodigo")
  End Sub
  Private Sub ClickSelect(sender As Label, e As EventArgs)
    Dim Node As XmlNode
    Dim Obj As Object
    Obj = Me
    Node = xmlForm.ChildNodes(sender.TabIndex - 1)
    Try
      ' Calls a parameterless private instance method named by callfunction, ignoring case. For
      ' example, "clktpaipi" would resolve to CLKTPAIPI. Any error is shown to the user instead of
      ' being thrown.
      Obj.GetType().InvokeMember(Node.Attributes("callfunction").InnerText, BindingFlags.IgnoreCase Or _
                                 BindingFlags.Instance Or BindingFlags.NonPublic Or _
                                 BindingFlags.InvokeMethod, _
                                 Nothing, Obj, New Object() {})
    Catch ex As Exception
      MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
    End Try
  End Sub

  Private Sub DeleteForm()
    Dim SQLDel As String
    Dim Node As XmlNode
    Node = xmlForm.ChildNodes(Me.Controls("IPICodigo").TabIndex - 1)
    ' The code is stripped of its mask characters using the node's unformat value before it is
    ' used in SQL.
    Dim xCodigo As String = ClearString(Me.Controls("IPICodigo").Text, Node.Attributes("unformat").InnerText)
    '
    'excluir NCM
    '
    If Me.Controls("IPICodigo").Text <> "" Then
      Select Case MsgBox("Deseja realmente excluir o NCM?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Exclusão")
        Case MsgBoxResult.Yes
          Dim iRet As Integer = 0
          iRet = clsSql.TBDelete(Me, "TIPI", "Delete", xCodigo)
          Select Case iRet
            ' The row is deleted only when TBDelete returns a positive value.
            Case Is <= 0
            Case Else
              ' Single quotes are doubled so the code stays inside the SQL string literal.
              SQLDel = "Delete From TIPI Where IPICodigo='" & xCodigo.Replace("'", "''") & "'"
              iRet = moInsertSql(SQLDel, Nothing, Nothing)
              ' Mula.var carries an error text; empty means success, which clears the form and
              ' skips the final refocus.
              Select Case AGEDeclares.Mula.var
                Case ""
                  Call CancelInput()
                  Exit Sub
                Case Else
                  MessageBox.Show(AGEDeclares.Mula.var, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                  AGEDeclares.Mula.var = ""
              End Select
          End Select
      End Select
    End If
    Call FocoControls("IPICodigo")
  End Sub

  Private Sub lbClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lbClose.Click
    If TypeOf Me.ActiveControl Is TextBox Then
      RemoveHandler Me.ActiveControl.Leave, AddressOf TextFocusLost
      RemoveHandler Me.ActiveControl.Validating, AddressOf ValidControl
    End If
    Me.Close()
  End Sub
  ''' <summary>
  ''' Any text other than "%", including empty text, becomes "%".
  ''' </summary>
  Private Sub CLKTPAIPI()
    Select Case Me.Controls("TPAIPI").Text
      Case "%"
        Me.Controls("TPAIPI").Text = "$"
      Case Else
        Me.Controls("TPAIPI").Text = "%"
    End Select
  End Sub

#Region "Browse"

  ''' <summary>
  ''' A double-click is handled exactly like Enter.
  ''' </summary>
  Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
    Call fgBrowse_KeyDown(sender, New System.Windows.Forms.KeyEventArgs(Keys.Enter))
  End Sub

  Private Sub fgBrowse_KeyDown(sender As Object, e As KeyEventArgs) Handles fgBrowse.KeyDown
    Dim Node As XmlNode
    Dim TBox As TextBox
    Dim xCtr As TextBox
    Dim swChanged As Integer = 0
    '
    Select Case e.KeyCode
      ' Copies the chosen row into the form. Validating is detached while DGExitBrowseForm and the
      ' optional lookup fill fields in code, so they don't trigger field validation.
      Case Keys.Enter
        Call DGRowToControls(Me, fgBrowse.CurrentRow)
        TBox = CType(Me.Controls(vtControlCall(0)), System.Windows.Forms.TextBox)
        Node = xmlForm.ChildNodes(TBox.TabIndex - 1)
        vtControlCall(0) = ""
        RemoveHandler TBox.Validating, AddressOf ValidControl
        Call DGExitBrowseForm(TBox, Node)
        ' When focusnfoundbw is "get", a lookup runs. It uses this box if the node has its own get
        ' value; otherwise it uses the control named by getcodigo.
        Select Case Node.Attributes("focusnfoundbw").InnerText.ToString.ToLower
          Case "get"
            Select Case Node.Attributes("get").InnerText
              Case ""
                xCtr = CType(Me.Controls(Node.Attributes("getcodigo").InnerText), System.Windows.Forms.TextBox)
              Case Else
                xCtr = CType(TBox, System.Windows.Forms.TextBox)
            End Select
            Call XmlGetControls(xCtr, xmlForm.ChildNodes(xCtr.TabIndex - 1), 1, Nothing, "get", "getcodigo")
        End Select
        AddHandler TBox.Validating, AddressOf ValidControl
      Case Keys.Escape
        ' Escape restores the box's text from Tag and refocuses it; with no pending box, focus
        ' just moves on from the grid.
        Select Case Not vtControlCall(0) = ""
          Case True
            TBox = CType(Me.Controls(vtControlCall(0)), System.Windows.Forms.TextBox)
            vtControlCall(0) = ""
            TBox.Text = TBox.Tag
            TBox.Focus()
          Case Else
            fgBrowse.SelectNextControl(fgBrowse, True, True, False, True)
        End Select
      Case Else
        DGFindKey(fgBrowse, e)
    End Select
  End Sub

  Private Sub fgBrowse_LostFocus(sender As Object, e As EventArgs) Handles fgBrowse.LostFocus
    Dim xCall As Control
    ' If the grid loses focus while a box is still pending, that box's text is restored from Tag.
    ' Enter and Escape clear the name first, so their result is kept. The grid is then unbound and
    ' hidden.
    Select Case Not (vtControlCall(0) = "")
      Case True
        xCall = CType(Me.Controls(vtControlCall(0)), TextBox)
        xCall.Text = xCall.Tag
    End Select
    fgBrowse.DataSource = Nothing
    fgBrowse.Visible = False
    vtControlCall = New String() {"", "", ""}
  End Sub

  ''' <summary>
  ''' boPaint is set here but not read in this form.
  ''' </summary>
  Private Sub NCM_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
    isMouseDown = False
    boPaint = True
  End Sub

  ''' <summary>
  ''' Double-clicking the caption re-centres the form with the same formula as Load.
  ''' </summary>
  Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
    Me.Location = New Point((AGEDeclares.mdiRect.Width - Me.Width) / 2, (AGEDeclares.mdiRect.Height - Me.Height) / 2)
  End Sub

  Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
    mouseOffset = New Point((-(e.X)), (-e.Y))
    isMouseDown = True
  End Sub

  Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
    If (isMouseDown) Then
      Dim mousePos As Point = Control.MousePosition
      mousePos.Offset(mouseOffset.X, mouseOffset.Y)
      Me.Location = mousePos
    End If
  End Sub

  Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
    isMouseDown = False
  End Sub

  ''' <summary>
  ''' The grid cell events defer to the shared helpers in Aplicacao.
  ''' </summary>
  Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
    Aplicacao.GradeCellEnter(sender, e)
  End Sub

  Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
    Aplicacao.GradeCellLeave(sender, e)
  End Sub

  Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
    Aplicacao.GradeCellPainting(sender, e)
  End Sub

#End Region

  ''' <summary>
  ''' Reloads the XML and reinitialises controls. It does not repeat the handler wiring done in
  ''' NCM_Load.
  ''' </summary>
  Private Sub XBrowse()
    xmlForm = OpenXMLElement(Me.Name)
    Call XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
  End Sub
End Class
