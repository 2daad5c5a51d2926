' Keeps the UFS table rows of one country (Pais): after an access check on load, PosPais fills a
' bound grid for that country, a double-click copies a grid row into the entry controls, and
' InsertGrid saves through an update-or-insert inside a transaction, then mirrors the values into
' the grid. Which controls join each query, grid copy or clear is chosen by markers in their XML
' Tag attributes (such as ".tb+", ".tb-", "u+" and ".uf.") through OForm helpers, so control names
' double as SQL parameter names and grid column names. Validation messages live in the one
' ErrorProvider field that the check methods share. The focused TextBox has its validating
' handlers detached before clearing or closing, so those steps do not fire its validation.
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports MeGrid
Imports Galdenix
Imports System.Xml.Linq
Imports AGEClass
Public Class UFS
    ''' <summary>
    ''' Shared error holder: ShowNoticia sets messages, ExistNoticia looks for any still set, and
    ''' CancelInput and FormClosed clear it.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    Private dtDados As New System.Data.DataTable
    Private dgDados As MeGrid.Grid
    Private drAcesso As DataRow
    ''' <summary>
    ''' Filled by FormAcessos; its Ler, Gravar and Excluir values gate opening, saving and deleting.
    ''' </summary>
    Private clsAcesso As New AGEClass.Acessocls

    ''' <summary>
    ''' Alt+F4 is 0x40073, which is above F11 (0x7A), so it skips the first case and reaches the
    ''' close case. Any F1–F11 key is consumed here even when TeclasAcao has no case for it.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(Controls("MeClose"))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens the help search with the form caption as the term, with spaces turned into
                ' '+'.
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                ' Only runs when a debugger is attached, and passes the form name twice to the DDE
                ' control.
                If Debugger.IsAttached Then
                    Dim frmProg As New ETL.Programador
                    frmProg.Controls("DDE").Text = Name & "," & Name & ","
                End If
        End Select
    End Sub
    Private Sub UFS_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Must run first: it fills clsAcesso, which the Gravar check below and RemoveRow read.
        If Not Me.FormAcessos Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Controls, Name) Then
            Close()
            Exit Sub
        End If
        ' The grid is searched in nested containers as well, so it may sit inside a panel.
        dgDados = Controls.Find("dgdados", True).FirstOrDefault
        AddHandler dgDados.DataError, AddressOf DG_DataError

        ' Only a Gravar value of exactly 1 enables the insert button.
        Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
    End Sub
    ''' <summary>
    ''' Copies a grid row into the controls listed in the grid's "notify" attribute, matching each
    ''' control to the cell of the same name, so every such control needs a grid column with its
    ''' name. Check controls take the raw cell value, and the others take the formatted text. Focus
    ''' goes to the control with the lowest TabIndex.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        Dim notify = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim tbs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, notify).OrderBy(Function(X) X.TabIndex)
        For Each tb In tbs
            If TypeOf tb Is Check Then
                DirectCast(tb, Check).Checked = dgr.Cells(tb.Name).Value
                Continue For
            End If
            tb.Text = dgr.Cells(tb.Name).FormattedValue
        Next
        tbs.First.Focus()
    End Sub
    ''' <summary>
    ''' The browse is driven by the style XML in the GridStyle control's Tag. The result is read
    ''' afterwards from the sender's Tag, so True only when its Browse element has choice="true".
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim stStyle = New XElement(XElement.Parse(CType(Controls("GridStyle"), Control).Tag))
        Dim Browse As New ETL.ETLBrowse
        Browse.ShowInTaskbar = False
        Browse.ShowBrowse(sender, stStyle, Nothing)
        Browse.Dispose()
        Dim xele = New XElement(XElement.Parse(sender.Tag.ToString))
        Return xele.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Reloads the grid for the country now in the Pais control.
    ''' </summary>
    Private Function PosPais(sender As Control) As Boolean
        CleardtDados()
        InitGrid()
        Return True
    End Function
    Private Sub RemoveRow(dgr As DataGridViewRow)
        Dim datarow As DataRow
        ' Guards are tried in order: no delete permission, no connection, then the user declines;
        ' any of them stops the delete silently.
        Select Case True
            Case clsAcesso.Excluir = 0
                Exit Sub
            Case Not DBSQL.Funcs.CheckConnect
                Exit Sub
            Case MessageBox.Show("Confirma exclusão da UF?", Text,
                                  MessageBoxButtons.YesNo) = DialogResult.No
                Exit Sub
        End Select
        ' Loads the row into the controls so the UF parameter below comes from the chosen row.
        ' Pais is not a grid column, so it stays as typed in the Pais control.
        DG_DblClick(dgr)
        Dim deleteCmdText = "Delete From UFS Where Pais=@Pais and UF=@UF"
        Dim sqlParam As List(Of SqlParameter) = New List(Of SqlParameter)()
        sqlParam.Add(New SqlParameter("@Pais", Controls("Pais").Text))
        sqlParam.Add(New SqlParameter("@UF", Controls("UF").Text))
        Dim checkDelete As New ArrayList
        ' Check query for DeleteRow: a Municipio row with this Pais and UF yields a message naming
        ' it.
        checkDelete.Add("Select Top 1 Concat('Município ',Municipio,', contém esta UF') ret From Municipio Where Pais=@Pais and UF=@UF")

        Dim resultado = New ValueTuple(Of String, String)("", "")
        resultado = DBSQL.Funcs.DeleteRow(checkDelete, deleteCmdText, sqlParam)
        ' Both parts empty counts as success: only then is the row dropped from the local table
        ' and the ".uf." relation controls cleared. Item2 alone is logged, and Item1 is shown to
        ' the user.
        If resultado.Item1 & resultado.Item2 = "" Then
            datarow = (CType(dgr.DataBoundItem, DataRowView)).Row
            dtDados.Rows.Remove(datarow)
            Dim TBs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False,
                                                 ".uf.")
            OForm.Controls.ClearControls(TBs)
        ElseIf resultado.Item2 <> "" Then
            AGESaveLog("UF - RemoveRow", resultado.Item2, "")
        End If
        If resultado.Item1 <> "" Then
            MessageBox.Show(resultado.Item1, Text, MessageBoxButtons.OK)
            ActiveControl.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Handles the grid's cell data errors here, so a value that does not fit its column does not
    ''' bring up the grid's own error dialog.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Turns off the grid's EnterLeave before emptying the bound table.
    ''' </summary>
    Private Sub CleardtDados()
        dgDados.EnterLeave = False
        dtDados.Rows.Clear()
    End Sub
    Private Function EPPais(sender As TextBox) As Boolean
        CleardtDados()
        OForm.ext.LoadMoment(Me, True)
        Return True
    End Function
    ''' <summary>
    ''' Runs on F3. The focused TextBox loses its validating handlers before the reset, so clearing
    ''' does not validate it, and they are added back afterwards. Focus then goes to the last
    ''' visible, enabled tab-stop TextBox.
    ''' </summary>
    Private Sub CancelInput()
        Dim ctrlDequeue = CheckExitForm()

        Noticia.Clear()
        CleardtDados()
        OForm.ext.LoadMoment(Me, True)

        If Not ctrlDequeue Is Nothing Then
            RestoreTextValidating(ctrlDequeue)
        End If
        Controls.OfType(Of TextBox)().Where(Function(c) c.Visible And c.Enabled And c.TabStop).LastOrDefault.Focus()
    End Sub
    ''' <summary>
    ''' Matches only the exact TextBox type, not subclasses. It returns the control so the caller
    ''' can restore the handlers.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing
        Dim tpc = ActiveControl.GetType
        Select Case tpc
            Case GetType(TextBox)
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return ActiveControl
        End Select
        Return Nothing
    End Function
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    Private Function FormAcessos() As Boolean
        Dim qsUser As New AGE.QSQL.UserApl
        drAcesso = qsUser.GetAcesso(APLcls.APLNr, Name, EPC.UserNr, clsAcesso)
        ' Access needs both a returned row and a Ler value above zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    Private Function InsertForm(Trans As SqlTransaction) As ValueTuple(Of Integer, String, String)
        Dim resultado = New ValueTuple(Of Integer, String, String)(0, "", "")
        Dim tbs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False,
                                             ".tb+")
        Dim ups = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False,
                                             "u-")
        Dim ffs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False,
                                             "u+")
        Dim sqlParam As List(Of SqlParameter) = New List(Of SqlParameter)()
        DBSQL.Funcs.CtrlsParameters(tbs.Concat(ups).Concat(ffs), sqlParam, False)
        sqlParam.Add(New SqlParameter("@Pais", Controls("Pais").Text))
        sqlParam.Add(New SqlParameter("@UF", Controls("UF").Text))

        Dim qryInsert = "Insert Into UFS(Pais,UF,"
        Dim qryValue = ") Values(@Pais,@UF,"

        For Each tb In tbs
            ' AliasIns gives the column name, while the parameter keeps the control name, so the
            ' two can differ.
            qryInsert &= OForm.XETag.AliasIns(tb) & ","
            qryValue &= "@" & tb.Name & ","
        Next
        qryInsert = qryInsert.TrimEnd(",") & qryValue.TrimEnd(",") & ")"

        Dim qryIns = "UPDate UFS Set "
        Dim qryUp = " Where Pais=@Pais and UF=@UF"

        For Each tb In tbs
            qryIns &= OForm.XETag.AliasIns(tb) & "=@" & tb.Name & ","
        Next
        qryIns = qryIns.TrimEnd(",") & qryUp

        Dim qryExe = $"if Exists(Select 1 From UFS Where Pais=@Pais and UF=@UF) {qryIns} else {qryInsert}"
        Try
            Using cmd As New SqlCommand() With {
                    .CommandText = qryExe,
                    .Connection = ETL.GLOBAL.SQLConnect,
                    .Transaction = Trans
                    }
                cmd.Parameters.AddRange(sqlParam.ToArray())
                resultado.Item1 = cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' False converts to 0 in this Integer field, so the caller sees a failure.
            resultado.Item1 = False
            resultado.Item2 = "Não foi possível Gravar UF."
            resultado.Item3 = ex.Message
        End Try
        Return resultado
    End Function
    Private Function EditForm(Trans As SqlTransaction) As ValueTuple(Of Integer, String, String)
        Dim resultado = New ValueTuple(Of Integer, String, String)(0, "", "")
        Dim tbs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False,
                                             ".tb-")
        Dim ups = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False,
                                             ".tb+", "u+")
        Dim sqlParam As List(Of SqlParameter) = New List(Of SqlParameter)()
        DBSQL.Funcs.CtrlsParameters(tbs, sqlParam, False)
        DBSQL.Funcs.CtrlsParameters(ups, sqlParam, False)
        sqlParam.Add(New SqlParameter("@Pais", Controls("Pais").Text))

        Dim qryUpdate = "UPDate UFS Set "
        Dim qryWhere = " Where Pais=@Pais And "

        For Each up In ups
            qryUpdate &= OForm.XETag.AliasIns(up) & "=@" & up.Name & ","
        Next
        For Each tb In tbs
            qryWhere &= OForm.XETag.AliasIns(tb) & "=@" & tb.Name & " And "
        Next
        qryUpdate = qryUpdate.TrimEnd(",")
        ' Cuts the trailing " And ". With no key controls, this leaves just " Where Pais=@Pais".
        qryWhere = qryWhere.Substring(0, qryWhere.Length - " And ".Length)

        ' The Where holds the whole key (Pais and UF), which the edit leaves as it is, so no other
        ' row can clash with the edited one.
        Dim qryExe = qryUpdate & qryWhere & vbCr
        qryExe &= "SELECT @@ROWCOUNT ret "

        Try
            Using cmd As New SqlCommand() With {
                    .CommandText = qryExe,
                    .Connection = ETL.GLOBAL.SQLConnect,
                    .Transaction = Trans
                    }
                cmd.Parameters.AddRange(sqlParam.ToArray())
                ' ExecuteScalar reads the @@ROWCOUNT select, so Item1 is the number of rows
                ' updated. A non-numeric result counts as a failure.
                Dim ret = cmd.ExecuteScalar
                Select Case True
                    Case IsNumeric(ret)
                        resultado.Item1 = ret
                    Case Else
                        resultado.Item2 = "Não foi possível Editar UF."
                End Select
            End Using
        Catch ex As Exception
            resultado.Item1 = False
            resultado.Item2 = "Não foi possível Editar UF."
            resultado.Item3 = ex.Message
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Mirrors the saved values into the local table. Rows.Find looks up the primary key set in
    ''' InitGrid, using the UF text, and the row is added when missing or overwritten in place.
    ''' Check controls store their Boolean, and empty text stores DBNull.
    ''' </summary>
    Private Sub PopGrid()
        Dim tbs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, ".tb-", ".tb+")
        Dim dr = dtDados.Rows.Find({Controls("UF").Text})
        If dr Is Nothing Then
            dr = dtDados.NewRow
            For Each tb In tbs
                If TypeOf tb Is Check Then
                    dr(tb.Name) = DirectCast(tb, Check).Checked
                    Continue For
                End If
                If tb.Text <> "" Then
                    dr(tb.Name) = OForm.XETag.DbValue(tb)
                Else
                    dr(tb.Name) = DBNull.Value
                End If
            Next
            dtDados.Rows.Add(dr)
        Else
            For Each tb In tbs
                If TypeOf tb Is Check Then
                    dr(tb.Name) = DirectCast(tb, Check).Checked
                    Continue For
                End If
                If tb.Text <> "" Then
                    dr(tb.Name) = OForm.XETag.DbValue(tb)
                Else
                    dr(tb.Name) = DBNull.Value
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Runs before validation, so the user columns default to the current user number and both
    ''' timestamps carry millisecond precision.
    ''' </summary>
    Private Sub SetUSer()
        For Each ctrl In {"UserCad", "UserAlt"}
            OForm.XETag.SetAttribute(Controls(ctrl), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' Validation failure returns False at once. Otherwise InsertForm runs inside a transaction
    ''' that is committed only for a positive row count. The Try covers only Commit and Rollback,
    ''' since InsertForm catches its own errors. After a save, the grid row is refreshed, the ".uf."
    ''' relation controls are cleared and the view is sorted by UF.
    ''' </summary>
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim resultado = New ValueTuple(Of Integer, String, String)(0, "", "")
        SetUSer()
        Select Case True
            Case Not VDDataEntry()
                Return False
            Case Else
                Using Trans As SqlTransaction = ETL.GLOBAL.SQLConnect.BeginTransaction()
                    resultado = InsertForm(Trans)
                    Try
                        If resultado.Item1 > 0 Then
                            Trans.Commit()
                        Else
                            Trans.Rollback()
                        End If
                    Catch ex As Exception
                        resultado.Item1 = False
                        resultado.Item2 = "Erro - Conexão Banco de Dados."
                        resultado.Item3 = ex.Message
                        Trans.Dispose()
                    End Try
                End Using
        End Select
        If resultado.Item2 <> "" Then
            MessageBox.Show(resultado.Item2, Text, MessageBoxButtons.OK)
        End If
        If resultado.Item3 <> "" Then
            AGESaveLog(Name & "-InsertGrid", resultado.Item2, resultado.Item3)
        End If
        If resultado.Item1 > 0 Then
            PopGrid()
            Dim TBs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False,
                                                 ".uf.")
            OForm.Controls.ClearControls(TBs)
            dtDados.DefaultView.Sort = "UF"
        End If
        Cursor.Current = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' With no active control, or one that is not exactly a TextBox, this passes. A TextBox that
    ''' fails has its text put back from its "tag" attribute.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim ret As Boolean = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType = GetType(TextBox)
                ret = OForm.Funcs.VDActiveControl(ActiveControl)
                If ret Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return ret
    End Function
    Private Function VDDataEntry() As Boolean
        Dim ret As Boolean = False
        ' The first true case wins and leaves ret False. Checks run in order: connection, active
        ' control, required fields, then pending error messages.
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else
                ret = True
        End Select
        Return ret
    End Function
    ''' <summary>
    ''' Looks at TextBox and Label controls found by their "nullvalue" attribute, and reports the
    ''' first that still has an ErrorProvider message. The message appears under that control's
    ''' caption, and focus moves there only for a TextBox.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim ctr As Control
        ctr = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control),
                                        New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(
                                       Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim ret = (ctr IsNot Nothing)
        If ret And showmsg Then
            MessageBox.Show(Noticia.GetError(ctr), OForm.XETag.Caption(ctr), MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            If TypeOf ctr Is TextBox Then FocusControl(ctr)
        End If
        Return ret
    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The ",3,2" suffix supplies defaults. An empty "error" attribute gives ",3,2", trimmed to
        ' "3,2", so alignment 3 and padding 2. An attribute of "1,5" gives "1,5,3,2", so 1 and 5.
        Dim NoticiaXML As String = OForm.XETag.Attribute(sender, "error") & ",3,2"
        Dim arrInfo = NoticiaXML.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(arrInfo(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(arrInfo(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    ''' <summary>
    ''' Finds the first TextBox whose "nullvalue" attribute is "0" and whose text is empty, then
    ''' warns and focuses it. Only one field is reported per call.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim ret As Boolean = False
        Dim tb = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "nullvalue", True, "0").Where(
            Function(X) X.Text = "").FirstOrDefault
        ret = (tb IsNot Nothing)
        If ret Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(tb), MessageBoxButtons.OK)
            FocusControl(tb)
        End If
        Return ret
    End Function
    Private Sub FocusControl(sender As Control)
        ' Type equality, so subclasses of TextBox count as other controls.
        Dim isTextBox As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            Case isTextBox And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).[ReadOnly]
                sender.Focus()
            ' A read-only TextBox fails both cases above and falls to the "focusfound" fallback.
            Case Not isTextBox And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim ctrlfocus As String = OForm.XETag.Attribute(sender, "focusfound")
                If ctrlfocus <> "" Then
                    ' The fallback control is looked up by name among the sender's siblings.
                    Dim ctrl = sender.Parent.Controls.Item(ctrlfocus)
                    If ctrl.Visible And ctrl.Enabled Then ctrl.Focus()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Loads the chosen country's rows and shapes the grid from the controls in its "notify" list.
    ''' The control flagged ".key." names the primary-key column that PopGrid's Rows.Find relies on,
    ''' so it must be a column of the select.
    ''' </summary>
    Private Sub InitGrid()
        dtDados.Rows.Clear()
        ' PARA DEFINIÇÃO DINAMICA COLUNA, PUXAR NÃO A NOMEAÇÃO DA COLUNA MAS SIM NA PROPRIEDADE NOTIFY      
        Dim notify = OForm.XETag.Attribute(dgDados, "notify").Split(",")
        Dim tbs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, notify).OrderBy(Function(X) X.TabIndex)
        Dim order = tbs.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
        Dim ref = tbs.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault

        Dim sSQL = "Select UF,Descricao,Regiao,UFIBGE from UFS" &
                   " where Pais=@Pais order by UF"
        Using SQLAdapter As New SqlDataAdapter(sSQL, ETL.GLOBAL.SQLConnect)
            SQLAdapter.SelectCommand.Parameters.AddWithValue("@Pais", Controls("Pais").Text)
            SQLAdapter.Fill(dtDados)
        End Using
        dtDados.PrimaryKey = {dtDados.Columns(ref.Name)}
        dgDados.DataSource = dtDados
        ' Grid cells cannot be edited by the user; edits go through the entry controls.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each tb In tbs
            dgDados.Columns(tb.Name).Visible = tb.Visible
            dgDados.Columns(tb.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(tb, "format")
            dgDados.Columns(tb.Name).DefaultCellStyle.Alignment = CInt(OForm.XETag.Attribute(tb, "cola"))
            ' Column width is the control's width plus the "colw" attribute; Val turns an empty
            ' attribute into 0.
            dgDados.Columns(tb.Name).Width = tb.Width + Val(OForm.XETag.Attribute(tb, "colw"))
        Next
        ' The last visible column fills any remaining grid width.
        Dim lastcol = dgDados.VisibleColumns.LastOrDefault
        lastcol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
    ''' <summary>
    ''' Detaches the focused TextBox's validation before closing, so closing is not blocked by
    ''' validation. Any error in that step is ignored.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        Close()
        Return True
    End Function
    Private Sub UFS_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' The DDE text of the main window takes this form's window handle each time it is
        ' activated.
        AGEMDI.DDE.Text = Handle
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    ''' <summary>
    ''' Removes this form's query entry and clears its errors, image and access object, then resets
    ''' the menu buttons to all zero.
    ''' </summary>
    Private Sub UFS_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        Noticia.Clear()
        BackgroundImage = Nothing
        clsAcesso = Nothing
        MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
End Class
