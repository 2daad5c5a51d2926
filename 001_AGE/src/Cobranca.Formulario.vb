' Code-behind for the Cobranca form: it wires up the grid, tooltips and controls on load, routes
' keystrokes through shared keyboard helpers, and tears down shared state on close. ProcessCmdKey
' sends unmodified F1 to F9 to TeclasAcao and passes Back and Delete straight through. Other keys
' go to per-control handlers for TextBox and CheckBox. Load registers the handle in tbForms before
' SetComps, and FormClosed later releases the helper objects.
Imports System.ComponentModel
Imports AGE.AGEForms
Imports System.Xml.Linq
Partial Public Class Cobranca
    Inherits System.Windows.Forms.Form

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            ' Adds the Win32 WS_EX_COMPOSITED extended style, so the form and its child controls
            ' paint together with double buffering and flicker less.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim Ctrl As Control
        ' Modifier bits push keyData past F10, so only unmodified F1 to F9 reach TeclasAcao, and
        ' all of them are consumed even when TeclasAcao ignores them.
        If (keyData >= Keys.F1) And (keyData < Keys.F10) Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Back Then
            ' Back and Delete skip the TextBox and CheckBox keyboard helpers entirely.
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = Keys.Delete Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        Else : Ctrl = Control.FromHandle(msg.HWnd)
            ' Type equality matches only exact TextBox or CheckBox instances; a derived control
            ' type falls through to the default handling at the end.
            Select Case Ctrl.GetType()
                Case GetType(TextBox)
                    With CType(Ctrl, TextBox)
                        Select Case keyData
                            Case Keys.Tab, Keys.Enter
                                If Not (.Multiline) Then
                                    ' Tab is also recorded as Enter before focus moves forward
                                    ' among tab stops, wrapping past the last control; multiline
                                    ' boxes keep Tab and Enter for their own text.
                                    Mula.key = Keys.Enter
                                    Ctrl.Parent.SelectNextControl(CType(Ctrl, TextBox), True, True, False, True)
                                    Return True
                                End If

                            Case Keys.Down
                                ' Down opens the browse for this box only when Keyb.Num.Brw is
                                ' set; otherwise the arrow gets its normal handling.
                                If Keyb.Num.Brw Then
                                    clsCtrls.ClickXBrowse(CType(Ctrl, TextBox), New EventArgs)
                                    Return True
                                End If
                                Return MyBase.ProcessCmdKey(msg, keyData)

                            Case Else
                                Dim fKeyd As Boolean = clsKeyb.KeybTxtBox(CType(Ctrl, TextBox), New KeyEventArgs(keyData))
                                ' A True result from the helper lets the key continue to default
                                ' processing; False consumes it.
                                Return CBool(If(fKeyd, MyBase.ProcessCmdKey(msg, keyData), True))
                        End Select
                    End With
                Case GetType(CheckBox)
                    Dim fKeyd As Boolean = clsKeyb.KeybCheckBox(CType(Ctrl, CheckBox), New KeyEventArgs(keyData))
                    Return CBool(If(fKeyd, MyBase.ProcessCmdKey(msg, keyData), True))
            End Select
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                Process.Start($"https://support.example/support/search/solutions?sortBy=relevance&term={Replace(Me.Text, " ", "+")}")
            Case Keys.F3
                CancelInput()
        End Select
    End Sub

    Private Sub Cobranca_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Passes this form's handle, as decimal text, to SetWindowText together with the first
        ' cell of tbForms.
        SetWindowText(tbForms.Rows(0)(0), CStr(CInt(Me.Handle)))
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    Private Sub Cobranca_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Only acts under an attached debugger, writing the form name twice, comma separated, into
        ' Programador.DDE.
        If Debugger.IsAttached Then Programador.DDE.Text = Me.Name & "," & Me.Name & ","
    End Sub

    Private Sub Cobranca_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        clsGetTable.DelFormQuery(Me.Name)
        Financeira.Bancos.ACResetClass(ACBoleto.Config.Banco)
        Financeira.Bancos.ACResetClass(ACBoleto.Config.Cedente)
        ' If a Receber form is open, its relation caller is reset with a zero handle and empty
        ' strings.
        Dim frm = Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Name = Receber.Name).FirstOrDefault()
        If frm IsNot Nothing Then FormsMetodo("SetRelationCaller", frm, {IntPtr.Zero, "", ""})
        TTForm = Nothing
        Mula.actPoint = New Point(0, 0)
        dtPesquisa = Nothing
        ExitForm(Me.Handle.ToInt32)
        xmlGrade = Nothing
        clsCtrls = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsDGV = Nothing
        clsPesquisa = Nothing
        clsQuery = Nothing
        clsGetTable = Nothing
        Me.BackgroundImage = Nothing
        MyBase.Dispose()
    End Sub

    Private Sub Cobranca_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The handle is added before SetComps, so a failed setup that closes the form still goes
        ' through FormClosed cleanup.
        tbForms.Rows.Add(Me.Handle)
        Cursor.Current = Cursors.WaitCursor
        If SetComps() = False Then
            Me.Close()
        Else
            lbCaption.SendToBack() : FGrade.BringToFront()
            TTForm = New ToolTip With {
                .AutoPopDelay = 5000,
                .InitialDelay = 1000,
                .ReshowDelay = 500,
                .ShowAlways = True,
                .IsBalloon = True
                }
            TTForm.SetToolTip(cmdFiltro, "")
            TTForm.SetToolTip(cmdAcordo, "Selecione na grade os Titulos para acordo.")
            TTForm.SetToolTip(Me.Controls("Operador"), "Igual")
            ' Controls whose relation is "bo" start disabled.
            clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "relation", {"bo"}), False)
            AddHandler FGrade.CellDoubleClick, AddressOf clsDGV.CellDoubleClick
            MeGrid.Grid.KeepSelectionOf(FGrade)
        End If
        Cursor.Current = Cursors.Default

    End Sub

    Private Function PosxBancoNr(sender As TextBox, elem As XElement) As Boolean
        Dim IOk = False
        ' Clears the controls whose relation is BC or CC.
        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "relation", {"BC", "CC"}))

        Return IOk
    End Function

    Private Function InfoContas(F As Form) As Boolean
        ' Sets RecPag on the given form to 1 and moves that form 4 pixels to the left.
        F.Controls("RecPag").Text = 1
        F.Left -= 4
        Return True
    End Function

End Class
