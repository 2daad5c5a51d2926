' Maintains a hierarchical cost-center table (CDC) through a form whose input controls and a grid
' are driven by tag attributes read through OForm helpers. On load the form checks the user's
' access, reads the code mask into AGEDeclares.EPC.FCDC and fills the grid from the database.
' Picking a row copies its cells into the input controls; saving runs an insert or update inside a
' transaction and then mirrors the saved values into the in-memory DataTable. Deleting checks for
' child codes and references in other tables first. FCDC is shared state that PaintRow, VDCDC and
' VDSucessora all split on dots, so GetParametros must run before InitGrid.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.VisualStyles
Imports AGE.OForm.agev
Public Class CentroCusto
    ''' <summary>
    ''' Holds the validation messages that ShowNoticia sets; ExistNoticia reads them back to block a
    ''' save while any message remains, and CancelInput and FormClosed clear them.
    ''' </summary>
    Dim Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    Private dtDados As New DataTable
    Private dgDados As MeGrid.Grid
    ''' <summary>
    ''' Filled by FormAcessos; its Ler, Gravar and Excluir flags gate opening the form, the GradeIns
    ''' control and deletion.
    ''' </summary>
    Private drAcesso As DataRow
    Private clsAcesso As New AGEClass.Acessocls
    ''' <summary>
    ''' Background colours that PaintRow uses to mark first-level and second-level codes.
    ''' </summary>
    Private CorN1 As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml("#DDDDDD")
    Private CorN2 As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml("#F5F5F5")

    ''' <summary>
    ''' Intercepts F1 to F11 and returns True, so those keys never reach the focused control; Alt+F4
    ''' goes to MeClose so the validation handlers are detached before closing.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case True
            Case keyData >= Keys.F1 And keyData <= Keys.F11 : TeclasAcao(keyData) : Return True
            Case keyData = Keys.F4 + Keys.Alt : MeClose(Controls("MeClose")) : Return True
            Case Else : Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            ' Opens a support search in the browser with the form caption as the term, turning
            ' spaces into plus signs.
            Case Keys.F1 : Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3 : CancelInput()
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim frm As New ETL.Programador
                    frm.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
            Case Else :
        End Select
    End Sub
    ''' <summary>
    ''' Order matters: access is checked first, then GetParametros sets the mask before InitGrid
    ''' paints rows by it. The grid is found by name anywhere in the control tree. GradeIns is
    ''' enabled only when the Gravar flag equals exactly 1.
    ''' </summary>
    Private Sub CentroCusto_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Controls, Me.Name) Then
            Me.Close()
            Exit Sub
        End If
        GetParametros()
        dgDados = Controls.Find("dgdados", True).FirstOrDefault
        AddHandler dgDados.DataError, AddressOf DG_DataError
        Me.Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
        InitGrid()
    End Sub
    ''' <summary>
    ''' Copies a grid row into the input controls whose names match the grid's column names; the set
    ''' comes from the grid's notify attribute. Check controls get the Boolean value and all other
    ''' controls get the formatted cell text. The first control by TabIndex then takes focus.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        Dim Notifys() As String = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim CTRls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, Notifys).OrderBy(Function(X) X.TabIndex)
        For Each CT As Control In CTRls
            If TypeOf CT Is Galdenix.Check Then
                DirectCast(CT, Galdenix.Check).Checked = CBool(dgr.Cells(CT.Name).Value)
            Else
                CT.Text = CStr(dgr.Cells(CT.Name).FormattedValue)
            End If
        Next
        CTRls.First.Focus()
    End Sub
    ''' <summary>
    ''' Select Case True stops at the first true case, so the confirmation box appears only when the
    ''' user has delete permission and the connection check passes.
    ''' </summary>
    Private Sub RemoveRow(dgr As DataGridViewRow)
        Select Case True
            Case clsAcesso.Excluir = 0 : Exit Sub
            Case Not DBSQL.Funcs.CheckConnect() : Exit Sub
            Case MessageBox.Show("Confirma exclusão do Centro de Custo?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.None) = Windows.Forms.DialogResult.No : Exit Sub
        End Select
        ' Loads the row into the controls first, because VDSucessora reads the CDC text and the
        ' delete parameter reads CDCNr from the controls, not from the row.
        DG_DblClick(dgr)
        If Not VDSucessora(Controls("CDC"), dgr) Then Exit Sub
        Dim SQLStr As String = "Delete From CDC Where CDCNr=@CDCNr"
        Dim SQLParms As New List(Of SqlClient.SqlParameter)
        SQLParms.Add(New SqlClient.SqlParameter("@CDCNr", CDec(Controls("CDCNr").Text)))
        Dim UserValid As New ArrayList
        ' Each query returns a message naming the first record in another table that still uses
        ' this cost center; the list goes to DeleteRow together with the delete statement.
        UserValid.Add("Select Top 1 Concat('Operação Bancária ',OPBancariaNr,', contém este centro de custo') ret From BancoMV Where CDCNr=@CDCNr")
        UserValid.Add("Select Top 1 Concat('Cliente ',ColaboradorNr,', possuí este centro de custo em seu cadastro') ret From Cliente Where CDCNr=@CDCNr")
        UserValid.Add("Select Top 1 Concat('Fornecedor ',ColaboradorNr,', possuí este centro de custo em seu cadastro') ret From Fornecedor Where CDCNr=@CDCNr")
        UserValid.Add("Select Top 1 Concat('Pagar nº ',PagarNr,', contém este centro de custo') ret From Pagar Where CDCNr=@CDCNr")
        UserValid.Add("Select Top 1 Concat('Receber nº ',ReceberNr,', contém este centro de custo') ret From Receber Where CDCNr=@CDCNr")
        UserValid.Add("Select Top 1 Concat('Pedido de Compra ',PedidoNr,', contém este centro de custo') ret From PedidoCompra Where CDCNr=@CDCNr")
        UserValid.Add("Select Top 1 Concat('Pedido de Venda ',PedidoNr,', contém este centro de custo') ret From PedidoVenda Where CDCNr=@CDCNr")
        UserValid.Add("Select Top 1 Concat('Projeto ',Projeto,', contém este centro de custo') ret From Projeto Where CDCNr=@CDCNr")

        Dim RetVal As (String, String) = ("", "")
        RetVal = DBSQL.Funcs.DeleteRow(UserValid, SQLStr, SQLParms)

        ' Both parts empty means success: the row is dropped from the DataTable, so the grid
        ' refreshes without a new query. A non-empty second part is logged. The first part, when
        ' present, is shown to the user.
        Select Case True
            Case (RetVal.Item1 & RetVal.Item2) = ""
                Dim DRDel As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
                dtDados.Rows.Remove(DRDel)
                ResizeCols()
                CancelInput()
            Case RetVal.Item2 <> "" : DGCodes.AGESaveLog("CentroCusto - RemoveRow", RetVal.Item2, "")
            Case Else :
        End Select
        If RetVal.Item1 <> "" Then
            MessageBox.Show(RetVal.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            ActiveControl.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Cancels the grid's data errors so its default error dialog is not shown.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Detaches the validation handlers from the active text box before LoadMoment resets the
    ''' controls, so the reset does not set off validation, then attaches them again. Focus then
    ''' moves to the last visible, enabled tab-stop text box.
    ''' </summary>
    Private Sub CancelInput()
        Dim CTC = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If CTC IsNot Nothing Then RestoreTextValidating(CTC)
        Me.Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
    End Sub

    ''' <summary>
    ''' Returns the active control only when it is a plain TextBox, after removing its validation
    ''' handlers; callers that need validation back pass the result to RestoreTextValidating.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Return Nothing
        Dim TC As Type = Me.ActiveControl.GetType
        Select Case True
            Case TC Is GetType(TextBox) : RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating : RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated : Return Me.ActiveControl
            Case Else : Return Nothing
        End Select
    End Function

    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub

    ''' <summary>
    ''' Fills drAcesso and clsAcesso for this application, form name and user; the form may open
    ''' only when a row is found and the read flag is above zero.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim QSQL As New Global.AGE.QSQL.UserApl
        drAcesso = QSQL.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    ''' <summary>
    ''' Builds the insert from the controls picked by the ".tb+" and "u-" tags, with one parameter
    ''' per control named after it. The batch looks up an existing row with the same CDC text. If
    ''' none exists it inserts and selects SCOPE_IDENTITY; otherwise it selects a string such as "nº
    ''' 12". IsNumeric tells the two results apart.
    ''' </summary>
    Private Function InsertForm(Trans As SqlClient.SqlTransaction) As (Integer, String, String)
        Dim ret As (Integer, String, String) = (0, "", "")
        Dim CTRLS = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u-"})
        Dim SQLParms As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(CTRLS, SQLParms, False)
        Dim SQLst As String = "Insert Into CDC("
        Dim SQLvl As String = ") Values("
        For Each CT In CTRLS
            SQLst += OForm.XETag.AliasIns(CT) & ","
            SQLvl += "@" & CT.Name & ","
        Next
        SQLst = SQLst.TrimEnd(",") & SQLvl.TrimEnd(",") & ")"
        Dim sqlverif = "Declare @ret as Decimal;" & vbCr
        sqlverif += "Select @ret=CDCNr From CDC Where CDC=@CDC " & vbCr
        sqlverif += "if @ret Is null begin " & vbCr & SQLst & vbCr
        sqlverif += "  SELECT SCOPE_IDENTITY() ret end " & vbCr
        sqlverif += " else Select Concat('nº ',@ret) ret "
        Try
            Using cmd As New SqlClient.SqlCommand
                cmd.CommandText = sqlverif
                cmd.Connection = ETL.[Global].SQLConnect
                cmd.Transaction = Trans
                With cmd
                    .Parameters.AddRange(SQLParms.ToArray)
                    Dim val As Object = .ExecuteScalar

                    Select Case True
                        ' Writes the new key into CDCNr so PopGrid can find or add the row by
                        ' primary key after the commit.
                        Case IsNumeric(val) : ret.Item1 = CInt(val) : Controls("CDCNr").Text = ret.Item1
                        Case Else : ret.Item2 = "Centro de Custo já cadastrado com o " & val.ToString()
                    End Select
                End With
            End Using
        Catch ex As Exception
            ' Item1 stays 0 on failure, which makes InsertGrid roll back; Item3 carries the
            ' exception text that InsertGrid writes to the log.
            ret.Item1 = 0
            ret.Item2 = "Não foi possível inserir Centro de Custo."
            ret.Item3 = ex.Message
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Key controls (".tb-") form the WHERE clause and the ".tb+"/"u+" controls form the SET list.
    ''' The duplicate check skips the row's own CDCNr, so saving without changing the code is not
    ''' reported as a duplicate.
    ''' </summary>
    Private Function EditForm(Trans As SqlClient.SqlTransaction) As (Integer, String, String)
        Dim ret As (Integer, String, String) = (0, "", "")
        Dim WWhr = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-"})
        Dim CTRLS = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u+"})
        Dim SQLParms As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(WWhr, SQLParms, False)
        DBSQL.Funcs.CtrlsParameters(CTRLS, SQLParms, False)
        Dim SQLst As String = "UPDate CDC Set "
        Dim SQLwr As String = " Where "
        For Each CT In CTRLS
            SQLst += OForm.XETag.AliasIns(CT) & "=@" & CT.Name & ","
        Next
        For Each CT In WWhr
            SQLwr += OForm.XETag.AliasIns(CT) & "=@" & CT.Name & " And "
        Next
        SQLst = SQLst.TrimEnd(",")
        ' Removes the trailing " And " left by the loop; with one key control, " Where
        ' CDCNr=@CDCNr And " becomes " Where CDCNr=@CDCNr".
        SQLwr = SQLwr.Substring(0, SQLwr.Length - " And ".Length)
        Dim sqlverif = "Declare @ret as Decimal;" & vbCr
        sqlverif += "Select @ret=CDCNr From CDC Where CDC=@CDC And Not CDCNr=@CDCNr " & vbCr
        sqlverif += "if @ret Is null begin " & vbCr & SQLst & SQLwr & vbCr
        ' @@ROWCOUNT is returned as the result. When it is 0, Item1 stays 0 with no message, so
        ' InsertGrid rolls back quietly.
        sqlverif += "  SELECT @@ROWCOUNT ret end " & vbCr
        sqlverif += " else Select Concat('nº ',@ret) ret "
        Try
            Using cmd As New SqlClient.SqlCommand
                cmd.CommandText = sqlverif
                cmd.Connection = ETL.[Global].SQLConnect
                cmd.Transaction = Trans
                With cmd
                    .Parameters.AddRange(SQLParms.ToArray)
                    Dim val As Object = .ExecuteScalar
                    Select Case True
                        Case IsNumeric(val) : ret.Item1 = CInt(val)
                        Case Else : ret.Item2 = "Centro de Custo já cadastrado com o " & val.ToString()
                    End Select
                End With
            End Using
        Catch ex As Exception
            ret.Item1 = 0
            ret.Item2 = "Não foi possível editar Centro de Custo."
            ret.Item3 = ex.Message
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Mirrors the saved controls into dtDados through its primary key: it updates the existing row
    ''' or adds a new one. Empty text is stored as DBNull and check controls as Boolean. It then
    ''' finds the grid row that is bound to that DataRow, by reference, so it can repaint that row.
    ''' </summary>
    Private Sub PopGrid()
        Dim CTRLS = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        Dim DRP As DataRow = dtDados.Rows.Find(New Object() {CDec(Me.Controls("CDCNr").Text)})
        Dim rowindex As Integer
        Dim DRCOD As DataRow
        If DRP Is Nothing Then
            DRCOD = dtDados.NewRow
            For Each CT As Control In CTRLS
                If TypeOf CT Is Galdenix.Check Then
                    DRCOD(CT.Name) = DirectCast(CT, Galdenix.Check).Checked
                Else
                    If CT.Text <> "" Then
                        DRCOD(CT.Name) = OForm.XETag.DbValue(CT)
                    Else
                        DRCOD(CT.Name) = DBNull.Value
                    End If
                End If
            Next
            dtDados.Rows.Add(DRCOD)
            rowindex = dgDados.Rows.Cast(Of DataGridViewRow).First(Function(r) TypeOf r.DataBoundItem Is DataRowView AndAlso CType(r.DataBoundItem, DataRowView).Row Is DRCOD).Index
        Else
            For Each CT As Control In CTRLS
                If TypeOf CT Is Galdenix.Check Then
                    DRP(CT.Name) = DirectCast(CT, Galdenix.Check).Checked
                Else
                    If CT.Text <> "" Then
                        DRP(CT.Name) = OForm.XETag.DbValue(CT)
                    Else
                        DRP(CT.Name) = DBNull.Value
                    End If
                End If
            Next
            rowindex = dgDados.Rows.Cast(Of DataGridViewRow).First(Function(r) TypeOf r.DataBoundItem Is DataRowView AndAlso CType(r.DataBoundItem, DataRowView).Row Is DRP).Index
        End If
        PaintRow(rowindex)
        ResizeCols()
    End Sub
    ''' <summary>
    ''' Colours rows by code depth against the mask. With FCDC "#.##.###", "1" gets CorN1, "1.02"
    ''' gets CorN2 and "1.02.003" is left unchanged. A single-level mask such as "#" colours
    ''' nothing.
    ''' </summary>
    Private Sub PaintRow(row As Integer)
        Dim dgr As DataGridViewRow = dgDados.Rows(row)
        Dim cdc As String() = dgr.Cells("CDC").FormattedValue.ToString.Split(".")
        Dim fcdc() As String = AGEDeclares.EPC.FCDC.Split(".")
        Select Case True
            Case fcdc.Length = 1
            Case cdc.Length = 1 : dgr.DefaultCellStyle.BackColor = CorN1
            Case cdc.Length = 2 And fcdc.Length > 2 : dgr.DefaultCellStyle.BackColor = CorN2
            Case Else :
        End Select
    End Sub
    ''' <summary>
    ''' Puts the current user number into the defaultvalue attribute of the user fields and stamps
    ''' both date fields with the current time, to the millisecond, before the values are read for
    ''' the SQL.
    ''' </summary>
    Private Sub SetUSer()
        For Each UC As String In {"UserCad", "UserAlt"}
            OForm.XETag.SetAttribute(Me.Controls(UC), "defaultvalue", ETL.[Global].keyUserNr.ToString)
        Next
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' Saves the form. It validates first, then runs an insert when CDCNr is empty and an edit
    ''' otherwise, in one transaction. It commits only when Item1 is positive. A commit or rollback
    ''' exception sets Item1 to 0, so the grid is not updated.
    ''' </summary>
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Dim ret As (Integer, String, String) = (0, "", "")
        SetUSer()
        Select Case True
            Case VDDataEntry() = False : Return False
            Case Else :
        End Select
        Using trans As SqlClient.SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction()
            If Controls("CDCNr").Text = "" Then
                ret = InsertForm(trans)
            Else
                ret = EditForm(trans)
            End If
            Try
                If ret.Item1 > 0 Then
                    trans.Commit()
                Else
                    trans.Rollback()
                End If
            Catch ex As Exception
                ret.Item1 = 0 : ret.Item2 = "Erro - Conexão Banco de Dados." : ret.Item3 = ex.Message : trans.Dispose()
            End Try
        End Using
        ' Item2 is the user-facing message and Item3 the technical detail; the log entry is
        ' written only when an exception filled Item3.
        If ret.Item2 <> "" Then MessageBox.Show(ret.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        If ret.Item3 <> "" Then DGCodes.AGESaveLog(Me.Name & "-InsertGrid", ret.Item2, ret.Item3)
        If ret.Item1 > 0 Then
            PopGrid()
            CancelInput()
        End If
        System.Windows.Forms.Cursor.Current = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' When the active control is a text box, runs its validation. On failure the text is reset to
    ''' the value kept in its tag attribute. Any other active control, or none, counts as valid.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim ret As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing :
            Case Me.ActiveControl.GetType Is GetType(TextBox)
                ret = OForm.Funcs.VDActiveControl(Me.ActiveControl)
                If ret Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else :
        End Select
        Return ret
    End Function
    ''' <summary>
    ''' Checks run in order and the first failing one stops the rest: connection, active control,
    ''' empty required fields, then outstanding error messages. Only when all pass does the result
    ''' become True.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim ret As Boolean = False
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect() :
            Case Not VDActiveControl() :
            Case ExistNullValue() :
            Case ExistNoticia() :
            Case Else : ret = True
        End Select
        Return ret
    End Function
    ''' <summary>
    ''' Looks among TextBox and Label controls for the first one that still has an error message. It
    ''' shows that message with the control's caption and focuses it when it is a text box.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim nul As Control = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault

        Select Case True
            Case nul IsNot Nothing And showmsg : MessageBox.Show(Noticia.GetError(nul), OForm.XETag.Caption(nul), MessageBoxButtons.OK, MessageBoxIcon.Information) : If TypeOf nul Is TextBox Then FocusControl(nul)
            Case Else :
        End Select
        Return nul IsNot Nothing
    End Function
    ''' <summary>
    ''' The control's error attribute is read and ",3,2" is appended as defaults. An empty attribute
    ''' becomes "3,2", giving alignment 3 (MiddleRight) and padding 2; an attribute of "1,0" becomes
    ''' "1,0,3,2" and uses 1 and 0.
    ''' </summary>
    Private Sub ShowNoticia(sender As Object, msg As Object)
        Dim sError As String = OForm.XETag.Attribute(CType(sender, Control), "error") & ",3,2"
        Dim itens As String() = sError.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(itens(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(itens(1)))
        Noticia.SetError(sender, CStr(msg))
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    ''' <summary>
    ''' Finds the first empty text box picked by its nullvalue attribute, asks for a value under
    ''' that control's caption and moves focus to it.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim ret As Boolean = False
        Dim nul As TextBox = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "nullvalue", True, {"0"}).Where(Function(X) X.Text = "").FirstOrDefault
        ret = nul IsNot Nothing
        If ret Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(nul), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(nul)
        End If
        Return ret
    End Function
    ''' <summary>
    ''' A text box needs to be visible, enabled and not read-only to take focus; other controls need
    ''' only to be visible and enabled. Otherwise focus goes to the sibling named in the focusfound
    ''' attribute, if that sibling is visible and enabled.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Dim c2t As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            Case c2t And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).ReadOnly : sender.Focus()
            Case Not c2t And sender.Visible And sender.Enabled : sender.Focus()
            Case Else :
                Dim fcn As String = OForm.XETag.Attribute(sender, "focusfound")
                If fcn <> "" Then
                    Dim ctx As Control = sender.Parent.Controls.Item(fcn)
                    If ctx.Visible And ctx.Enabled Then ctx.Focus()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Builds the SELECT from the controls listed in the grid's notify attribute, ordered by
    ''' TabIndex. It reads from the table named in the grid's insert attribute, ordered by the
    ''' control tagged ".order.". Check columns are cast to BIT so they load as Boolean.
    ''' </summary>
    Private Sub InitGrid()
        dtDados.Rows.Clear()
        Dim Notifys() As String = OForm.XETag.Attribute(dgDados, "notify").Split(",")
        Dim CTRLS = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, Notifys).OrderBy(Function(X) X.TabIndex)
        Dim KeyOrder = CTRLS.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
        Dim coKey = CTRLS.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault
        Dim SQLstr As String = "Select "
        For Each CT As Control In CTRLS
            If TypeOf CT Is Galdenix.Check Then
                SQLstr += "Cast(" & CT.Name & " As BIT) " & CT.Name & ","
            Else
                SQLstr += CT.Name & ","
            End If
        Next
        SQLstr = SQLstr.TrimEnd(",", vbNullChar) & " From " & OForm.XETag.Attribute(dgDados, "insert") & " Order By " & KeyOrder.Name
        Using da As New SqlClient.SqlDataAdapter(SQLstr, ETL.[Global].SQLConnect)
            da.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = KeyOrder.Name

        ' The key control tagged ".key." becomes the primary key, which PopGrid's Rows.Find
        ' depends on.
        dtDados.PrimaryKey = New DataColumn() {dtDados.Columns(coKey.Name)}
        dgDados.DataSource = dtDados
        ' Cells cannot be edited in place; changes go only through the input controls and PopGrid.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each CT As Control In CTRLS
            dgDados.Columns(CT.Name).Visible = CT.Visible
            dgDados.Columns(CT.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(CT, "format")
            dgDados.Columns(CT.Name).DefaultCellStyle.Alignment = CInt(OForm.XETag.Attribute(CT, "cola"))
            ' Column width is the matching control's width plus the number in its colw attribute,
            ' so grid columns line up with the input fields.
            dgDados.Columns(CT.Name).Width = CT.Width + Val(OForm.XETag.Attribute(CT, "colw"))
        Next
        For Each dr As DataGridViewRow In dgDados.Rows
            PaintRow(dr.Index)
        Next
        Dim LastCol As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        LastCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        ResizeCols()
    End Sub

    ''' <summary>
    ''' Sets the left padding of the Suspenso control from the visibility of the grid's vertical
    ''' scroll bar.
    ''' </summary>
    Private Sub ResizeCols()
        Dim sb2 As VScrollBar = dgDados.Controls.OfType(Of VScrollBar).SingleOrDefault
        Dim Paddings As Padding = New Padding
        Paddings = Controls("Suspenso").Padding
        If sb2.Visible Then
            Paddings.Left = 1
        Else
            Paddings.Left = sb2.Width
        End If
        Controls("Suspenso").Padding = Paddings
    End Sub
    ''' <summary>
    ''' Detaches the active text box's validation handlers, ignoring any error, so closing does not
    ''' run validation on the field that has focus.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        Me.Close()
        Return True
    End Function
    Private Sub CentroCusto_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Publishes this form's window handle in the MDI parent's DDE control and sets the menu
        ' buttons for this form.
        AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    ''' <summary>
    ''' Clears the form's query state, error messages, image and access object, resets the menu
    ''' buttons, then disposes and runs the shared exit routine.
    ''' </summary>
    Private Sub CentroCusto_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' Reads the code mask from a personal setting and caps the CDC text box at the mask's length.
    ''' Without a connection the mask falls back to "#", so only one-character codes are possible.
    ''' </summary>
    Private Sub GetParametros()
        If AUTIOSQL.CheckBDConect() Then
            AGEDeclares.EPC.FCDC = AUTIOSQL.GETPersonal(2000, 1, 0, "")
            CType(Me.Controls("CDC"), TextBox).MaxLength = AGEDeclares.EPC.FCDC.Length
        Else
            AGEDeclares.EPC.FCDC = "#"
            CType(Me.Controls("CDC"), TextBox).MaxLength = 1
        End If
    End Sub

    ''' <summary>
    ''' Builds a regex with one digit group per entered level, taken from the mask. For mask
    ''' "##.##.###" and input "01.02", CP becomes "^\d{2}\.\d{2}$" and EFv "##.##". Levels beyond
    ''' the mask are ignored.
    ''' </summary>
    Private Function VDCDC(sender As TextBox) As Boolean
        Dim ret As Boolean = True
        Noticia.SetError(sender, "")


        Dim CDCF() As String = sender.Text.Split("."), EF() As String = AGEDeclares.EPC.FCDC.Split(".")
        Dim CP As String = "^", EFv As String = "", CDCv As Integer = 0
        For Each c As String In CDCF
            If CDCv >= EF.Length Then Exit For
            CP += "\d{" & EF(CDCv).Length & "}\."
            EFv += EF(CDCv) & "."
            CDCv += 1
        Next
        ' TrimEnd removes the last "\." so that no dangling separator is required at the end.
        CP = CP.TrimEnd(".", "\") & "$"
        EFv = EFv.TrimEnd(".")

        Select Case True
            ' With an empty grid only a first-level code is valid: its first part must be numeric
            ' and as long as the first mask group.
            Case dgDados.Rows.Count = 0
                ret = CDCF(0).Length = EF(0).Length And IsNumeric(CDCF(0))
                If Not ret Then
                    ShowNoticia(sender, "Primeiro CDC deve ter " & EF(0).Length & ", digito(s)" & vbCr & "E ser somente números.")
                End If
            Case Else :
                Dim RT As Regex = New Regex(CP)
                ret = RT.IsMatch(sender.Text)
                Select Case True
                    Case ret = False : ShowNoticia(sender, "Centro de Custo " & sender.Text & ", não esta no formato correto." & vbCr & "Formato " & EFv & ", onde # deve ser um número de 0 a 9.")
                    ' For a code below the top level, the parent code must already be in the grid.
                    ' For "01.02.003" the parent searched for is "01.02".
                    Case CDCF.Length > 1
                        Dim AUF As String = ""
                        For EFf As Integer = 0 To CDCF.Length - 2
                            AUF += CDCF(EFf) & "."
                        Next
                        AUF = AUF.TrimEnd(".")
                        Dim fdr = dgDados.Rows.Cast(Of Object).Select(Function(dgr) CType(dgr, DataGridViewRow)).Where(Function(dgr)
                                                                                                                           Return dgr.Cells("CDC").FormattedValue = AUF
                                                                                                                       End Function).FirstOrDefault

                        ret = fdr IsNot Nothing
                        If Not ret Then
                            ShowNoticia(sender, "Centro de Custo " & sender.Text & ", não possuí Conta Antecessora.")
                        End If
                    Case Else :
                End Select
        End Select
        ' A valid code clears every control with a higher TabIndex, so values from an earlier
        ' record are not saved with the new code.
        If ret = True Then ClearAfter(sender)
        Return ret
    End Function
    ''' <summary>
    ''' Blocks deleting a code that has children. A code as long as the whole mask is a leaf, and
    ''' the last row has no following row. Otherwise only the next grid row is checked, which relies
    ''' on the sort order: deleting "01" when the next row is "01.01" is refused.
    ''' </summary>
    Private Function VDSucessora(sender As TextBox, dgr As DataGridViewRow) As Boolean
        Dim ret As Boolean = True
        Select Case True
            Case sender.Text.Length = AGEDeclares.EPC.FCDC.Length
            Case dgr.Index = dgDados.Rows.Count - 1
            Case dgr.Index < dgDados.Rows.Count - 1
                ret = Not dgDados.Rows(dgr.Index + 1).Cells("CDC").FormattedValue.ToString.Contains(sender.Text)
        End Select
        If Not ret Then MessageBox.Show("CDC possuí Conta(s) sucessora.", Me.Text & " - Exlusão bloqueada", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return ret
    End Function
    ''' <summary>
    ''' Clears every input control and then the sender's error message.
    ''' </summary>
    Private Function ClearCDC(sender As Control) As Boolean
        OForm.Controls.ClearControls(Me.Controls.OfType(Of Control))
        ClearNoticia(sender)
        Return True
    End Function
    ''' <summary>
    ''' Clears only the controls after the sender in tab order, for example all fields after the CDC
    ''' box once it passes validation.
    ''' </summary>
    Private Function ClearAfter(sender As Control) As Boolean
        Dim LeavTI As Integer = sender.TabIndex
        Dim CTSs As List(Of Control) = Me.Controls.OfType(Of Control).Where(Function(T) T.TabIndex > LeavTI).ToList
        OForm.Controls.ClearControls(CTSs)
        Return True
    End Function
End Class
