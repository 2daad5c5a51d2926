' Sets up and drives the Receber form: its window style, key routing, load and close, and which
' grid cells and action buttons are open for editing. ProcessCmdKey sees keys before the focused
' control does. F1 to F9 go to TeclasAcao; Enter, Tab and Down in text boxes, grid editors, grids
' and check boxes move focus or go to the clsKeyb, clsDGV and clsCtrls helpers. Load runs SetComps
' and then FormAcessos. When the form is shown as a dialog, Load reads its owner's Tag XML and
' calls back an owner method, and dialogForms records this until FormClosed checks it.
Imports System
Imports System.Math
Imports System.Reflection
Imports System.Xml.Linq
Imports System.Windows.Forms.DataVisualization
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Security.Cryptography
Imports LandeDor
Imports ACBrLib.NFe
Imports System.Drawing
Imports AGE.AGEDeclares
Imports System.ComponentModel
Partial Public Class Receber
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' ORs one extended style bit into the params the base class builds, so every other style it
    ''' sets is kept; these params are read when the window handle is created.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim CP As CreateParams = MyBase.CreateParams
            'Clicar na Form com duplobuffer ativado (WS_EX_COMPOSITED = 0x02000000)
            CP.ExStyle = CP.ExStyle Or 33554432
            Return CP
        End Get
    End Property

    'Tecla Esc saindo da edição da célula 
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim CT As Control

        ' Only F1 to F9 go to TeclasAcao and are consumed. A
        ' key with Shift, Ctrl or Alt held has modifier bits that lift its value past this range.
        If keyData >= Keys.F1 And keyData < Keys.F10 Then
            TeclasAcao(keyData)
            Return True
            'Funções de acao
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = Keys.Delete Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        Else
            ' Select Case compares exact types, so a control derived from TextBox or DataGridView
            ' matches none of the cases and falls through to the base handler at the end.
            CT = Control.FromHandle(msg.HWnd)
            Select Case CT.GetType
                Case GetType(TextBox)
                    Select Case keyData
                        Case Keys.Return, Keys.Tab
                            ' A multiline text box falls out of this case to the base handler, so
                            ' Enter and Tab behave there as the control normally handles them.
                            If Not DirectCast(CT, TextBox).Multiline Then
                                ' Return and Tab are both recorded as Enter. SelectNextControl
                                ' then moves forward through tab stops, including nested children,
                                ' and wraps from the last field to the first.
                                Mula.key = Keys.Enter
                                CT.Parent.SelectNextControl(CT, True, True, False, True)
                                Return True
                            End If
                        Case Keys.Down
                            ' Down opens the browse list only while Num.Brw is set; otherwise the
                            ' text box gets the key as usual.
                            If Num.Brw Then
                                clsCtrls.ClickBrowse(CT, New EventArgs)
                                Return True
                            Else
                                Return MyBase.ProcessCmdKey(msg, keyData)
                            End If
                        Case Else
                            Dim TF As Boolean = clsKeyb.KeybTxtBox(DirectCast(CT, TextBox), New KeyEventArgs(keyData))
                            ' False from TF swallows the key.
                            Return If(TF, MyBase.ProcessCmdKey(msg, keyData), True)
                    End Select
                Case GetType(DataGridViewTextBoxEditingControl)
                    Select Case keyData
                        Case Keys.Tab, Keys.Return
                            Mula.key = Keys.Enter
                            ' Enter or Tab in a cell editor goes to clsDGV.CellTabEnter with the
                            ' grid's current cell, and its result is kept in Mula.Sucesso. The key
                            ' is consumed either way.
                            Dim G As DataGridView = DirectCast(CT, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                            Mula.Sucesso = clsDGV.CellTabEnter(G.CurrentCell, New KeyEventArgs(keyData))
                            Return True
                        Case Keys.F10 And Num.Brw
                            Dim Grd As DataGridView = DirectCast(CT, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                            clsDGV.CellBrowse(Grd, New KeyEventArgs(keyData))
                            Return True
                        Case Else
                            'true para o Keyb Down processar F10, F11 -- traduzir Keyb int e outros Navegacao
                            Mula.Sucesso = Not clsKeyb.KeybTxtBox(CT, New KeyEventArgs(keyData))
                            ' True from Mula.Sucesso swallows the key.
                            Return If(Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))
                    End Select
                Case GetType(DataGridView)
                    ' The first Case whose condition holds is the one that runs.
                    Select Case True
                        Case keyData = Keys.Return
                            ' The grid's Tag must be XML. With notifybw="1" and a check box as the
                            ' current cell, the column header's Tag XML goes to clsDGV.ExitCell;
                            ' otherwise Return reaches the base handler.
                            Dim XEC As XElement = XElement.Parse(CT.Tag)
                            If XEC.@notifybw = "1" Then
                                If TypeOf DirectCast(CT, DataGridView).CurrentCell Is DataGridViewCheckBoxCell Then
                                    Dim CL As String = DirectCast(CT, DataGridView).CurrentCell.OwningColumn.Name
                                    Dim XElm As XElement = XElement.Parse(DirectCast(CT, DataGridView).Columns(CL).HeaderCell.Tag)
                                    clsDGV.ExitCell(XElm, DirectCast(CT, DataGridView).CurrentCell, False)
                                    Return True
                                End If
                            End If
                        ' When Mula.key holds the negated Escape value, it is reset to 0 and the
                        ' key is consumed.
                        Case Mula.key = -Keys.Escape
                            Mula.key = 0
                            Return True
                    End Select
                Case GetType(CheckBox)
                    If keyData = Keys.Return Then
                        CT.Parent.SelectNextControl(CT, True, True, False, True)
                        Return True
                    End If
            End Select
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' F1 opens a search built from the form caption, with spaces turned into plus signs. For
    ''' example, "Contas a Receber" becomes "Contas+a+Receber". F3, F5 and F7 act only on a
    ''' non-modal form, and F5 and F7 also need the matching clsAcesso flag to equal 1. F2, F4, F6,
    ''' F8 and F9 do nothing here but are still consumed.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                Diagnostics.Process.Start("https://support.example/support/search/solutions?" + "sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
            Case Keys.F3 'Cancelamento
                If Not Me.Modal Then CancelInput(True)
            Case Keys.F7 'Excluir
                If clsAcesso.Excluir = 1 And Not Me.Modal Then DeleteForm()
            Case Keys.F5 'Gravar
                If clsAcesso.Gravar = 1 And Not Me.Modal Then UPDateForm()
        End Select
    End Sub

    Private Sub Receber_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Each activation writes this window's handle, as text, to AGEMDI.DDE.
        AGEMDI.DDE.Text = Handle.ToInt32
        ' A dialog gets an all-zero button menu; otherwise the Gravar and Excluir buttons follow
        ' the form's access flags.
        If Not Me.Modal Then MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, clsAcesso.Gravar) Else MenuBotoes(0, 0, 0, 0, 0, 0)
        SetCurDecimal(1)
    End Sub

    Private Sub Receber_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Runs only under a debugger and writes the form name twice, as in "Receber,Receber,".
        If Debugger.IsAttached Then Programador.DDE.Text = Me.Name & "," & Me.Name & ","
    End Sub
    'Sub-Rotina de Finalizar
    Private Sub Receber_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        'Apagando nome Formulario, da tabela Query
        clsGetTable.DelFormQuery(Me.Name)
        fgBrowse.DataSource = Nothing
        Me.BackgroundImage = Nothing
        ' Only the non-modal instance disposes itself here, before the fields its grid's events
        ' read are released (Mono raises them while a disposed form leaves its owner). A dialog is
        ' left for its caller to dispose.
        If Not Modal Then MyBase.Dispose()

        drAcesso = Nothing
        dtReceber = Nothing
        dtTitulos = Nothing
        dtPlano = Nothing

        clsTables = Nothing
        clsAcesso = Nothing
        clsDGV = Nothing
        clsRotina = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing
        'Limpar o menu
        MenuBotoes(0, 0, 0, 0, 0, 0)
        ' Item1 is set only by Load when the form is a dialog, so ExitForm runs only when no
        ' dialog owner was recorded.
        If dialogForms.Item1 = IntPtr.Zero Then OForm.Funcs.ExitForm()
    End Sub

    Private Sub Receber_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'não executado em modal invocado por programador como function
        If Not SetComps() Then
            Me.Close()
        ElseIf Not FormAcessos() Then
            Me.Close()
        Else
            VisualFind.BringToFront()
            lbCaption.SendToBack()
            InitDefault()
            'Define contas padrões
            GetContasPadrao()
            If Me.Modal Then
                ' A nonzero owner handle marks dialog mode; FormClosed and the Baixar button state
                ' both check it.
                dialogForms.Item1 = Me.Owner.Handle
                Dim frm As Form = Me.Owner
                ' The owner's Tag must be XML with callback, subject and afterload attributes.
                xeCaller = New XElement(XElement.Parse(frm.Tag.ToString))
                dialogForms.Item3 = xeCaller.@callback
                dialogForms.Item2 = xeCaller.@subject
                ' The flags leave out Public, so only a non-public instance method of the owner
                ' can match, with its name compared case-insensitively.
                Dim M As System.Reflection.MethodInfo = frm.GetType().GetMethod(xeCaller.@afterload,
                     BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod)
                If M IsNot Nothing Then
                    ' The owner method receives this form's handle, and its return value decides
                    ' whether the Gravar button is shown.
                    cmdGravar.Visible = M.Invoke(frm, New Object() {Me.Handle})
                    'custom
                    If dialogForms.Item2 = "Acordo" Then
                        CalcDTPrimeira()
                        CalcTaxaDoc()
                        Me.Controls!ComprovanteSerie.Focus()
                    End If
                    PositionForm(dialogForms.Item1)
                Else
                    MessageBox.Show(String.Format("Método {0}, não encontrado", xeCaller.@afterload), Me.Text,
                        MessageBoxButtons.OK)
                    Me.Close()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the cell must be read-only, and CellEnter applies it to the cell. The
    ''' first matching case wins: a cancelled record, a row above nRowItens, a column whose header
    ''' XML has lock="1", or ReceberNr shown in ColorTip. Otherwise the row's own values decide.
    ''' </summary>
    Private Function LiberaCelula(nRow As Integer, nCol As Integer) As Boolean
        Dim ok As Boolean = False
        Dim XEl As XElement = XElement.Parse(FGrade.Columns(nCol).HeaderCell.Tag)
        Select Case True
            Case Val(Me.Controls("cancelado").Text) <> 0
                ok = True
            Case nRow < nRowItens
                ok = True
            Case XEl.@lock = "1"
                ok = True
            Case Me.Controls("ReceberNr").ForeColor = ColorTip
                ok = True
            Case Else
                With FGrade.Rows(nRow)
                    Select Case True
                        ' Once ReceberNr has a number, the valor column stays locked on every row.
                        Case Me.Controls("ReceberNr").Text <> "" And FGrade.Columns(nCol).Name.ToLower = "valor"
                            ok = True
                        Case .Cells("Parcela").FormattedValue = ""
                            ok = True
                        Case .Cells("AcordoNr").FormattedValue = "-1"
                            ok = True
                        ' EditedFormattedValue is read here, so a date still being typed in
                        ' RecebidoEm already locks the row.
                        Case Not .Cells("RecebidoEm").EditedFormattedValue = ""
                            ok = True
                    End Select
                End With
        End Select
        Return ok
    End Function
    'definir propriedades do Label Visual Find
    Private Sub TFVisualFind(R As Rectangle, P As Point, TF As Boolean, BKColor As Color)
        With VisualFind
            .BackColor = BKColor
            .Height = R.Height - 1
            ' Places the label at the cell's right edge. For example, cell X 100, grid X 10, cell
            ' width 80 and label width 16 give 100 + 10 + 80 - 16 - 1 = 173.
            .Location = New Point(R.X + P.X + R.Width - VisualFind.Width - 1, R.Y + P.Y)
            ' The label shows only on an editable cell, and only while Num.Brw is set.
            .Visible = Not TF And Num.Brw
            .BringToFront()
        End With
    End Sub
    '--------- evento de célula da grade
    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter
        With FGrade
            clsDGV.CellEnter(sender, e)
            nRowChange = e.RowIndex
            .CurrentCell.ReadOnly = LiberaCelula(e.RowIndex, e.ColumnIndex)
            TFVisualFind(.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False), .Location, .CurrentCell.ReadOnly, .CurrentRow.DefaultCellStyle.BackColor)
            ElemColTag(.Columns(e.ColumnIndex))
            ' Entering the last visible column scrolls by that column's display index times its
            ' width. For example, index 6 and width 90 give an offset of 540 pixels.
            If .CurrentCell.ColumnIndex = MeGrid.Grid.VisibleColumnsOf(FGrade).Last.Index Then
                .HorizontalScrollingOffset = .CurrentCell.OwningColumn.DisplayIndex * .CurrentCell.OwningColumn.Width
            End If
        End With
    End Sub

    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        clsDGV.CellLeave(sender, e)
        VisualFind.Visible = False
    End Sub

    Private Sub FGrade_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles FGrade.CellMouseClick
        ' A click re-runs the CellEnter logic, so the read-only state and the label are set again
        ' even when the cell was already current.
        FGrade_CellEnter(sender, New DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))
    End Sub

    Private Sub FGrade_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles FGrade.DataError
        ' Handling the event replaces the grid's default error dialog.
        e.Cancel = False
    End Sub

    Private Sub FGrade_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.RowEnter
        Dim fAbater As Boolean = False
        Dim fBaixar As Boolean = False
        If Val(Me.Controls("Cancelado").Text) = "0" Then
            ' fBaixar is set only if no earlier case matches: the row is past nRowItens, has a
            ' Parcela, has an AcordoNr other than -1, has no RecebidoEm, and is due today or
            ' earlier.
            Select Case True
                Case e.RowIndex < nRowItens
                Case FGrade.Rows(e.RowIndex).Cells("Parcela").FormattedValue = ""
                Case FGrade.Rows(e.RowIndex).Cells("AcordoNr").FormattedValue = "-1"
                Case Not FGrade.Rows(e.RowIndex).Cells("Recebidoem").FormattedValue = ""
                Case CDate(FGrade.Rows(e.RowIndex).Cells("Vencimento").FormattedValue) <= Now.ToShortDateString
                    fBaixar = True
            End Select
            ' fAbater also needs a saved ReceberNr and a whole-number Parcela. For example, a
            ' Parcela of 3.5 leaves 0.5 after Fix and blocks it.
            Select Case True
                Case Me.Controls("ReceberNr").Text = ""
                Case e.RowIndex < nRowItens
                Case FGrade.Rows(e.RowIndex).Cells("Parcela").FormattedValue = ""
                Case FGrade.Rows(e.RowIndex).Cells("AcordoNr").FormattedValue = "-1"
                Case (CDec(FGrade.Rows(e.RowIndex).Cells("Parcela").FormattedValue) - Fix(CDec(FGrade.Rows(e.RowIndex).Cells("Parcela").FormattedValue))) > 0
                Case FGrade.Rows(e.RowIndex).Cells("Recebidoem").FormattedValue = ""
                    fAbater = True
            End Select
        End If

        cmdabatimento.Enabled = fAbater
        ' Baixar also needs the drAcesso entry named after the button to equal 1, and the form
        ' must not be open as a dialog.
        cmdBaixarS.Enabled = (fBaixar And drAcesso(cmdBaixarS.Name) = 1 And dialogForms.Item1 = IntPtr.Zero)

    End Sub

    Private Function SetComps() As Boolean
        Dim ok As Boolean = False
        If CheckBDConect() Then
            Dim SZ As New Size
            ' The form image named after the form fills in SZ; a zero width means no image was
            ' found, and setup stops with False.
            Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", SZ)
            If SZ.Width = 0 Then Return ok
            ' Centers the form in mdiRect. For example, an MDI area 1200 wide and a form 800 wide
            ' give X = 200.
            Me.Location = New Point(CInt((mdiRect.Width - SZ.Width) / 2), CInt((mdiRect.Height - SZ.Height) / 2))
            ' The close label sits 2 pixels in from the top-right corner, and the caption fills
            ' the space from the left edge up to it.
            lbClose.Location = New Point(SZ.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Point(2, 2)
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
            Size = SZ
            SetDecimais()
            ok = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
            If ok Then
                GradeStyle(FGrade, "Blue")
                Dim FT As Font = AGEClass.DGVBlue.Font
                ' DGVBlue's font is swapped for the form's font only while fgBrowse is styled,
                ' then restored for every other grid that uses it.
                AGEClass.DGVBlue.Font = Me.Font
                GradeStyle(fgBrowse, "Blue")
                AGEClass.DGVBlue.Font = FT
                lbCaption.SendToBack()
                TTipForm = New ToolTip With {.AutoPopDelay = 5000, .InitialDelay = 1000, .ReshowDelay = 500, .ShowAlways = True, .IsBalloon = True}
                ok = InitGrade()
                ' The value returned is ok as it stands after this query for the Abatimento title,
                ' and a False value also shows the warning.
                TTAbate = clsGetTable.DTReturn("Select * From Titulos Where Titulo='Abatimento'", Nothing, ETL.[Global].SQLConnect, False, False, ok)
                If Not ok Then MessageBox.Show("Título 'Abatimento' não definido.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Me.Controls("UsuarioNr").Text = EPC.UserNr
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        Return ok
    End Function
End Class
