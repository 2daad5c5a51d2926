' Keyboard, activation, load and grid-cell handling for the Pagar form. ProcessCmdKey sends F1–F8
' to TeclasAcao and routes Tab, Enter and arrow keys by the focused control's type to the shared
' helpers clsCtrls, clsKeyb and clsDGV. Load runs SetComps and FormAcessos before anything else
' and closes the form if either fails. When shown modally, Load reads the owner's Tag XML and
' calls the owner's afterload method by reflection. FGrade_CellEnter uses LiberaCelula to decide
' which cells are read-only, and TFVisualFind places the VisualFind marker on the current cell.
Imports System.Drawing
Imports System.Reflection

Partial Public Class Pagar
    Inherits Form

#Region "Declares"

    '
#Region "Classes"
#End Region

#End Region

#Region "Forms"
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' Adding the composited style makes Windows paint the form and its child controls off
            ' screen in one pass, which cuts flicker when controls are moved or redrawn.
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or 33554432 ' Turn on WS_EX_COMPOSITED
            Return cp
        End Get
    End Property
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim ctrl As Control
        Select Case True
            ' Keys with a modifier carry extra high bits, so Shift+F1 falls outside this range.
            ' F2, F4, F6 and F8 are still consumed here even though TeclasAcao does nothing for
            ' them.
            Case (keyData >= Keys.F1 And keyData < Keys.F9) 'Teclas de (F1 à F8)
                TeclasAcao(keyData)
                Return True
            Case (keyData = Keys.Back) : Return MyBase.ProcessCmdKey(msg, keyData)
            Case (keyData = Keys.Delete) : Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else
                ' Every branch that does not return falls through to the base handler at the end.
                ' For example, Enter in a multiline TextBox still inserts a new line.
                ctrl = Control.FromHandle(msg.HWnd)
                Select Case ctrl.GetType()
                    Case GetType(TextBox)
                        With CType(ctrl, TextBox)
                            Select Case keyData
                                Case Keys.Tab, Keys.Enter
                                    If Not .Multiline Then
                                        ' Tab is also recorded as Enter, so code that reads
                                        ' Mula.key cannot tell the two keys apart.
                                        Mula.key = Keys.Enter
                                        ctrl.Parent.SelectNextControl(ctrl, True, True, False, True)
                                        Return True
                                    End If
                                Case Keys.Down
                                    If Num.Brw Then
                                        clsCtrls.ClickBrowse(CType(ctrl, TextBox), New EventArgs)
                                        Return True
                                    Else
                                        Return MyBase.ProcessCmdKey(msg, keyData)
                                    End If
                                Case Else
                                    ' KeybTxtBox returning True lets the key reach normal
                                    ' processing. False swallows it.
                                    Return If(clsKeyb.KeybTxtBox(CType(ctrl, TextBox), New KeyEventArgs(keyData)), MyBase.ProcessCmdKey(msg, keyData), True)
                            End Select
                        End With
                    Case GetType(DataGridViewTextBoxEditingControl)
                        Select Case keyData
                            Case Keys.Tab, Keys.Enter
                                Mula.key = Keys.Enter
                                ' The outcome of the grid's own Tab/Enter move is kept in
                                ' Mula.Sucesso. The key is consumed either way.
                                Mula.Sucesso = clsDGV.CellTabEnter(CType(ctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView.CurrentCell, New KeyEventArgs(keyData))
                                Return True
                            Case (121 And Num.Brw) 'navegação do browse (121 = F10)
                                clsDGV.CellBrowse(CType(ctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView, New KeyEventArgs(keyData))
                                Return True
                            Case Else
                                ' The logic is inverted from the TextBox branch: a False result
                                ' from KeybTxtBox marks success and swallows the key. A True
                                ' result lets the base handler run.
                                Mula.Sucesso = Not clsKeyb.KeybTxtBox(CType(ctrl, TextBox), New KeyEventArgs(keyData))
                                Return If(Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))
                        End Select
                    Case GetType(DataGridView)
                        Select Case True
                            Case keyData = Keys.Enter
                                ' The grid's Tag holds an XML row. Only grids whose notifybw
                                ' attribute is "1" hand Enter on a checkbox cell to ExitCell,
                                ' together with the column header's XML tag.
                                If XElement.Parse(CType(ctrl.Tag, String)).@notifybw = "1" Then
                                    If TypeOf CType(ctrl, DataGridView).CurrentCell Is DataGridViewCheckBoxCell Then
                                        Dim colname As String = CType(ctrl, DataGridView).CurrentCell.OwningColumn.Name
                                        clsDGV.ExitCell(XElement.Parse(CStr(CType(ctrl, DataGridView).Columns(colname).HeaderCell.Tag)), CType(ctrl, DataGridView).CurrentCell, False)
                                        Return True
                                    End If
                                End If
                            ' When Mula.key holds the negated Escape value, this one key press is
                            ' swallowed and the flag is reset to 0.
                            Case Mula.key = -Keys.Escape
                                Mula.key = 0 : Return True
                        End Select
                    Case GetType(CheckBox)
                        Select Case keyData
                            Case Keys.Enter : ctrl.Parent.SelectNextControl(ctrl, True, True, False, True) : Return True
                        End Select
                End Select
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            ' Opens a help search built from the form caption, with each space replaced by '+'.
            Case Keys.F1 : Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            ' Each action applies only to the standalone form. Delete and save also require the
            ' Excluir or Gravar access flag to be 1.
            Case Keys.F3 : If Not Me.Modal Then CancelInput(True)
            Case Keys.F7 : If clsAcesso.Excluir = 1 And Not Me.Modal Then DeleteForm()
            Case Keys.F5 : If clsAcesso.Gravar = 1 And Not Me.Modal Then UPDateForm()
        End Select
    End Sub
    Private Sub Pagar_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = CInt(Me.Handle)
        ' The standalone form enables the toolbar buttons from its access flags. A modal dialog
        ' turns all of them off.
        If Not Me.Modal Then Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, False, clsAcesso.Gravar) Else Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        AUTIOSQL.SetCurDecimal(1)
    End Sub
    Private Sub Pagar_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Only under a debugger, the form name is written twice, comma separated, into the
        ' Programador DDE box.
        If Debugger.IsAttached Then Programador.DDE.Text = Me.Name & "," & Me.Name & ","
    End Sub
    Private Sub Pagar_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Funcs.DelFormquery(Me.Name.ToString)
        fgBrowse.DataSource = Nothing : Me.BackgroundImage = Nothing
        ' A dialog shown modally stays alive after closing so its caller can still read it. Only
        ' the standalone form is disposed here, before the fields its grid's events read are
        ' released (Mono raises them while a disposed form leaves its owner).
        If Not Me.Modal Then Me.Dispose()
        ' Releases the tables and helper objects so they are no longer held through this form once
        ' it closes.
        drAcesso = Nothing : dtPagar = Nothing : dtTitulos = Nothing : dtPlano = Nothing
        clsTables = Nothing : clsAcesso = Nothing : clsDGV = Nothing : clsRotina = Nothing
        clsForm = Nothing : clsKeyb = Nothing : clsCtrls = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        ' ExitForm runs only when no modal owner handle was recorded in dialogForms.
        If dialogForms.Hwnd = Nothing Then Funcs.ExitForm()
    End Sub
#End Region


    Private Sub Pagar_Load(sender As System.Object, e As EventArgs) Handles MyBase.Load
        If Not SetComps() Then Me.Close() : Exit Sub ' Ambiente..
        If Not FormAcessos() Then Me.Close() : Exit Sub 'carrega os acessos referente a rotina
        FGrade.BringToFront() : VisualFind.BringToFront() : lbCaption.SendToBack()
        ' Creates one label per element of the BorderBlue XML entry. Each label takes its name
        ' from the element, and XEControlsProp applies the element's remaining properties.
        For Each xeBorder As XElement In OForm.Controls.OpenXElement("BorderBlue", ETL.[Global].PathXML).Elements
            Dim lbBorder As New Label With {
                .Name = xeBorder.@Name,
                .Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>",
                .Parent = Me}
            lbBorder.BringToFront() : Funcs.XEControlsProp(lbBorder, xeBorder, True)
        Next
        InitDefault() : GetContasPadrao() 'Recupera nas tabelas
        If Me.Modal Then
            With Me.Owner
                dialogForms.Hwnd = Me.Owner.Handle
                ' The owner's Tag must hold XML with callback, subject and afterload attributes.
                ' Modal use depends on all three.
                xeCaller = New XElement(XElement.Parse(.Tag.ToString()))
                dialogForms.CallBack = xeCaller.@callback
                dialogForms.Nome = xeCaller.@subject
                ' Looks up a non-public instance method on the owner whose name matches afterload,
                ' ignoring case. It is invoked with this form's handle, and its Boolean result
                ' decides whether the save button is shown.
                Dim SubsMethod As MethodInfo = Me.Owner.GetType().GetMethod(xeCaller.@afterload, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase Or BindingFlags.InvokeMethod)
                If Not SubsMethod Is Nothing Then
                    cmdGravar.Visible = CBool(SubsMethod.Invoke(Me.Owner, New Object() {Me.Handle}))
                    ' The "Acordo" and "Comissão" subjects both recalculate the first date and the
                    ' document rate, then put focus on ComprovanteSerie.
                    Select Case dialogForms.Nome
                        Case "Acordo"
                            CalcDTPrimeira() : CalcTaxaDoc()
                            Me.Controls("ComprovanteSerie").Focus()
                        Case "Comissão"
                            CalcDTPrimeira() : CalcTaxaDoc()
                            Me.Controls("ComprovanteSerie").Focus()
                    End Select
                    Me.PositionForm(dialogForms.Hwnd)
                Else
                    MessageBox.Show(String.Format("Método {0}, não encontrado", xeCaller.@afterload), Me.Text, MessageBoxButtons.OK)
                    Me.Close()
                End If
            End With
        End If
        ' The two early Exit Sub paths skip this line, so a form that failed SetComps or
        ' FormAcessos never gets the validation handler.
        AddHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating
    End Sub
    ''' <summary>
    ''' Returns True when the cell must be read-only. The loop body runs once, and Select Case True
    ''' takes the first matching rule.
    ''' </summary>
    Private Function LiberaCelula(nRow As Integer, nCol As Integer) As Boolean
        LiberaCelula = False
        Dim RowTag As XElement = XElement.Parse(CStr(FGrade.Columns(nCol).HeaderCell.Tag))
        Do While True
            Select Case True
                Case Me.Controls("lbCancelado").Visible : LiberaCelula = True
                ' Example: with nRowItens = 10, entering row 3 makes the cell read-only whatever
                ' its content.
                Case nRow < nRowItens : LiberaCelula = True 'Bloqueio Linha (10 primeiras linhas)
                Case RowTag.@lock = "1" : LiberaCelula = True 'Bloqueio pela tag 
                Case Me.Controls("PagarNr").ForeColor = ColorTip : LiberaCelula = True
                Case Else
                    With FGrade.Rows(nRow)
                        Select Case True
                            ' After the first four rules, a row is locked if the form has a
                            ' PagarNr and the column is "valor", if Parcela is empty, if AcordoNr
                            ' is "-1", or if RecebidoEm holds any text. Otherwise the row stays
                            ' editable.
                            Case (Me.Controls("PagarNr").Text <> "" And FGrade.Columns(nCol).Name.ToLower = "valor") : LiberaCelula = True
                            Case .Cells("Parcela").FormattedValue = "" : LiberaCelula = True
                            Case .Cells("AcordoNr").FormattedValue = "-1" : LiberaCelula = True
                            Case (.Cells("RecebidoEm").EditedFormattedValue = "") = False : LiberaCelula = True
                        End Select
                    End With
            End Select : Exit Do
        Loop
    End Function
#Region "Fgrade"
    Private Sub TFVisualFind(ByVal R As Rectangle, ByVal P As Point, ByVal TF As Boolean, BKColor As Color)
        With VisualFind
            .BackColor = BKColor : .Height = R.Height - 1
            ' R is relative to the grid, so the grid location P is added to align the marker with
            ' the cell's right edge. Example: R.X=100, R.Width=80, P.X=10 and a marker 20 wide
            ' gives X = 100+10+80-20-1 = 169.
            .Location = New System.Drawing.Point(R.X + P.X + R.Width - .Width - 1, R.Y + P.Y)
            ' The marker shows only on editable cells, and only while Num.Brw is set.
            .Visible = Not TF And Num.Brw : .BringToFront()
        End With
    End Sub
    Private Sub FGrade_CellEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles FGrade.CellEnter
        With FGrade
            clsDGV.CellEnter(sender, e)
            ' Stores the entered row in nRowChange, which controls how the up and down keys act.
            nRowChange = e.RowIndex 'controla a acao das teclas cima, baixo AbrwAcity.
            .CurrentCell.ReadOnly = LiberaCelula(e.RowIndex, e.ColumnIndex)
            TFVisualFind(.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False), .Location, .CurrentCell.ReadOnly, .CurrentRow.DefaultCellStyle.BackColor)
            Aplicacao.ElemColTag(.Columns(e.ColumnIndex))
            ' Example: entering the last visible column with DisplayIndex 7 and width 90 scrolls
            ' the grid to offset 630.
            If .CurrentCell.ColumnIndex = MeGrid.Grid.VisibleColumnsOf(FGrade).Last.Index Then  'Autoscroll Grid quando a ultima coluna for visible False
                .HorizontalScrollingOffset = .CurrentCell.OwningColumn.DisplayIndex * .CurrentCell.OwningColumn.Width
            End If
        End With
    End Sub
    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        clsDGV.CellLeave(sender, e) : VisualFind.Visible = False
    End Sub
    Private Sub FGrade_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles FGrade.CellMouseClick
        ' Clicks on the row header (column -1) are ignored. Other clicks re-run the cell-enter
        ' logic so lock state and marker are refreshed.
        If e.ColumnIndex < 0 Then Exit Sub
        Call FGrade_CellEnter(sender, New DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))
    End Sub
    Private Sub FGrade_DataError(sender As Object, e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles FGrade.DataError
        ' Because this event is handled, the grid does not show its default error dialog for bad
        ' cell data.
        e.Cancel = False
    End Sub
#End Region

End Class
