' Maintains payment plans in the PlanoPagto table. Load checks the user's access and then runs
' SetComps, which sizes the form, builds its controls and loads every plan into dtGrade, keyed by
' Plano and bound to FGrade. The (TextBox, XElement) functions check or tidy single fields, and
' GetPlano fills the form from dtGrade when a known code is typed. Saving tries an UPDATE, falls
' back to an INSERT in the same transaction, and then PosUPDate mirrors the controls into dtGrade.
' Deleting removes the plan from the database and from dtGrade, and if the row has an IDWWW value
' it also sends a deletion to Mercos.
Imports System.Windows.Forms
Imports sysGlobal = ETL.Global
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Mercos

Public Class PlanoPagto
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Drag state for moving the form by its caption label. The mouse-down handler sets it, the
    ''' mouse-move handler reads it, and the mouse-up handler clears it.
    ''' </summary>
    Private isMouseDown As Boolean = False
    ''' <summary>
    ''' Holds the negated click point inside the label. With a click at (10,5) and the cursor at
    ''' (300,200), the form moves to (290,195).
    ''' </summary>
    Private mouseOffset As Point
    ''' <summary>
    ''' Width of the Juros column as first laid out. ResetLastCol recomputes that column's width
    ''' from it.
    ''' </summary>
    Private WLastCol As Integer = 0
    Private xmlForm As System.Xml.XmlElement
    ''' <summary>
    ''' All plans, keyed by Plano, so that Rows.Find in GetPlano and PosUPDate works. It is bound to
    ''' FGrade.
    ''' </summary>
    Private dtGrade As DataTable
    Private dtItem As DataTable

    Dim drAcesso As DataRow
    Dim clsCtrls As AGEForms.FormControls = New AGEForms.FormControls
    Dim clsForm As AGEForms.AGEForm = New AGEForms.AGEForm
    Dim clsXML As AGEForms.XMLForm = New AGEForms.XMLForm
    Dim clsKeyb As AGEForms.KeyBoard = New AGEForms.KeyBoard
    Dim clsAcesso As AGEClass.Acessocls
    Dim clsRotina As QSQL.UserApl = New QSQL.UserApl
    Dim clsDGV As AGEGrid.DGV = New AGEGrid.DGV
    ''' <summary>
    ''' Cache of units for the Unidade and UnidadePP browses. BRWList rebuilds it when it is Nothing
    ''' or empty.
    ''' </summary>
    Private clsTempo As List(Of AGEClass.UNTempo) = New List(Of AGEClass.UNTempo)

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' Adds one extended window style bit on top of the base parameters and keeps the
            ' others.
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or 33554432
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Only F2 to F9 meet the strict bounds, so F1 and F10 take the default path. Back and Delete
    ''' go straight to the base handler, so the per-control rules below never see them.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If keyData > Keys.F1 And keyData < Keys.F10 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = Keys.Delete Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        Else
            Dim Ctrl As Control = Control.FromHandle(msg.HWnd)
            ' The match is on the exact type, so a subclass of TextBox or CheckBox falls through
            ' to the default handling.
            Select Case Ctrl.GetType
                Case GetType(TextBox)
                    Dim txtctrl As TextBox = Ctrl
                    Select Case keyData
                        ' Tab and Enter both move to the next tab stop, and Mula.key records Enter
                        ' even when Tab was pressed.
                        Case Keys.Tab, Keys.Enter
                            Mula.key = Keys.Enter
                            Ctrl.Parent.SelectNextControl(txtctrl, True, True, False, True)
                            Return True
                        Case Keys.Down
                            ' Down opens a browse. If Keyb.Num.Brw is set, it uses the shared
                            ' ClickBrowse. Otherwise it uses BRWList, but only when the tag's
                            ' brwleft value is positive; when brwleft is missing or zero, Val
                            ' gives 0 and the key goes to the base handler.
                            If Keyb.Num.Brw Then
                                clsCtrls.ClickBrowse(txtctrl, New EventArgs)
                                Return True
                            Else
                                If Val(XElement.Parse(txtctrl.Tag).@brwleft) > 0 Then
                                    BRWList(txtctrl, XElement.Parse(txtctrl.Tag))
                                    Return True
                                Else
                                    Return MyBase.ProcessCmdKey(msg, keyData)
                                End If
                            End If
                        Case Else
                            ' KeybTxtBox returning True lets default processing run. Returning
                            ' False swallows the key.
                            Dim Tab = clsKeyb.KeybTxtBox(txtctrl, New KeyEventArgs(keyData))
                            Return If(Tab, MyBase.ProcessCmdKey(msg, keyData), True)
                    End Select

                Case GetType(CheckBox)
                    If keyData = Keys.Enter Then
                        Ctrl.Parent.SelectNextControl(Ctrl, True, True, False, True)
                        Return True
                    End If

                Case GetType(DataGridView)
                    ' Leaving fgBrowse with Tab or Shift+Tab puts the tag attribute's text back
                    ' into the textbox named by the grid's datafield. The key then still reaches
                    ' the base handler at the end.
                    If keyData = Keys.Tab Or keyData = (Keys.Shift Or Keys.Tab) Then
                        Select Case Ctrl.Name.ToLower
                            Case "fgbrowse"
                                Dim grdEle As XElement = XElement.Parse(Ctrl.Tag)
                                Select Case True
                                    Case TypeOf Me.Controls(grdEle.@datafield) Is TextBox
                                        Dim txtctrl As TextBox = Me.Controls(grdEle.@datafield)
                                        Dim txtEle As XElement = XElement.Parse(txtctrl.Tag)

                                        txtctrl.Text = txtEle.@tag

                                End Select
                            Case Else

                        End Select
                    End If
            End Select
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' F3 is the only key that acts here. ProcessCmdKey has already reported F2 to F9 as handled,
    ''' so the others are simply swallowed.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput()
            Case Else
        End Select
    End Sub
    Private Sub PlanoPagto_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetWindowText(tbForms.Rows(0)(0), CStr(CInt(Handle)))
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    Private Sub PlanoPagto_DoubleClick(sender As Object, e As System.EventArgs) Handles Me.DoubleClick
        If System.Diagnostics.Debugger.IsAttached Then
            If Mula.prgActive = 0 Then Programador.DDE.Text = Name & "," & Name & ","
        End If
    End Sub
    ''' <summary>
    ''' The grid is unbound before its table is dropped. clsTempo becomes Nothing, so a later
    ''' BRWList would rebuild it.
    ''' </summary>
    Private Sub PlanoPagto_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Me.fgBrowse.DataSource = Nothing
        dtGrade = Nothing
        Me.BackgroundImage = Nothing

        Aplicacao.ExitForm(Handle.ToInt32)

        clsForm = Nothing
        clsCtrls = Nothing
        clsXML = Nothing
        clsKeyb = Nothing
        clsAcesso = Nothing
        clsTempo = Nothing
        xmlForm = Nothing
    End Sub

    Private Sub PlanoPagto_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The handle is registered in tbForms before the access check, so it is recorded even when
        ' the form closes at once.
        tbForms.Rows.Add(Handle)

        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
        Else
            If Not SetComps() Then
                Me.Close()
            Else
                ' SetComps has already set the final size, so this centres the form on mdiRect
                ' using that size.
                Me.Location = New Point(CInt((mdiRect.Width - Me.Width) / 2), CInt((mdiRect.Height - Me.Height) / 2))
                lbCaption.SendToBack()

                Dim xBD = OForm.Controls.OpenXElement("BorderBlue", ETL.Global.PathXML)

                ' One label is created per element of the BorderBlue XML. Each gets a fixed tag so
                ' the shared control helpers can read its attributes like any other field.
                For Each XE As XElement In xBD.Elements
                    Dim lb As Label = New Label With {
                        .Name = XE.@Name,
                        .Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"
                    }
                    With lb
                        .Parent = Me
                        .BringToFront()
                    End With
                    OForm.Funcs.XEControlsProp(lb, XE, True)
                Next

                ' Saving is possible only when Gravar is exactly 1.
                Me.Controls("cmdIns").Enabled = clsAcesso.Gravar = 1
            End If
        End If
    End Sub
    Private Function FormAcessos() As Boolean
        Dim clsRotina As QSQL.UserApl = New QSQL.UserApl
        ' GetAcesso also fills clsAcesso, which later decides Gravar, Excluir and Ler. Access is
        ' granted only when a row comes back and Ler is positive.
        drAcesso = clsRotina.GetAcesso(AGEClass.APLcls.APLNr, Name, EPC.UserNr, clsAcesso)
        Return If(drAcesso IsNot Nothing And clsAcesso.Ler > 0, True, False)
    End Function
    ''' <summary>
    ''' The text must parse as a decimal greater than 0, so blank or non-numeric text gives 0 and
    ''' fails. For Ocorrencias, only the exact text "1" clears and locks Rateio. Text such as "01"
    ''' keeps Rateio editable.
    ''' </summary>
    Private Function PosZero(ByVal sender As TextBox, ByVal Elem As XElement) As Boolean
        Dim CNum As Decimal = 0
        Decimal.TryParse(sender.Text, CNum)
        Dim Validado As Boolean = CNum > 0

        If Validado And sender.Name.ToLower = "ocorrencias" Then
            Select Case sender.Text
                Case "1"
                    Me.Controls("Rateio").Text = ""
                    Me.Controls("Rateio").TabStop = False
                    DirectCast(Me.Controls("Rateio"), TextBox).ReadOnly = True
                Case Else
                    Me.Controls("Rateio").TabStop = True
                    DirectCast(Me.Controls("Rateio"), TextBox).ReadOnly = False
            End Select
        End If

        Return Validado
    End Function
    ''' <summary>
    ''' Blank text passes. Otherwise every comma-separated part must be numeric, and the cleaned
    ''' list is written back. Example: "30,30" with Ocorrencias 3 sums to 60 over 2 parts and
    ''' passes. "50,50" sums to 100 and is rejected. "10,20,30" with Ocorrencias 2 is rejected
    ''' because 3 parts exceed 2. A blank Ocorrencias reads as 0, so any rateio is rejected.
    ''' </summary>
    Private Function PosRateio(ByVal sender As TextBox, ByVal Elem As XElement) As Boolean
        Dim Validado As Boolean = True
        If sender.Text <> "" Then
            sender.Text = sender.Text.TrimStart(" ").TrimEnd(" ")

            Dim Values() = sender.Text.Split(",")
            Dim Val100 As Decimal = 0
            Dim VRateio = ""
            For Ind = 0 To Values.Count - 1
                If IsNumeric(Values(Ind)) Then
                    VRateio &= Values(Ind) & ","
                    Val100 += Val(Values(Ind))
                Else
                    MsgBox("Rateio só permitido números.", vbInformation, "Plano de Pagamento")
                    VRateio = ""
                    Exit For
                End If
            Next
            ' An empty VRateio here means a non-numeric part stopped the loop, so the field fails
            ' without the range checks.
            If VRateio <> "" Then
                sender.Text = VRateio.Substring(0, VRateio.Length - 1)
                VRateio = ""

                If Val(Me.Controls("Ocorrencias").Text) < Values.Length Then
                    MsgBox("Ocorrências incompátivel com qtde de rateio.", vbInformation, "Plano de Pagamento")
                    Validado = False
                ElseIf Val100 >= 100 Then
                    MsgBox("Rateio deve ser menor ou igual 100%.", vbInformation, "Plano de Pagamento")
                    Validado = False
                End If
            Else
                Validado = False
            End If
            Values = Nothing
        End If

        Return Validado
    End Function
    ''' <summary>
    ''' Plano gets focus first. Then every control from Plano's tab index onward that is marked
    ''' notify 9 is cleared. It always returns 1.
    ''' </summary>
    Private Function CancelInput() As Integer
        Dim lErr As Integer = 1
        Me.Controls("Plano").Focus()
        Dim iIndex As Integer = Me.Controls("Plano").TabIndex
        Dim iControls As Integer = Me.Controls.Count - 1
        clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, iIndex, iControls, "notify", "9"))
        Return lErr
    End Function
    ''' <summary>
    ''' Fails without a database connection, and also when no form image is found, which shows as a
    ''' zero width. The form size, close label and caption are taken from the image size before the
    ''' XML controls are built.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim lOk As Boolean = False
        If CheckBDConect() Then
            Dim sWFrmSize As Size = New Size
            Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", sWFrmSize)
            If sWFrmSize.Width = 0 Then
                Return lOk
            End If
            Me.Location = New Point(CInt((mdiRect.Width - sWFrmSize.Width) / 2), CInt((mdiRect.Height - sWFrmSize.Height) / 2))
            lbClose.Location = New Point(sWFrmSize.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Point(2, 2)
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
            Me.Size = sWFrmSize

            lOk = clsCtrls.InitXmlCtrls(Controls, Name, New Size(16, 16), 1)
            If lOk Then
                ' FGrade is styled while DGVGreen uses the form's font. The old font is put back
                ' before fgBrowse is styled.
                Dim grdfont As Font = AGEClass.DGVGreen.Font
                AGEClass.DGVGreen.Font = Me.Font
                Aplicacao.GradeStyle(FGrade, "Green")
                AGEClass.DGVGreen.Font = grdfont
                Aplicacao.GradeStyle(fgBrowse, "Green")

                ' The left joins keep plans whose codes have no TableList entry; their
                ' descriptions come back null. The columns come in the fields' order: Mono's grid
                ' paints by a display order CtrlsDSource's DisplayIndex settings leave stale.
                Dim sSQL As String = "Select PP.Plano,PP.Descricao,PP.Ocorrencias,PP.Qtde,PP.Unidade,PP.ParcelaP,PP.UnidadePP,
                                    PP.DiaSemana,DS.Descricao DDiaSemana,PP.FDS,FD.Descricao DFDS,PP.Skip,SK.Descricao DSkip,
                                    PP.DiasRes,PP.Rateio,PP.DescontoNC,PP.Juros,PP.IDWWW,PP.UserCad,PP.Cadastrado,PP.UserAlt,PP.Atualizado 
                                    From PlanoPagto PP left join TableList DS on DS.Codigo=PP.DiaSemana and DS.Nome='DiaSemana' 
                                    Left Join TableList FD on FD.Codigo=PP.FDS and FD.Nome='vencimentofds'
									Left Join TableList SK on SK.Codigo=PP.Skip and SK.Nome='skip'
                                    Order By Plano"

                dtGrade = RetDataTable(sSQL, Nothing, Nothing, 1, True, False)
                ' Setting the key throws if two rows share a Plano.
                dtGrade.PrimaryKey = New DataColumn() {dtGrade.Columns("Plano")}
                FGrade.DataSource = dtGrade
                clsDGV.CtrlsDSource(FGrade, clsForm.SelectCtrls(Controls, "insert", {"PG.", "PG-", "PGK"}), DataGridViewColumnSortMode.NotSortable)
                ' Captured once, before ResetLastCol changes the width.
                WLastCol = FGrade.Columns("Juros").Width
                ResetLastCol("Juros")
            End If
        End If
        Return lOk
    End Function
    ''' <summary>
    ''' VB converts True to -1, so a visible scrollbar shrinks the column. With WLastCol 120 and a
    ''' 17-pixel bar the width is 103; with the bar hidden it is 120.
    ''' </summary>
    Private Sub ResetLastCol(ByVal SCol As String)
        With FGrade
            Dim S As VScrollBar = .Controls.OfType(Of VScrollBar)().SingleOrDefault
            .Columns(SCol).Width = WLastCol + (S.Width * S.Visible)
        End With
    End Sub
    ''' <summary>
    ''' Checks run in order and stop at the first failure: the active control, the database
    ''' connection, then the first empty required text. A required box that is hidden or disabled
    ''' passes focus to the control named in its focusfound attribute.
    ''' </summary>
    Private Function VDUPDate() As Boolean
        Dim lResult As Boolean = True

        Select Case True
            Case Not clsCtrls.VDActiveCtrl(Me.ActiveControl)
                lResult = False
            Case Not CheckBDConect()
                lResult = False
            Case Else

                Dim xRQ = clsForm.SelectTexts(Me.Controls, "nullvalue", {"0"})

                Dim xTbx As Control = clsCtrls.TextNullValue(xRQ)

                If xTbx IsNot Nothing Then
                    If Not xTbx.Visible Or Not xTbx.Enabled Then
                        Dim xEle As XElement = XElement.Parse(xTbx.Tag)
                        Controls(xEle.@focusfound).Focus()
                    Else
                        xTbx.Focus()
                    End If
                    lResult = False
                End If
        End Select

        Return lResult
    End Function
    Private Sub FGrade_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FGrade.KeyDown
        Select Case e.KeyValue
            ' This is a bitwise And with a Boolean. When Excluir is 1 the value is Keys.Delete And
            ' -1, which is Delete itself; otherwise it is 0, which never matches. The double-click
            ' step loads the current row into the controls, since DeleteForm reads Plano from
            ' them.
            Case Keys.Delete And clsAcesso.Excluir = 1
                FGrade_DoubleClick(FGrade, New EventArgs)
                DeleteForm()
        End Select
    End Sub
    ''' <summary>
    ''' The SET list comes from PG. controls and the WHERE from PGK controls. If no row is updated,
    ''' an INSERT with both groups runs in the same transaction. PosUPDate runs only after a commit,
    ''' and the returned count is 0 when nothing was written.
    ''' </summary>
    Private Function UPDateForm() As Integer
        Dim iReg As Integer = 0
        Dim Qr() As String = {"", ""}
        Dim SqlUpd As String

        Dim xUpdC = clsForm.SelectCtrls(Controls, "insert", {"PG."})
        Dim xUpdW = clsForm.SelectCtrls(Controls, "insert", {"PGK"})

        Qr(0) = clsForm.ControlsUpdate(xUpdC, 1)
        Qr(1) = clsForm.ControlsWhere(xUpdW, 0)

        SqlUpd = "UPDate PlanoPagto Set " & Qr(0) & " where " & Qr(1)

        Using sqlTran As SqlTransaction = sysGlobal.SQLConnect.BeginTransaction
            iReg = moInsertSql(SqlUpd, sqlTran, Nothing)
            If iReg = 0 Then
                xUpdC = clsForm.SelectCtrls(Controls, "insert", {"PG.", "PGK"})
                Qr = clsForm.ControlsInsert(xUpdC, 1)
                SqlUpd = "Insert Into PlanoPagto(" & Qr(0).ToString & ") Values(" & Qr(1).ToString & ")"
                iReg = moInsertSql(SqlUpd, sqlTran, Nothing)
                If iReg > 0 Then
                    sqlTran.Commit()
                    PosUPDate()
                Else
                    sqlTran.Rollback()
                End If
            Else
                sqlTran.Commit()
                PosUPDate()
            End If
            sqlTran.Dispose()
        End Using

        Me.Controls("Plano").Focus()
        Return iReg
    End Function
    Private Sub PosUPDate()
        ' An existing row is overwritten from the controls and its changes accepted. A new row is
        ' built detached and added through its ItemArray.
        Dim dr As DataRow = dtGrade.Rows.Find(Me.Controls("Plano").Text)
        Dim xForm = clsForm.SelectCtrls(Me.Controls, "insert", {"PG"})
        If dr IsNot Nothing Then
            clsForm.OfCtrlsDR(xForm, dr)
            dtGrade.AcceptChanges()
        Else
            Dim rdr As DataRow = dtGrade.NewRow
            clsForm.OfCtrlsDR(xForm, rdr)
            dtGrade.Rows.Add(rdr.ItemArray)
        End If
        ' Sorting the view keeps a newly added plan in code order on the grid. Clearing afterwards
        ' empties every PG-prefixed control.
        dtGrade.DefaultView.Sort = "Plano Asc"
        clsCtrls.ClearCtrls(xForm)
        dr = Nothing
    End Sub

    ''' <summary>
    ''' The active textbox's Leave and Validating handlers are detached first, so closing does not
    ''' run field validation.
    ''' </summary>
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        If TypeOf Me.ActiveControl Is TextBox Then
            RemoveHandler DirectCast(Me.ActiveControl, TextBox).Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler DirectCast(Me.ActiveControl, TextBox).Validating, AddressOf clsCtrls.TextValidating
        End If
        Me.Close()
    End Sub
    Private Sub DeleteForm()
        If dtGrade Is Nothing Then Exit Sub
        If dtGrade.Rows.Count = 0 Then Exit Sub

        If MessageBox.Show("Deseja realmente excluir o Plano?", "Exclusão",
           MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
            Cursor.Current = Cursors.WaitCursor
            Dim IDWW As Decimal = 0
            ' The plan code is quoted with single quotes doubled. Everything below runs only when
            ' XSQLDelete returns 1.
            If XSQLDelete(Me, "PlanoPagto", "Delete", "'" & Me.Controls("Plano").Text.Replace("'", "''") & "'", "'" & Me.Controls("Plano").Text.Replace("'", "''") & "'") = 1 Then
                ' IDWWW is read before the row is deleted. An empty cell leaves IDWW at 0, which
                ' skips the Mercos step.
                If Not FGrade.CurrentRow.Cells("IDWWW").FormattedValue = "" Then IDWW = FGrade.CurrentRow.Cells("IDWWW").FormattedValue
                Dim iRow As Integer = FGrade.CurrentRow.Index
                ' The grid row is mapped to its table row through DataBoundItem, because the
                ' sorted view set by PosUPDate can order rows differently from dtGrade.
                Dim iRowiX As Integer = CType(FGrade.DataSource, DataTable).Rows.IndexOf(
                                        CType(FGrade.Rows(iRow).DataBoundItem, DataRowView).Row)

                dtGrade.Rows(iRowiX).Delete()
                dtGrade.AcceptChanges()
                ResetLastCol("Juros")
                ' Only plans with a positive IDWWW are sent to Mercos, as a body marked excluido.
                ' The Plano box shows a progress text until CancelInput clears it.
                If IDWW > 0 Then
                    Dim MEBody As New Mercos.MEPlanoPagto
                    With MEBody
                        .nome = Me.Controls("Plano").Text
                        .valor_minimo = 0
                        .excluido = True
                    End With
                    Me.Controls("Plano").Text = "Atualizando Mercos..."
                    Dim json As String = JsonConvert.SerializeObject(MEBody)
                    Dim EndPoint = "condicoes_pagamento/" & IDWW.ToString
                    MEDelClasses(EndPoint, json)
                End If
                CancelInput()
            End If
        Else
            Me.ActiveControl.Focus()
        End If
    End Sub
    ''' <summary>
    ''' A known code fills every control from its row. An unknown code clears only the notify 9
    ''' controls between Plano and cmdIns, which keeps the typed code. It always returns True.
    ''' </summary>
    Private Function GetPlano(ByVal sender As TextBox, ByVal Elem As XElement) As Boolean
        Dim Validado As Boolean = True
        Dim dR As DataRow = dtGrade.Rows.Find(sender.Text)

        If dR IsNot Nothing Then
            clsForm.DRCtrls(Me.Controls, dR)
        Else
            clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, sender.TabIndex + 1, cmdIns.TabIndex - 1, "notify", "9"))
        End If

        Return Validado
    End Function
    Private Sub FGrade_DoubleClick(sender As Object, e As EventArgs) Handles FGrade.DoubleClick
        ' Each cell is copied to the control with the same name as its column. Columns without
        ' such a control are skipped.
        For Each cell As DataGridViewCell In FGrade.CurrentRow.Cells
            If Me.Controls(cell.OwningColumn.Name) IsNot Nothing Then Me.Controls(cell.OwningColumn.Name).Text = cell.FormattedValue
        Next
        Me.Controls("Descricao").Focus()
    End Sub

    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus
        Dim grdEle As XElement = XElement.Parse(sender.tag)
        If TypeOf Me.Controls(grdEle.@datafield) Is TextBox Then
            ' Removing before adding leaves exactly one TxtLost subscription, however often the
            ' grid gains focus.
            RemoveHandler DirectCast(Me.Controls(grdEle.@datafield), TextBox).Leave, AddressOf clsCtrls.TxtLost
            AddHandler DirectCast(Me.Controls(grdEle.@datafield), TextBox).Leave, AddressOf clsCtrls.TxtLost
        End If
    End Sub
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' A double-click acts like pressing Enter in the browse grid.
        clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        Me.Location = New Point(CInt((mdiRect.Width - Me.Width) / 2), CInt((mdiRect.Height - Me.Height) / 2))
    End Sub
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub
    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub
    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub
    Private Sub cmdIns_Click(sender As Object, e As EventArgs) Handles cmdIns.Click
        Dim btn As Control = DirectCast(sender, Control)
        Cursor.Position = btn.PointToScreen(New Point(btn.Width / 2, btn.Height + 1))
        ' Nothing is saved unless VDUPDate passes.
        If Not VDUPDate() Then Exit Sub
        UPDateForm()
    End Sub

    ''' <summary>
    ''' Blank text passes. Non-numeric parts are dropped without warning. If the first kept part is
    ''' negative, all minus signs are removed and one is put in front. Example: "-5,-10,x" becomes
    ''' "-5,10", while "5,-10" stays as is. If nothing numeric is left, the field fails.
    ''' </summary>
    Private Function PosDiasRes(ByVal sender As TextBox, ByVal Elem As XElement) As Boolean
        Dim Validado As Boolean = True
        If sender.Text <> "" Then
            sender.Text = sender.Text.TrimStart(" ").TrimEnd(" ")
            Dim Values() = sender.Text.Split(",")
            Dim VDiasRes = ""
            For Each DR In Values
                If IsNumeric(DR) Then VDiasRes &= DR & ","
            Next
            If VDiasRes.StartsWith("-") Then VDiasRes = "-" & VDiasRes.Replace("-", "")
            VDiasRes = VDiasRes.TrimEnd(",")
            If VDiasRes = "" Then
                MessageBox.Show("Informar apenas números separados por vírgula.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Validado = False
            Else
                sender.Text = VDiasRes
            End If
        End If

        Return Validado
    End Function
    Private Function PosDiaSemana(ByVal sender As TextBox, ByVal Elem As XElement) As Boolean
        Dim Validado As Boolean = True

        ' Clears the DiaSemana box whichever field calls this, and always passes.
        Me.Controls("DiaSemana").Text = ""

        Return Validado
    End Function
    ''' <summary>
    ''' When called from a textbox, the browse settings come from the tag of the control named by
    ''' its xmlbrowse attribute. Otherwise the caller holds the settings and the target is the
    ''' control named by getcodigo. Those settings are copied onto a copy of the target's tag before
    ''' BrowseList runs.
    ''' </summary>
    Private Sub BRWList(ByVal sender As Control, ByVal Ele As XElement)
        Dim brwctrl As Control
        If TypeOf sender Is TextBox Then
            Ele = XElement.Parse(Me.Controls(Ele.@xmlbrowse).Tag)
            brwctrl = sender
        Else
            brwctrl = Me.Controls(Ele.@getcodigo)
        End If
        Dim xCmp As XElement = XElement.Parse(brwctrl.Tag)

        xCmp.@xmlbrowse = Ele.@xmlbrowse
        xCmp.@browse = Ele.@browse
        xCmp.@brwcodigo = Ele.@brwcodigo
        xCmp.@brwleft = Ele.@brwleft
        xCmp.@brwtop = Ele.@brwtop

        ' The XML is converted to an XmlNode for DIMDTtoList.
        Dim CEle As Xml.XmlNode = New Xml.XmlDocument().ReadNode(xCmp.CreateReader())

        Try
            Select Case brwctrl.Name.ToLower
                Case "unidade", "unidadepp"
                    ' The unit list is built once and reused for the form's lifetime. It is shown under
                    ' the caller's name, as BrowseList and the pick (DGRowControls) look the column up by it.
                    If clsTempo Is Nothing OrElse clsTempo.Count = 0 Then clsTempo = Aplicacao.DIMDTtoList(Of AGEClass.UNTempo)(CEle)
                    Dim dtUN As New DataTable
                    dtUN.Columns.Add(brwctrl.Name) : dtUN.Columns.Add("Valor")
                    For Each UN In clsTempo
                        dtUN.Rows.Add(UN.Unidade, UN.Valor)
                    Next
                    fgBrowse.DataSource = dtUN
            End Select
            clsCtrls.BrowseList(brwctrl, xCmp, fgBrowse)
        Catch ex As Exception
            ' Any failure while building or showing the browse is reported in a message box
            ' instead of being raised.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
