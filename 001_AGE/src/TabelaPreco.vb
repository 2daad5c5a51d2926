' Maintains a price table: a header row in TabelaPreco and per-company item rows in
' TabelaPrecoItem, edited through the grid FGrade, whose columns, queries and cell behaviour come
' from XML held in control and column tags. Load checks the user's access and the form descriptor,
' then builds the grid, and function keys route to save (F5), delete (F7) and cancel (F3). Each
' grid row carries an Editou flag marking it for saving, and the TabelaFound check decides whether
' saving updates-or-inserts stored items or only inserts them. UPDateForm chooses among
' InsertForm, UpInsItens and InsertItens, which run their statements in one transaction on the
' shared SQLConnect connection. Each returns a (Ret, Msg, Err) tuple that the caller shows and
' logs.
Imports ETL

Public Class TabelaPreco
    ''' <summary>
    ''' Error provider whose mark VDActiveControl clears from a text box that passes validation; it
    ''' is emptied when the form closes.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' Grid found by the name "dgdados" during Load; every grid method here assumes Load has
    ''' already set it.
    ''' </summary>
    Private FGrade As MeGrid.Grid
    ''' <summary>
    ''' Access row returned by FormAcessos; Load closes the form when it stays Nothing.
    ''' </summary>
    Private drAcesso As DataRow
    ''' <summary>
    ''' Permission flags read as Ler, Gravar and Excluir: F5 saves only when Gravar is exactly 1 and
    ''' F7 deletes only when Excluir is exactly 1; set to Nothing on close.
    ''' </summary>
    Private clsAcesso As New AGEClass.Acessocls
    ''' <summary>
    ''' Adds WS_EX_COMPOSITED so the window and its children paint through one double-buffered pass,
    ''' which reduces flicker while the grid is cleared and refilled.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim Result As CreateParams = MyBase.CreateParams
            Result.ExStyle = Result.ExStyle Or &H2000000 'WS_EX_COMPOSITED
            Return Result
        End Get
    End Property
    ''' <summary>
    ''' Select Case True takes the first true case, and returning True marks the key as handled.
    ''' Modifier bits make the key value larger, so Alt+F4 (115 Or 262144 = 262259) fails the
    ''' F1..F11 test against Keys.F12 (123) and reaches the third case, which closes through MeClose
    ''' so handlers are detached first. F12 itself is excluded by the strict less-than.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Const boTrue As Boolean = True
        Select Case True
            Case CBool(keyData >= Keys.F1) And CBool(keyData < Keys.F12)
                TeclasAcao(keyData)
                Return boTrue
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(CType(Controls.Item("MeClose"), Galdenix.Button))
                Return boTrue
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' Runs the action for a plain function key between F1 and F11; F2, F4 and F6 are listed with
    ''' no action, and keys with no case fall through with nothing done.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens the default browser on a help search built from the form caption, with
                ' spaces turned into '+'.
                System.Diagnostics.Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then UPDateForm()
            Case Keys.F7
                If clsAcesso.Excluir = 1 Then DeleteForm()
            Case Keys.F11
                ' Only under an attached debugger, a developer form is opened with its DDE box
                ' holding the form name twice, comma separated.
                If System.Diagnostics.Debugger.IsAttached Then
                    With New ETL.Programador
                        .Controls("DDE").Text = Name & "," & Name & ","
                    End With
                End If
            Case Keys.F2
            Case Keys.F4
            Case Keys.F6
        End Select
    End Sub
    ''' <summary>
    ''' Receives a one-row table for the current row. When its Codigo is already in the grid it
    ''' returns False and copies nothing; otherwise it copies every column of that row into the
    ''' current grid row by column name and returns True. The table must have a row, and every one
    ''' of its column names must exist in the grid.
    ''' </summary>
    Private Function PosCodigo(sender As Control, dt As DataTable) As Boolean
        Dim args As Boolean = FindCodigo(dt.Rows(0).Item("Codigo"))
        If args Then Return Not args
        For Each dc As DataColumn In dt.Columns
            FGrade.CurrentRow.Cells(dc.ColumnName).Value = dt.Rows(0)(dc.ColumnName)
        Next
        Return Not args
    End Function
    ''' <summary>
    ''' Keeps a blank trailing row: when the event fires on the last row, one more row is appended.
    ''' </summary>
    Private Sub DG_NewRow(hwnd As IntPtr, e As DataGridViewCellEventArgs)
        With CType(Control.FromHandle(hwnd), MeGrid.Grid)
            If e.RowIndex = .Rows.Count - 1 Then .Rows.Add(1)
        End With
    End Sub
    ''' <summary>
    ''' The two negations cancel, so apart from the duplicate case the result is exactly what
    ''' OGrid.Funcs.ReadTable returned for the typed code.
    ''' </summary>
    Private Function EscCodigo(sender As Control, dgr As DataGridViewRow) As Boolean
        '
        'Check if Codigo is equal to Produto
        '
        Dim args As Boolean = FindCodigo(sender.Text)
        ' A code already present in any grid row makes the function return False and nothing is
        ' read.
        If args Then Return Not args
        '
        '
        args = GetCodigo(sender, FGrade.CurrentRow)
        Return Not args
    End Function
    Private Function EscProduto(sender As Control, dgr As DataGridViewRow) As Boolean
        Const boOk As Boolean = False
        '
        '
        Dim boFound As Boolean
        ' The chosen row's code is checked against all grid rows before anything is written.
        boFound = FindCodigo(dgr.Cells("Codigo").FormattedValue)
        If boFound Then Return Not boFound
        ' Keeps the current display text so it can be restored when the lookup finds nothing.
        Dim vlOld As String = FGrade.CurrentRow.Cells("Codigo").FormattedValue
        '
        FGrade.CurrentRow.Cells("Codigo").Value = dgr.Cells("Codigo").Value
        ' The TextBox carries the code and the Codigo column's header tag; the tag's XML must hold
        ' a Get element whose query and number attributes name the lookup query.
        Dim txCodigo As New TextBox With {.Name = "Codigo",
                                          .Text = dgr.Cells("Codigo").Value,
                                          .Tag = FGrade.Columns("Codigo").HeaderCell.Tag
                                          }
        Dim dtProdutos As New DataTable
        Dim xeCod As XElement = XElement.Parse(txCodigo.Tag).Element("Get")
        ' GetQuery resolves the query for this form's Name; an empty first element means no query
        ' exists, and the function returns False.
        Dim vtQuery = DBSQL.Funcs.GetQuery(Name, xeCod.@query, xeCod.@number)
        If vtQuery(0) = "" Then Return boOk
        Dim lsParams As New List(Of SqlClient.SqlParameter)
        ' PVendaNr must hold a number, because CDec throws on empty or non-numeric text.
        lsParams.Add(New SqlClient.SqlParameter("@PVendaNr", CDec(Controls("PVendaNr").Text)))
        lsParams.Add(New SqlClient.SqlParameter("@Codigo", txCodigo.Text))
        Using dA As New SqlClient.SqlDataAdapter(vtQuery(0), SQLConnect)
            dA.SelectCommand.Parameters.AddRange(lsParams.ToArray)
            dA.Fill(dtProdutos)
        End Using
        '
        boFound = dtProdutos.Rows.Count > 0
        ' Nothing found: the code written above is replaced with the value saved in vlOld.
        If Not boFound Then
            '
            'Restore Old Code
            '
            FGrade.CurrentRow.Cells("Codigo").Value = vlOld
        Else
            ' Every column returned by the query must exist in the grid under the same name, or
            ' the cell lookup throws.
            For Each dc As DataColumn In dtProdutos.Columns
                FGrade.CurrentRow.Cells(dc.ColumnName).Value = dtProdutos.Rows(0)(dc.ColumnName)
            Next
        End If
        Return boFound
    End Function
    ''' <summary>
    ''' Clearing a row's code also clears its Produto text; a row whose code is filled and that is
    ''' the last row gets a new blank row after it.
    ''' </summary>
    Private Sub PosProduto(hwnd As IntPtr, e As DataGridViewCellEventArgs)
        Dim dg As MeGrid.Grid = DirectCast(Control.FromHandle(hwnd), MeGrid.Grid)
        With dg
            If .Rows(e.RowIndex).Cells("Codigo").FormattedValue = "" Then
                .Rows(e.RowIndex).Cells("Produto").Value = ""
            Else
                If e.RowIndex = .Rows.Count - 1 Then .Rows.Add(1)
            End If
        End With
    End Sub
    Private Function GetCodigo(sender As Control, dgr As DataGridViewRow) As Boolean
        ' Returns the inverse of ReadTable's result; EscCodigo inverts it once more.
        Dim boErro As Boolean = OGrid.Funcs.ReadTable(sender, FGrade)
        Return Not boErro
    End Function
    ''' <summary>
    ''' Counts rows, including the current one and the blank trailing row, whose displayed Codigo
    ''' equals Arg; an empty Arg therefore matches any row with an empty code.
    ''' </summary>
    Private Function FindCodigo(Arg As String) As Boolean
        '
        'Check if Codigo already exist
        '
        Dim ncols As Integer = FGrade.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells("Codigo").FormattedValue = Arg).Count
        Return (ncols > 0)
    End Function
    ''' <summary>
    ''' True when either PVendaNr or Tabela is empty, meaning the header is not complete.
    ''' </summary>
    Private Function ReleaseTabela() As Boolean
        Select Case True
            Case Controls("PVendaNr").Text = "" Or Controls("Tabela").Text = ""
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' With Select Case True, an already true bok matches the empty first case and stays True. The
    ''' result is False only when PVendaNr and Tabela are both filled and the row has no ProdutoNr;
    ''' for example, a filled header and an empty row give False, and a filled header and a row with
    ''' a product give True.
    ''' </summary>
    Private Function ReleaseCodigo(sender As DataGridViewRow) As Boolean
        Dim bok As Boolean = ReleaseTabela()
        Select Case True
            Case bok
            Case Not (CBool(sender.Cells("ProdutoNr").FormattedValue = ""))
                bok = True
        End Select
        Return bok
    End Function
    ''' <summary>
    ''' Applies the same rule as ReleaseCodigo to the given row.
    ''' </summary>
    Private Function ReleaseProduto(sender As DataGridViewRow) As Boolean
        Dim bok As Boolean = ReleaseTabela()
        Select Case True
            Case bok
            Case Not (CBool(sender.Cells("ProdutoNr").FormattedValue = ""))
                bok = True
        End Select
        Return bok
    End Function
    ''' <summary>
    ''' Returns the first cell of the current row whose column carries nullvalue "0" in its XML and
    ''' whose display text is empty, or Nothing when every such cell is filled; the identity Select
    ''' calls leave the sequence unchanged.
    ''' </summary>
    Private Function ExistColNullValue(dg As MeGrid.Grid) As DataGridViewCell
        Return dg.CurrentRow.Cells.Cast(Of DataGridViewCell) _
                          .Select(Function(dc) dc) _
                          .Where(Function(dc) OGrid.XECol.Attribute(dc.OwningColumn, "nullvalue") = "0" And dc.FormattedValue = "") _
                          .Select(Function(dc) dc) _
                          .FirstOrDefault
    End Function
    ''' <summary>
    ''' Publishes this form's handle in the MDI DDE box and sets the menu buttons. CInt of True is
    ''' -1 in VB, so the save and delete slots receive -1 or 0 depending on whether Gravar and
    ''' Excluir are nonzero.
    ''' </summary>
    Private Sub TabelaPreco_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = Handle
        MenuBotoes(CInt(clsAcesso.Gravar <> 0), 1, 1, CInt(clsAcesso.Excluir <> 0), 0, 0)
    End Sub
    ''' <summary>
    ''' Undoes the form's setup in order: drops the cached form query, clears errors, releases the
    ''' image and access flags, turns all menu buttons off, disposes the form, then calls ExitForm.
    ''' </summary>
    Private Sub TabelaPreco_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        Noticia.Clear()
        BackgroundImage = Nothing
        clsAcesso = Nothing
        MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' Loads the access row for the application, this form's Name and the current user; the form
    ''' may open only when a row came back and Ler is positive.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        drAcesso = (New QSQL.UserApl).GetAcesso(AGEClass.APLcls.APLNr, Name, CInt(EPC.UserNr), clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    ''' <summary>
    ''' The order matters: access is checked first, then the controls are configured from the form
    ''' descriptor, and only then is the grid looked up and built. Each failed step closes the form
    ''' and exits, so later steps never run without FGrade.
    ''' </summary>
    Private Sub TabelaPreco_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Close()
            Exit Sub
        End If
        '
        If Not OForm.Funcs.XESeletor(Controls, Name.ToString) Then
            Close()
            Exit Sub
        End If
        ' Searches nested containers as well; FirstOrDefault yields Nothing when no control has
        ' that name.
        FGrade = Controls.Find("dgdados", True).FirstOrDefault
        '
        SetUSer()
        ' The grid's columns exist only after InitGrade, so cell validation is attached on the
        ' next line, after the grid is built.
        InitGrade()
        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating
    End Sub
    ''' <summary>
    ''' Flags the row for saving. Because the flag has just been set to 1, the comparison on the
    ''' last line is False and Duplicar ends up disabled.
    ''' </summary>
    Private Sub EditRow(sender As DataGridViewCell)
        If Not FGrade.Rows(sender.RowIndex).Cells("Editou").Value = 1 Then
            FGrade.Rows(sender.RowIndex).Cells("Editou").Value = 1
        End If
        Controls("Duplicar").Enabled = (FGrade.Rows(sender.RowIndex).Cells("Editou").Value = 0)
    End Sub
    ''' <summary>
    ''' Opens the browse dialog using the layout XML kept in the GridStyle label's tag. Afterwards
    ''' the outcome is read from the choice attribute of the Browse element in the sender's tag;
    ''' only the exact text "true" counts as a choice.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xeGrid As XElement = New XElement(XElement.Parse(Controls("GridStyle").Tag))
        With New ETL.ETLBrowse() With {.ShowInTaskbar = False}
            .ShowBrowse(sender, xeGrid, Nothing)
            .Dispose()
        End With
        Dim xeField As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Return xeField.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' The form's Tag is preset to choice='false', so unless the browse call replaces it, the
    ''' answer is False; only "true" read back from the Tag counts as a choice.
    ''' </summary>
    Private Function ShowCellBrowse(sender As DataGridViewTextBoxEditingControl) As Boolean
        Dim xeGrid As XElement = New XElement(XElement.Parse(CType(Controls.Item("GridStyle"), Label).Tag))
        Tag = "<row choice='false' />"
        OGrid.Funcs.ShowBrowse(sender, xeGrid, Nothing)
        Dim oxCol As XElement = New XElement(XElement.Parse(Tag.ToString))
        Return (oxCol.Attribute("choice").Value = "true")
    End Function
    ''' <summary>
    ''' Writes the Suspensa flag of a table that is already stored. SetUSer first refreshes UserAlt
    ''' and Atualizado, so the update carries the current user and time.
    ''' </summary>
    Private Function SuspendeTabela(sender As Galdenix.Check) As Boolean
        SetUSer()
        Dim vrSQL As (Ret As Integer, Msg As String, Err As String) = (0, "", "")
        '
        'Context tabela ja persistida
        '
        Dim lsCtrls As List(Of Control) =
            New List(Of Control) From {Controls.Item("TabelaPrecoNr"),
                                       sender,
                                       Controls("UserAlt"),
                                       Controls("Atualizado")}
        Dim lsParams As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(lsCtrls, lsParams, False)
        ' The statement names @Suspensa, @UserAlt, @Atualizado and @TabelaPrecoNr, which must be
        ' produced from the four controls in lsCtrls.
        Dim Sql As String = "UPDate TabelaPreco Set Suspensa=@Suspensa,UserAlt=@UserAlt,Atualizado=@Atualizado Where TabelaPrecoNr=@TabelaPrecoNr"
        Using SQLTrans = SQLConnect.BeginTransaction
            Using cmd As New SqlClient.SqlCommand With {
                     .CommandText = Sql,
                     .Connection = SQLConnect,
                     .Transaction = SQLTrans}
                Try
                    cmd.Parameters.AddRange(lsParams.ToArray)
                    vrSQL.Ret = cmd.ExecuteNonQuery
                    ' Zero affected rows means no table with that number exists; the transaction
                    ' still commits, but with a failure message and Ret 0, so the function returns
                    ' False.
                    If vrSQL.Ret = 0 Then
                        vrSQL.Msg = "Não foi possível Suspender Tabela de Preço."
                    Else
                        If sender.Checked Then
                            vrSQL.Msg = "Tabela Suspensa com sucesso."
                        Else
                            vrSQL.Msg = "Removido Suspensão da Tabela."
                        End If
                    End If
                    ' The commit is inside the Try, so an error at any point, including during
                    ' commit, rolls back and returns the generic message with the exception text.
                    SQLTrans.Commit()
                Catch ex As Exception
                    SQLTrans.Rollback()
                    vrSQL.Ret = 0
                    vrSQL.Msg = "Não foi possível Suspender Tabela de Preço."
                    vrSQL.Err = ex.Message
                End Try
            End Using
        End Using
        '
        If vrSQL.Msg <> "" Then MessageBox.Show(vrSQL.Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Only failures that raised an exception are logged; a zero-row result is shown but not
        ' logged.
        If vrSQL.Err <> "" Then AGESaveLog(String.Format("{0}-SuspendeTabela", Name), vrSQL.Msg, vrSQL.Err)
        '
        Return vrSQL.Ret > 0
        '
    End Function
    ''' <summary>
    ''' First offers to save or discard pending row edits (reloading rows when they are discarded),
    ''' then resets the company fields and disables the button.
    ''' </summary>
    Private Function ClearEmpresa(sender As Galdenix.Button) As Boolean
        EdicaoPendente(True)
        ProximaEmpresa(sender)
        CType(sender, Control).Enabled = False
        Return True
    End Function
    ''' <summary>
    ''' Prepares the same table for another company: Duplicar is disabled, TabelaFound is unchecked,
    ''' and PVendaNr and PVenda are emptied and enabled. The grid rows are kept, so they can be
    ''' saved for the next company once PosPVendaNr flags them.
    ''' </summary>
    Private Sub ProximaEmpresa(sender As Control)
        Controls.Item("Duplicar").Enabled = False
        CType(Controls("TabelaFound"), Galdenix.Check).Checked = False
        Dim cls As Control() = New Control() {Controls.Item("PVendaNr"), Controls.Item("PVenda")}
        For Each c As Control In cls
            c.Text = ""
            c.Enabled = True
        Next
        sender.Enabled = False
    End Sub
    ''' <summary>
    ''' Finds the first row whose Editou shows "1" and names its product in the question. Yes runs
    ''' UPDateForm, which saves every flagged row, not only the one named. No reloads the stored
    ''' rows only when reload is True.
    ''' </summary>
    Private Sub EdicaoPendente(reload As Boolean)
        Dim dr As DataGridViewRow = FGrade.Rows.Cast(Of DataGridViewRow) _
                                .Select(Function(r) r) _
                                .Where(Function(r) r.Cells("Editou").FormattedValue = "1") _
                                .FirstOrDefault
        If dr IsNot Nothing Then
            If MessageBox.Show(String.Format("Produto {0}, foi editado!{1}Deseja gravar a(s) alteração(es)?", dr.Cells("Produto").FormattedValue, Chr(13)), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                UPDateForm()
            Else
                If reload Then DataReload()
            End If
        End If
    End Sub
    ''' <summary>
    ''' True when no row is flagged; otherwise it shows the product that was edited and returns
    ''' False.
    ''' </summary>
    Private Function NotificarEdicao() As Boolean
        Dim dr As DataGridViewRow = FGrade.Rows.Cast(Of DataGridViewRow) _
                                .Select(Function(r) r) _
                                .Where(Function(r) r.Cells("Editou").FormattedValue = "1") _
                                .FirstOrDefault
        If dr IsNot Nothing Then
            MessageBox.Show(String.Format("Produto {0}, foi editado!{1}Antes de duplicar, solicite gravação e depois Duplicar.", dr.Cells("Produto").FormattedValue, Chr(13)), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Information)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Ends any cell edit, optionally asks about pending edits without reloading, and empties the
    ''' grid to one blank row. LoadMoment then resets the form, TabelaFound is unchecked and focus
    ''' goes to TabelaPrecoNr. UPDateForm passes False after a save so the question is not asked
    ''' twice.
    ''' </summary>
    Private Sub CancelInput(Optional boEdicao As Boolean = True)
        ResetCell(FGrade)
        If boEdicao Then EdicaoPendente(False)
        CleardtDados()
        OForm.ext.LoadMoment(Me, True)
        CType(Controls("TabelaFound"), Galdenix.Check).Checked = False
        Controls.Item("TabelaPrecoNr").Focus()
    End Sub
    Private Function ExistNullValue() As Boolean
        Const boFalse As Boolean = False
        '
        Dim boErro As Boolean = boFalse
        ' Collects the text boxes whose tag marks nullvalue "0"; the first one that is empty is
        ' the missing field.
        Dim ctrl = OForm.XETag.ControlsEntry(Controls.OfType(Of TextBox), New List(Of Control), New String() {"TextBox"}, "nullvalue", New String() {"0"}, "[")
        Dim c As Control = ctrl.Where(Function(X) X.Text = "").FirstOrDefault
        ' Returns True when a required field is empty, after naming it through its caption and
        ' moving focus to it.
        boErro = (c IsNot Nothing)
        If boErro Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(c), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(c)
        End If
        '
        Return boErro
        '
    End Function
    ''' <summary>
    ''' Focuses the control when it is visible and enabled. Otherwise the focusfound attribute is
    ''' treated as a window handle, and that control is focused if it is visible and enabled; an
    ''' empty attribute does nothing.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Select Case True
            Case sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim tag As String = OForm.XETag.Attribute(sender, "focusfound")
                If tag <> "" Then
                    With FromHandle(tag)
                        If .Visible And .Enabled Then .Focus()
                    End With
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Returns True when the active control is acceptable. With no active control, or a control of
    ''' a type with no case, it returns True. A plain TextBox (exact type, not a subclass) is
    ''' checked by OForm.Funcs.VDActiveControl: on success its error mark is cleared, on failure its
    ''' text goes back to the value kept in its tag attribute "tag". An open grid editor has its
    ''' edit cancelled and passes.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Const boTrue As Boolean = True
        Dim boErro As Boolean = boTrue
        '
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType = GetType(TextBox)
                boErro = OForm.Funcs.VDActiveControl(ActiveControl)
                If boErro Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
                End If
            Case ActiveControl.GetType = GetType(DataGridViewTextBoxEditingControl)
                ResetCell(FGrade)
            Case Else
                'is OK
        End Select
        Return boErro
    End Function
    ''' <summary>
    ''' The function name doubles as the result variable. A failed connection check returns False at
    ''' once. Because Select Case True stops at the first true case, ExistNullValue and its message
    ''' run only after the active control has passed.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Const boOk As Boolean = True
        Const boErro As Boolean = False
        '
        VDDataEntry = DBSQL.Funcs.CheckConnect()
        If Not VDDataEntry Then Exit Function
        '
        VDDataEntry = boErro
        Select Case True
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case Else
                VDDataEntry = boOk
        End Select
        '
    End Function
    ''' <summary>
    ''' Saves the form and returns 1 or more on success and 0 on failure. When no row is flagged, no
    ''' validation or database work happens and Ret is 1, so the next-company question is still
    ''' asked. Failed validation returns 0 silently. An empty TabelaPrecoNr inserts the header and
    ''' items, TabelaFound updates-or-inserts flagged items, and any other case inserts items for
    ''' the current company.
    ''' </summary>
    Private Function UPDateForm() As Integer
        Dim vrSQL As (Ret As Integer, Msg As String, Err As String) = (0, "", "")
        '
        SetUSer()
        ' Counts rows whose Editou shows "1"; this test comes before validation, so an unchanged
        ' form is never validated.
        Dim itChanged As Integer = (From r As DataGridViewRow In FGrade.Rows Select r Where r.Cells("Editou").FormattedValue = "1").Count
        Select Case True
            Case itChanged = 0
                '
                'Tabela de Preço não foi alterada
                '
                vrSQL.Ret = 1
            Case VDDataEntry() = False
                '
                'Não atendeu aos requisitos
                '
                Return vrSQL.Ret
            Case Controls.Item("TabelaPrecoNr").Text = ""
                '
                'Faz a Gravação do Cabeçario e depois Itens
                '
                vrSQL = InsertForm()
            Case CType(Controls("TabelaFound"), Galdenix.Check).Checked
                vrSQL = UpInsItens()
            Case Else
                vrSQL = InsertItens()
        End Select
        '
        '
        '
        If vrSQL.Err <> "" Then AGESaveLog(String.Format("{0}-UPDateForm", Name), vrSQL.Msg, vrSQL.Err)
        ' Messages are shown for both outcomes, while logging above happens only when an exception
        ' text was captured.
        If vrSQL.Msg <> "" Then MessageBox.Show(vrSQL.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        '
        If vrSQL.Ret > 0 Then
            '
            If MessageBox.Show("Deseja lançar os produto(s) para mais uma Empresa?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                ' No resets the form without asking about edits again. Yes keeps the table and its
                ' grid rows and clears only the company so the same products can be saved for
                ' another PVendaNr.
                CancelInput(False)
            Else
                ProximaEmpresa(Controls("NextEmpresa"))
                Controls.Item("PVendaNr").Focus()
            End If
            '
        End If
        '
        Return vrSQL.Ret
        '
    End Function
    ''' <summary>
    ''' Saves the flagged rows of a table and company that are already stored. For each row with a
    ''' ProdutoNr and Editou "1", one batch updates the item when it exists and inserts it
    ''' otherwise, all inside a single transaction.
    ''' </summary>
    Private Function UpInsItens() As (Ret As Integer, Msg As String, Err As String)
        Dim vrSQL As (Ret As Integer, Msg As String, Err As String) = (0, "", "")
        '
        'Context tabela ja persistida
        '
        Dim lsCtrls As List(Of Control) =
            New List(Of Control) From {Controls.Item("TabelaPrecoNr"),
                                       Controls.Item("PVendaNr"),
                                       Controls.Item("UserCad"),
                                       Controls.Item("Cadastrado"),
                                       Controls.Item("UserAlt"),
                                       Controls.Item("Atualizado")}
        Dim lsParams As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(lsCtrls, lsParams, False)
        Dim lsItemPar As New List(Of SqlClient.SqlParameter)
        '
        'Persistindo somente o que foi editado.
        'Se Editou = 0 Então novo na Grid e precisa ser inserido
        'Não existe possibilidade de remover ou inserir Produto por isso posso assumir Ed0 = Inserir
        '
        Dim btField As String = "Insert Into TabelaPrecoItem(TabelaPrecoNr,PVendaNr,UserCad,Cadastrado,"
        Dim btValue As String = ") Values(@TabelaPrecoNr,@PVendaNr,@UserCad,@Cadastrado,"
        Dim btUpDate As String = "UPDate TabelaPrecoItem Set UserAlt=@UserAlt,Atualizado=@Atualizado,"
        Dim btWhere As String = " Where TabelaPrecoNr=@TabelaPrecoNr And PVendaNr=@PVendaNr And ProdutoNr=@ProdutoNr"
        ' The item columns come from SelectCols; they must include ProdutoNr, because the Where
        ' clause needs @ProdutoNr and only row parameters supply it. With columns ProdutoNr and
        ' PrecoVenda, the batch reads: if Exists(...Where TabelaPrecoNr=@TabelaPrecoNr And
        ' PVendaNr=@PVendaNr And ProdutoNr=@ProdutoNr) UPDate TabelaPrecoItem Set
        ' UserAlt=@UserAlt,Atualizado=@Atualizado,ProdutoNr=@ProdutoNr,PrecoVenda=@PrecoVenda
        ' Where ... else Insert Into
        ' TabelaPrecoItem(TabelaPrecoNr,PVendaNr,UserCad,Cadastrado,ProdutoNr,PrecoVenda)
        ' Values(...).
        Dim lsCols As List(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "insert", New String() {".tb-", ".tb+"}).ToList
        '
        For Each dgc As DataGridViewColumn In lsCols
            btField += dgc.Name & ","
            btValue += "@" & dgc.Name & ","
            btUpDate += String.Format("{0}=@{1},", dgc.Name, dgc.Name)
        Next
        btField = btField.TrimEnd(","c)
        btValue = btValue.TrimEnd(","c) & ")"
        btUpDate = btUpDate.TrimEnd(","c)
        '
        Dim Sql As String = String.Format("if Exists(Select 1 From TabelaPrecoItem{0}){1} {2}{3}{4} else {5}{6}{7}", btWhere, Chr(13), btUpDate, btWhere, Chr(13), Chr(13), btField, btValue)
        Using SQLTrans = SQLConnect.BeginTransaction
            Try
                '
                Using cmd As New SqlClient.SqlCommand With {
                     .CommandText = Sql,
                     .Connection = SQLConnect,
                     .Transaction = SQLTrans}
                    ' Rows without a ProdutoNr, such as the blank trailing row, and rows not
                    ' flagged are skipped.
                    For Each dgr As DataGridViewRow In FGrade.Rows
                        If Not CBool(dgr.Cells("ProdutoNr").FormattedValue = "") Then
                            If (dgr.Cells("Editou").FormattedValue = "1") Then
                                For Each dc As DataGridViewColumn In lsCols
                                    ' A cell holding Nothing is sent as DBNull so the column is
                                    ' written as NULL.
                                    lsItemPar.Add(New SqlClient.SqlParameter("@" & dc.Name, If(dgr.Cells(dc.Name).Value, DBNull.Value)))
                                Next
                                ' The same header SqlParameter objects are added for every row. A
                                ' SqlParameter can sit in only one collection at a time, so the
                                ' Clear after execution is needed before they are added again.
                                cmd.Parameters.AddRange(lsParams.Concat(lsItemPar).ToArray)
                                vrSQL.Ret = cmd.ExecuteNonQuery
                                cmd.Parameters.Clear()
                                lsItemPar.Clear()
                                ' A row that writes nothing throws DataException, which rolls back
                                ' every row already written in this transaction.
                                If vrSQL.Ret = 0 Then
                                    '
                                    Throw New AGEClass.DataException(String.Format("Não foi possível gravar Produto {0}", dgr.Cells("Produto").FormattedValue))
                                End If
                            End If
                        End If
                    Next
                End Using
                ' The commit happens only after all rows have succeeded. Ret then holds the count
                ' from the last row executed.
                SQLTrans.Commit()
            Catch ex As AGEClass.DataException
                'Exceção para Update, já que falta a opção if
                SQLTrans.Rollback()
                ' A DataException carries its own message and leaves Err empty, so UPDateForm
                ' shows it but does not log it; any other exception gets the generic message and
                ' is logged.
                vrSQL.Ret = 0
                vrSQL.Msg = ex.Message
            Catch ex As Exception
                SQLTrans.Rollback()
                vrSQL.Ret = 0
                vrSQL.Err = ex.Message
                vrSQL.Msg = "Não foi possível gravar Produto(s)."
            End Try
        End Using
        '
        Return vrSQL
    End Function
    ''' <summary>
    ''' Used when the table exists but TabelaFound is unchecked. Every row with a ProdutoNr is
    ''' inserted whatever its Editou flag, and the Not Exists guard skips items the company already
    ''' has. All inserts share one transaction.
    ''' </summary>
    Private Function InsertItens() As (Ret As Integer, Msg As String, Err As String)
        Dim vrSQL As (Ret As Integer, Msg As String, Err As String) = (0, "", "")
        '
        'Context tabela ja persistida
        '
        Dim lsCtrls As List(Of Control) =
            New List(Of Control) From {Controls.Item("TabelaPrecoNr"),
                                       Controls.Item("PVendaNr"),
                                       Controls.Item("UserCad"),
                                       Controls.Item("Cadastrado")}
        Dim lsParams As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(lsCtrls, lsParams, False)
        Dim lsItemPar As New List(Of SqlClient.SqlParameter)
        '
        'Persistindo somente o que foi editado.
        'Se Editou = 0 Então novo na Grid e precisa ser inserido
        'Não existe possibilidade de remover ou inserir Produto por isso posso assumir Ed0 = Inserir
        '
        Dim btField As String = "Insert Into TabelaPrecoItem(TabelaPrecoNr,PVendaNr,UserCad,Cadastrado,"
        Dim btValue As String = ") Values(@TabelaPrecoNr,@PVendaNr,@UserCad,@Cadastrado,"
        Dim lsCols As List(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "insert", New String() {".tb-", ".tb+"}).ToList
        '
        For Each dgc As DataGridViewColumn In lsCols
            btField += dgc.Name & ","
            btValue += "@" & dgc.Name & ","
        Next
        btField = btField.TrimEnd(","c)
        btValue = btValue.TrimEnd(","c) & ")"
        '
        Dim Sql As String = String.Format("if Not Exists(Select 1 From TabelaPrecoItem Where TabelaPrecoNr=@TabelaPrecoNr And PVendaNr=@PVendaNr And ProdutoNr=@ProdutoNr){0}{1}{2}", Chr(13), btField, btValue)
        Using SQLTrans = SQLConnect.BeginTransaction
            Try
                '
                Using cmd As New SqlClient.SqlCommand With {
                     .CommandText = Sql,
                     .Connection = SQLConnect,
                     .Transaction = SQLTrans}
                    For Each dgr As DataGridViewRow In FGrade.Rows
                        If Not CBool(dgr.Cells("ProdutoNr").FormattedValue = "") Then
                            For Each dgc As DataGridViewColumn In lsCols
                                ' Nothing becomes DBNull, the same rule that UpInsItens expresses
                                ' with If(value, DBNull.Value).
                                If IsNothing(dgr.Cells(dgc.Name).Value) Then
                                    lsItemPar.Add(New SqlClient.SqlParameter("@" & dgc.Name, DBNull.Value))
                                Else
                                    lsItemPar.Add(New SqlClient.SqlParameter("@" & dgc.Name, dgr.Cells(dgc.Name).Value))
                                End If
                            Next
                            cmd.Parameters.AddRange(lsParams.Concat(lsItemPar).ToArray)
                            ' When the guard skips an existing item no DML runs, and
                            ' ExecuteNonQuery reports -1 rather than 0. The zero test below
                            ' therefore treats a skipped item as success and throws only when an
                            ' attempted insert wrote nothing.
                            vrSQL.Ret = cmd.ExecuteNonQuery
                            '
                            cmd.Parameters.Clear()
                            lsItemPar.Clear()
                            If vrSQL.Ret = 0 Then
                                '
                                Throw New AGEClass.DataException(String.Format("Não foi possível inserir Produto {0}", dgr.Cells("Produto").FormattedValue))
                            End If
                        End If
                    Next
                End Using
                ' Commit only after every row; any failure rolls back all inserts together.
                SQLTrans.Commit()

            Catch ex As AGEClass.DataException
                'Exceção para Update, já que falta a opção if
                SQLTrans.Rollback()
                vrSQL.Ret = 0
                vrSQL.Msg = ex.Message
            Catch ex As Exception
                SQLTrans.Rollback()
                vrSQL.Ret = 0
                vrSQL.Err = ex.Message
                vrSQL.Msg = "Não foi possível inserir Produto(s)."
            End Try
        End Using
        ' Ret reflects the last row executed, so a final skipped row leaves -1; Math.Abs turns it
        ' into 1, which UPDateForm reads as success.
        vrSQL.Ret = Math.Abs(vrSQL.Ret)
        Return vrSQL
    End Function
    ''' <summary>
    ''' Inserts a new header and then every grid row with a ProdutoNr as an item of it for the
    ''' current PVendaNr, in one transaction. On success the new number is written into
    ''' TabelaPrecoNr. DuplicaTabela also uses this method to copy the grid into a new table.
    ''' </summary>
    Private Function InsertForm() As (Ret As Integer, Msg As String, Err As String)
        Dim vrSQL As (Ret As Integer, Msg As String, Err As String) = (0, "", "")
        Dim lsCtrls As List(Of Control) =
            New List(Of Control) From {Controls("Tabela"),
                                       Controls("Suspensa"),
                                       Controls("UserCad"),
                                       Controls("Cadastrado")}
        Dim lsParams As New List(Of SqlClient.SqlParameter)
        Dim SQL As String
        DBSQL.Funcs.CtrlsParameters(lsCtrls, lsParams, False)
        ' The insert and SCOPE_IDENTITY run in one batch on the same transaction, so ExecuteScalar
        ' returns the identity created by this insert in column ret.
        SQL = "Insert Into TabelaPreco(Tabela,Suspensa,UserCad,Cadastrado) Values(@Tabela,@Suspensa,@UserCad,@Cadastrado) Select SCOPE_IDENTITY() ret"
        '
        Dim lsItemCols = New List(Of Control) From {Controls.Item("PVendaNr"),
                                       Controls.Item("UserCad"),
                                       Controls.Item("Cadastrado")}

        ' Header values shared by every item, to which the new @TabelaPrecoNr is added once the
        ' header exists.
        Dim lsItemPar As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(lsItemCols, lsItemPar, False)
        Dim lsDetonPar As New List(Of SqlClient.SqlParameter)
        '
        Dim btField As String = "Insert Into TabelaPrecoItem(TabelaPrecoNr,PVendaNr,"
        Dim btValue As String = ") Values(@TabelaPrecoNr,@PVendaNr,"
        Dim lsCols As List(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "insert", New String() {".tb-", ".tb+"}).ToList
        '
        For Each dgc As DataGridViewColumn In lsCols
            btField += dgc.Name & ","
            btValue += "@" & dgc.Name & ","
        Next
        btField = btField.TrimEnd(","c)
        btValue = btValue.TrimEnd(","c) & ")"
        '
        'Contexto Atual
        Dim NewKey
        Using SQLTrans = SQLConnect.BeginTransaction
            Try
                '
                Using cmd As New SqlClient.SqlCommand With {
                    .CommandText = SQL,
                    .Connection = SQLConnect,
                    .Transaction = SQLTrans}
                    cmd.Parameters.AddRange(lsParams.ToArray)
                    NewKey = cmd.ExecuteScalar
                    '
                    'Retorno da inserção
                    '
                    Select Case True
                        ' A NULL identity comes back as DBNull, which is not numeric, so it
                        ' reaches the Else branch and aborts the whole save.
                        Case IsNumeric(NewKey)
                            vrSQL.Msg = String.Format("Tabela de Preço gravada com o número {0}.", NewKey.ToString)
                            '
                            lsItemPar.Add(New SqlClient.SqlParameter("@TabelaPrecoNr", CDec(NewKey)))
                            '
                            Using cmdItem As New SqlClient.SqlCommand With {
                                     .CommandText = btField & btValue,
                                     .Connection = SQLConnect,
                                     .Transaction = SQLTrans}
                                ' @TabelaPrecoNr, holding the new key, sits in lsItemPar and is
                                ' reused for every item, while the row values are rebuilt per row.
                                For Each dgr As DataGridViewRow In FGrade.Rows
                                    '
                                    '
                                    If Not CBool(dgr.Cells("ProdutoNr").FormattedValue = "") Then
                                        For Each dgc As DataGridViewColumn In lsCols
                                            If IsNothing(dgr.Cells(dgc.Name).Value) Then
                                                lsDetonPar.Add(New SqlClient.SqlParameter("@" & dgc.Name, DBNull.Value))
                                            Else
                                                lsDetonPar.Add(New SqlClient.SqlParameter("@" & dgc.Name, dgr.Cells(dgc.Name).Value))
                                            End If
                                        Next
                                        ' Clearing the parameters after each execution lets the
                                        ' shared SqlParameter objects be added again for the next
                                        ' row.
                                        cmdItem.Parameters.AddRange(lsItemPar.Concat(lsDetonPar).ToArray)
                                        vrSQL.Ret = cmdItem.ExecuteNonQuery
                                        cmdItem.Parameters.Clear()
                                        lsDetonPar.Clear()
                                        ' An item insert that writes nothing throws DataException
                                        ' and rolls back the header too, so no header is left
                                        ' without its items.
                                        If vrSQL.Ret = 0 Then
                                            '
                                            Throw New AGEClass.DataException(String.Format("Não foi possível inserir Produto {0}", dgr.Cells("Produto").FormattedValue))
                                        End If
                                    End If
                                Next
                            End Using
                            '
                        Case Else
                            ' The header insert returned no key; the thrown exception rolls back
                            ' and its message is shown.
                            vrSQL.Ret = 0
                            Throw New AGEClass.DataException("Não foi possível gravar Tabela de Preço(InsertForm).")
                    End Select
                    ' The key reaches the form only after the commit succeeds; on any error
                    ' TabelaPrecoNr keeps its previous text.
                    SQLTrans.Commit()
                    Controls.Item("TabelaPrecoNr").Text = NewKey.ToString
                    ' Storing the key in the tag attribute "tag" makes it the value
                    ' VDActiveControl restores when a later edit of that box fails validation.
                    OForm.XETag.SetAttribute(Controls.Item("TabelaPrecoNr"), "tag", Controls.Item("TabelaPrecoNr").Text)
                End Using
            Catch ex As AGEClass.DataException
                'Exceção para Update, já que falta a opção if
                SQLTrans.Rollback()
                vrSQL.Ret = 0
                vrSQL.Msg = ex.Message
            Catch ex As Exception
                SQLTrans.Rollback()
                vrSQL.Ret = 0
                vrSQL.Err = ex.Message
                vrSQL.Msg = "Não foi possível gravar Tabela de Preço."
            End Try
        End Using
        '
        Return vrSQL
        '
    End Function
    Private Sub DeleteForm()
        ' Stops without deleting when there is no stored table, when IDWWW holds an identifier, or
        ' when the user declines; each case just returns focus.
        Select Case True
            Case Controls.Item("TabelaPrecoNr").Text = ""
                ActiveControl.Focus()
                Exit Sub
            Case Controls("IDWWW").Text <> ""
                MessageBox.Show(String.Format("Tabela de Preço integrada com @ECommerce.{0}Identificador {1}.",
                                              Chr(13), Controls("IDWWW").Text), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ActiveControl.Focus()
                Exit Sub
            Case MessageBox.Show("Confirma a exclusão da Tabela de Preço?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No
                ActiveControl.Focus()
                Exit Sub
        End Select
        Dim xrTab As (Val As String, Msg As String) = ("", "")
        ' Items are deleted before the header in the same batch.
        Dim Sql As String = String.Format("Delete From TabelaPrecoItem Where TabelaPrecoNr=@TabelaPrecoNr{0} Delete From TabelaPreco Where TabelaPrecoNr=@TabelaPrecoNr", Chr(13))
        Dim dtPar As New List(Of SqlClient.SqlParameter)
        dtPar.Add(New SqlClient.SqlParameter("@TabelaPrecoNr", CDec(Controls.Item("TabelaPrecoNr").Text)))
        '
        Dim arCmd As New ArrayList
        ' Check queries run before the delete; each returns text naming an order that still uses
        ' this table.
        arCmd.Add("Select Top 1 Concat('Pedido de Venda ',Serie,'-',PedidoNr,', possuí esta Tabela') ret From PedidoVenda Where TabelaPrecoNr=@TabelaPrecoNr")
        arCmd.Add("Select Top 1 Concat('Pedido de Compra ',Serie,'-',PedidoNr,', possuí esta Tabela') ret From PedidoCompra Where TabelaPrecoNr=@TabelaPrecoNr")
        ' A non-empty Val carries text to show instead of completing the delete; Msg is only
        ' logged.
        xrTab = DBSQL.Funcs.DeleteRow(arCmd, Sql, dtPar)
        If xrTab.Msg <> "" Then AGESaveLog(String.Format("{0}-DeleteForm", Name), xrTab.Msg, "")
        If xrTab.Val <> "" Then
            MessageBox.Show(xrTab.Val, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            ActiveControl.Focus()
        Else
            If Not Controls.Item("IDWWW").Text = "" Then
                Dim vrTabela As New Mercos.METBPreco With {
                    .nome = Controls.Item("Tabela").Text,
                    .tipo = "P",
                    .acrescimo = 0,
                    .desconto = 0,
                    .excluido = True}
                Controls.Item("Tabela").Text = "Atualizando Mercos..."
                Dim Json As String = Newtonsoft.Json.JsonConvert.SerializeObject(vrTabela)
                Dim EndPointAddress As String = String.Concat("tabelas_preco/", Controls.Item("IDWWW").Text.Replace(".", ""))
                Integracao.MEDelClasses(EndPointAddress, Json)
            End If
            CancelInput()
        End If
    End Sub
    ''' <summary>
    ''' A stored item (TabelaFound checked) is deleted from the database before it leaves the grid.
    ''' Otherwise the row is only removed from the grid. Rows without ProdutoNr and a failed
    ''' connection check are ignored.
    ''' </summary>
    Private Sub RemoveRow(dgr As DataGridViewRow)
        '
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub
        '
        If dgr.Cells("ProdutoNr").FormattedValue = "" Then Exit Sub
        Select Case True
            Case CType(Controls("TabelaFound"), Galdenix.Check).Checked
                ' The grid always ends with a blank row, so one product plus that row gives Count
                ' 2 and is refused, while two products give 3 and one may be removed. This keeps
                ' at least one item stored for the table.
                If FGrade.Rows.Count < 3 Then
                    MessageBox.Show(String.Format("Limite de Remoção de Linhas atingido.{0}Solicite exclusão da Tabela.{1}Isso irá evitar que a Tabela fique 'orfã' de Itens.", Chr(13), Chr(13)), Text,
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)
                    Exit Sub
                End If
                ' The default button is No, so Enter alone does not delete.
                If MessageBox.Show("Confirma a exclusão do Item?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                    Exit Sub
                End If
                ' Refreshes UserAlt and Atualizado so the header update records who removed the
                ' item and when.
                SetUSer()
                Dim vrSQL As (Ret As Integer, Msg As String, Err As String) = (0, "", "")
                '
                Dim lsCtrls As List(Of Control) =
                    New List(Of Control) From {Me.Controls.Item("TabelaPrecoNr"),
                                               Me.Controls.Item("PVendaNr"),
                                               Controls("UserAlt"),
                                               Controls("Atualizado")}
                Dim lsParams As New List(Of SqlClient.SqlParameter)
                '
                DBSQL.Funcs.CtrlsParameters(lsCtrls, lsParams, False)
                ' ProdutoNr comes from the row's cell value, not from a control.
                lsParams.Add(New SqlClient.SqlParameter("@ProdutoNr", dgr.Cells("ProdutoNr").Value))
                '
                Dim Rename As String = "UPDate TabelaPreco Set UserAlt=@UserAlt,Atualizado=@Atualizado Where TabelaPrecoNr=@TabelaPrecoNr"
                Dim Sql As String = "Delete From TabelaPrecoItem Where TabelaPrecoNr=@TabelaPrecoNr And PVendaNr=@PVendaNr And ProdutoNr=@ProdutoNr"
                ' Records which statement was running, so the catch can name the step that failed.
                Dim Etapa As String = "Item"
                Using SQLTrans = SQLConnect.BeginTransaction
                    Using cmd As New SqlClient.SqlCommand With {
                             .CommandText = Sql,
                             .Connection = SQLConnect,
                             .Transaction = SQLTrans}
                        Try
                            cmd.Parameters.AddRange(lsParams.ToArray)
                            vrSQL.Ret = cmd.ExecuteNonQuery
                            ' The header audit fields are touched only when an item was actually
                            ' deleted. A zero count commits with a message and Ret 0, so the grid
                            ' row stays.
                            If vrSQL.Ret > 0 Then
                                cmd.CommandText = Rename
                                Etapa = "Tabela"
                                vrSQL.Ret = cmd.ExecuteNonQuery
                                If vrSQL.Ret = 0 Then
                                    vrSQL.Msg = "Não foi possível Atualizar Tabela de Preço."
                                End If
                            Else
                                vrSQL.Msg = "Não foi possível Remover Item."
                            End If
                            SQLTrans.Commit()
                        Catch ex As Exception
                            ' Any exception rolls back both statements together.
                            SQLTrans.Rollback()
                            vrSQL.Ret = 0
                            vrSQL.Err = ex.Message
                            If Etapa = "Item" Then
                                vrSQL.Msg = "Não foi possível Remover Item."
                            Else
                                vrSQL.Msg = "Não foi possível Atualizar Tabela de Preço."
                            End If
                        End Try
                    End Using

                End Using
                '
                If vrSQL.Msg <> "" Then MessageBox.Show(vrSQL.Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Logged only when an exception occurred; with Ret 0 the grid is left unchanged.
                If vrSQL.Err <> "" Then AGESaveLog(String.Format("{0}-RemoveRow", Name), vrSQL.Msg, vrSQL.Err)
                '
                If vrSQL.Ret = 0 Then Exit Sub
        End Select
        '
        Dim CellAtiva As Integer = FGrade.CurrentCell.ColumnIndex
        '
        FGrade.EnterLeave = False
        ' The column index is captured before the removal, and the caret is put back in the same
        ' column of whatever row the grid makes current afterwards. EnterLeave is off only during
        ' the removal itself.
        FGrade.Rows.Remove(dgr)
        FGrade.EnterLeave = True
        '
        FGrade.CurrentCell = FGrade.Item(CellAtiva, FGrade.CurrentRow.Index)
        '
        FGrade.Focus()
        '
    End Sub
    ''' <summary>
    ''' Reads the notify attribute from the caller's tag and enables or disables every
    ''' Galdenix.Button whose own notify attribute contains it. The match is by substring, so an
    ''' empty notify on the caller matches every button.
    ''' </summary>
    Private Sub EnabledButtons(Chamador As Control, tf As Boolean)
        Dim vCtrl As XElement = New XElement(XElement.Parse(Chamador.Tag))
        Dim Buttons As List(Of Galdenix.Button) = Me.Controls.OfType(Of Galdenix.Button) _
                                            .Where(Function(C) OForm.XETag.Attribute(C, "notify").Contains(vCtrl.@notify)) _
                                            .ToList
        For Each c As Galdenix.Button In Buttons
            CType(c, Control).Enabled = tf
        Next
    End Sub
    ''' <summary>
    ''' Clears every text box whose TabIndex is at least the sender's, so the result depends on the
    ''' tab order; for example, starting at PVendaNr clears it and every later field. Returns True.
    ''' </summary>
    Private Function ClearFrom(sender As Control) As Boolean
        Dim TabIndex As Integer = sender.TabIndex
        Dim txorc As List(Of TextBox) = Controls.OfType(Of TextBox) _
                                       .Where(Function(T) T.TabIndex >= TabIndex) _
                                       .ToList
        OForm.Controls.ClearControls(txorc)
        Return True
    End Function
    ''' <summary>
    ''' Leaves exactly one blank row. EnterLeave stays False here; DataReload, AddProdutos and
    ''' InitGrade switch it back on.
    ''' </summary>
    Private Sub CleardtDados()
        FGrade.EnterLeave = False
        FGrade.Rows.Clear()
        FGrade.Rows.Add()
    End Sub
    ''' <summary>
    ''' Resets the form's fields through LoadMoment; always returns True.
    ''' </summary>
    Private Function EPTabela(sender As TextBox) As Boolean
        OForm.ext.LoadMoment(Me, True)
        Return True
    End Function
    ''' <summary>
    ''' A new table number invalidates what depends on it: linked buttons are disabled, fields from
    ''' PVendaNr onward are cleared and the grid is emptied.
    ''' </summary>
    Private Function PosTabelaNr(sender As TextBox) As Boolean
        EnabledButtons(sender, False)
        ClearFrom(Controls.Item("PVendaNr"))
        CleardtDados()
        Return True
    End Function
    ''' <summary>
    ''' Enables the buttons linked to the sender's notify value and empties the grid.
    ''' </summary>
    Private Function PosTabela(sender As TextBox) As Boolean
        EnabledButtons(sender, True)
        CleardtDados()
        Return True
    End Function
    ''' <summary>
    ''' Disables the buttons linked to the sender's notify value and empties the grid.
    ''' </summary>
    Private Function PosxTabela(sender As TextBox) As Boolean
        EnabledButtons(sender, False)
        CleardtDados()
        Return True
    End Function
    ''' <summary>
    ''' Reloads the stored items for TabelaPrecoNr and PVendaNr using the query named by the grid
    ''' tag's Get element. Nothing happens when that query is empty.
    ''' </summary>
    Private Sub DataReload()
        Dim xeGet As XElement = XElement.Parse(FGrade.Tag).Element("Get")
        Dim vtQuery = DBSQL.Funcs.GetQuery(Name, xeGet.@query, xeGet.@number)
        If vtQuery(0) = "" Then Exit Sub
        Dim lsCtrls As List(Of Control) =
            New List(Of Control) From {Controls.Item("TabelaPrecoNr"),
                                       Controls.Item("PVendaNr")}
        Dim lsParams As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(lsCtrls, lsParams, False)
        Dim dtResult As New DataTable
        Using dA As New SqlClient.SqlDataAdapter(vtQuery(0), SQLConnect)
            dA.SelectCommand.Parameters.AddRange(lsParams.ToArray)
            dA.Fill(dtResult)
        End Using
        With FGrade
            ' Rows are added up to the result count on top of whatever Clear leaves; for example,
            ' 3 result rows on an empty grid fill rows 0 to 2, then the blank row 3 is added and
            ' made current.
            .Rows.Clear()
            Dim r As Integer = 0
            Dim m As Integer = dtResult.Rows.Count
            Dim n As Integer = .Rows.Count
            If n < m Then .Rows.Add(m - n)

            For Each dr As DataRow In dtResult.Rows
                For Each dct As DataColumn In dtResult.Columns
                    ' Each result column must have a grid column with the same name.
                    .Rows(r).Cells(dct.ColumnName).Value = dr(dct)
                Next
                r += 1
            Next
            .Rows.Add()
            FGrade.EnterLeave = True
            ' The current cell goes to the blank trailing row, at the first displayed column.
            .CurrentCell = FGrade.Item(.FirstDisplayedCell.ColumnIndex, r)
            dtResult.Rows.Clear()
            dtResult.Dispose()
        End With
    End Sub
    ''' <summary>
    ''' Fills the grid with every product of the entered PVendaNr that is on sale and not suspended,
    ''' ordered by code. The query returns the literal 1 as Editou, so every loaded row is flagged
    ''' for the next save. The button is then disabled.
    ''' </summary>
    Private Function AddProdutos(sender As Galdenix.Button) As Boolean
        Dim sqlField As String = "Select PE.ProdutoNr,PD.Codigo,PD.Produto,PrecoCusto,PrecoVenda PrecoVendaA,PrecoVenda,DescontoLimite,Comissao,ComissaoG,ComissaoP,1 Editou
            From ProdutoEmpresa PE Inner Join Produto PD On PD.ProdutoNr=PE.ProdutoNr Where PVendaNr=@PVendaNr And HVenda=1 And Suspenso=0 order by PD.Codigo"
        Dim dtPar As New List(Of SqlClient.SqlParameter)
        ' PVendaNr must hold a number, because CDec throws otherwise.
        dtPar.Add(New SqlClient.SqlParameter("@PVendaNr", CDec(Controls("PVendaNr").Text)))
        FGrade.EnterLeave = False
        FGrade.Rows.Clear()
        Dim dtRecebimento As New DataTable
        '
        Using dA As New SqlClient.SqlDataAdapter(sqlField, SQLConnect)
            dA.SelectCommand.Parameters.AddRange(dtPar.ToArray)
            dA.Fill(dtRecebimento)
        End Using
        '
        Dim dgProdutos As MeGrid.Grid = FGrade
        With dgProdutos
            .Rows.Clear()
            Dim r As Integer = 0
            Dim m As Integer = dtRecebimento.Rows.Count
            Dim n As Integer = .Rows.Count
            If n < m Then .Rows.Add(m - n)

            For Each dr As DataRow In dtRecebimento.Rows
                For Each dct As DataColumn In dtRecebimento.Columns
                    'O Insert faz distinção entre novos itens e itens modificados
                    .Rows(r).Cells(dct.ColumnName).Value = dr(dct)
                Next
                r += 1
            Next
            .Rows.Add()
            FGrade.EnterLeave = True
            ' r equals the number of loaded rows, which is the index of the blank row just added.
            .CurrentCell = FGrade.Item(.FirstDisplayedCell.ColumnIndex, r)
        End With
        dtRecebimento.Rows.Clear()
        dtRecebimento.Dispose()
        '
        CType(sender, Control).Enabled = False
        Return True
    End Function
    Private Sub PreFound(sender As Control)
        CType(Controls("TabelaFound"), Galdenix.Check).Checked = False
    End Sub
    ''' <summary>
    ''' Runs once a PVendaNr is entered, ignoring an empty value. It enables the buttons that share
    ''' the sender's notify value and disables every text box whose relation attribute contains
    ''' Tabela's relation value, which includes Tabela itself. It then enables Suspensa.
    ''' </summary>
    Private Sub TruePVendaNr(sender As TextBox)
        If sender.Text = "" Then Exit Sub
        Dim xeCtrl As XElement = New XElement(XElement.Parse(sender.Tag))
        Dim Buttons As List(Of Galdenix.Button) =
                                            Controls.OfType(Of Galdenix.Button) _
                                            .Where(Function(C) OForm.XETag.Attribute(C, "notify").Contains(xeCtrl.@notify)) _
                                            .ToList
        For Each c As Galdenix.Button In Buttons
            CType(c, Control).Enabled = True
        Next
        Buttons.Clear()
        ' With an empty relation value on Tabela, Contains("") is true for every text box, so all
        ' of them are disabled.
        Dim value As String = OForm.XETag.Attribute(Controls("Tabela"), "relation")
        Dim TextBoxes As List(Of TextBox) = Controls.OfType(Of TextBox) _
                                            .Where(Function(C) OForm.XETag.Attribute(C, "relation").Contains(value)) _
                                            .ToList
        For Each tb As TextBox In TextBoxes
            tb.Enabled = False
        Next
        '
        CType(Controls("Suspensa"), Control).Enabled = True
        '
        Dim boTrue As Boolean = Controls.Item("Tabela").Text <> "" And FGrade.Rows.Count <= 1
        ' Adding products is allowed only with a table name and a grid holding at most its blank
        ' row; for example, Count 1 enables the button, and any loaded product makes Count at
        ' least 2 and disables it.
        Controls.Item("cmdAddProds").Enabled = boTrue
        '
    End Sub
    ''' <summary>
    ''' A Produtos value above zero reloads the rows from the database and checks TabelaFound, so
    ''' saving goes through UpInsItens. Otherwise TabelaFound is cleared and every row with a
    ''' ProdutoNr is flagged, so InsertItens saves the current rows for this company. CDec throws
    ''' when that text is empty.
    ''' </summary>
    Private Function PosPVendaNr(sender As TextBox) As Boolean
        Select Case True
            Case CDec(OForm.XETag.Text(Controls("Produtos"))) > 0
                '
                DataReload()
                CType(Controls("TabelaFound"), Galdenix.Check).Checked = True
            Case Else
                '
                'Marcar Edição da Empresa FromDB como 1
                '
                CType(Controls("TabelaFound"), Galdenix.Check).Checked = False
                ' Only rows with a product are flagged; the blank trailing row is left alone.
                For Each dr As DataGridViewRow In FGrade.Rows
                    If Not CBool(dr.Cells("ProdutoNr").FormattedValue = "") Then dr.Cells("Editou").Value = 1
                Next
        End Select
        '
        Return True
    End Function
    ''' <summary>
    ''' Copies the price being typed, as edited text, into PrecoOriginal, so a manual price becomes
    ''' the value RemoverAjuste restores.
    ''' </summary>
    Private Function PosPrecoVenda(EditValue As String, nRow As Integer, nCol As Integer, Node As Xml.XmlNode) As Boolean
        '
        Dim boTrue = True
        '
        FGrade.CurrentRow.Cells("PrecoOriginal").Value = FGrade.CurrentRow.Cells("PrecoVenda").EditedFormattedValue
        Return boTrue
    End Function
    ''' <summary>
    ''' Builds the columns from the "GRTabelapreco" layout, lets the last visible column take the
    ''' remaining width and adds the first blank row, with EnterLeave off during setup.
    ''' </summary>
    Private Sub InitGrade()
        With FGrade
            .EnterLeave = False
            OGrid.Funcs.XERowColumns(FGrade, "GRTabelapreco", 1, 0)
            ' LastOrDefault gives Nothing when no column is visible, and the next line would then
            ' throw.
            Dim meCol As DataGridViewColumn = .VisibleColumns.LastOrDefault
            meCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            .Rows.Add()
            .EnterLeave = True
        End With
    End Sub
    ''' <summary>
    ''' Applies the percentage in Ajuste to every selected row that has a product; an empty Ajuste
    ''' does nothing. The Controls lookup by key ignores case, so "AJuste" finds the same control.
    ''' </summary>
    Private Function AplicarAjuste(sender As Galdenix.Button) As Boolean
        '
        If Not CBool(Controls.Item("Ajuste").Text = "") Then
            CType(sender, Control).Enabled = False
            FGrade.EnterLeave = False
            '
            Dim vpPerc As Decimal = CDec(Controls.Item("AJuste").Text)
            ' Only SelectedRows are adjusted, so rows must be selected as whole rows.
            For Each dgr As DataGridViewRow In FGrade.SelectedRows
                If Not CBool(dgr.Cells("ProdutoNr").FormattedValue = "") Then
                    ' PrecoOriginal is set only when empty, so repeated adjustments keep the first
                    ' base: 10 raised by 10% twice gives 11 and then 12.10, while PrecoOriginal
                    ' stays 10.
                    If CBool(dgr.Cells("PrecoOriginal").FormattedValue = "") Then dgr.Cells("PrecoOriginal").Value = dgr.Cells("PrecoVenda").Value
                    ' The increase is rounded to SDec.Unitario decimals with midpoint away from
                    ' zero; for example, at 2 decimals, 9.99 with 7.5% adds 0.74925, rounded to
                    ' 0.75, for 10.74. A negative percentage lowers the price.
                    dgr.Cells("PrecoVenda").Value += Decimal.Round(((dgr.Cells("PrecoVenda").Value * vpPerc) / 100), SDec.Unitario, MidpointRounding.AwayFromZero)
                    dgr.Cells("Editou").Value = 1
                End If
            Next
            CType(sender, Control).Enabled = True
        End If
        '
        Return True
    End Function
    ''' <summary>
    ''' Restores PrecoVenda from PrecoOriginal for every row that has both a product and an original
    ''' price. PrecoOriginal is not cleared, so a later adjustment starts again from the same base.
    ''' </summary>
    Private Function RemoverAjuste(sender As Galdenix.Button) As Boolean
        CType(sender, Control).Enabled = False
        FGrade.EnterLeave = False
        '
        For Each dgr As DataGridViewRow In FGrade.Rows
            If Not CBool(dgr.Cells("ProdutoNr").FormattedValue = "") And Not CBool(dgr.Cells("PrecoOriginal").FormattedValue = "") Then
                dgr.Cells("PrecoVenda").Value = dgr.Cells("PrecoOriginal").Value
                ' With the company's stored items (TabelaFound) the prices read are back; rows
                ' of a new table or company are still to be saved.
                dgr.Cells("Editou").Value = If(CType(Controls("TabelaFound"), Galdenix.Check).Checked, 0, 1)
            End If
        Next
        '
        CType(sender, Control).Enabled = True
        Return True
        '
    End Function
    ''' <summary>
    ''' Opens the edit dialog for the button; the result is True only when the button's "return"
    ''' attribute reads "true" afterwards.
    ''' </summary>
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        With New EditControl With {.ShowInTaskbar = False}
            .ShowForm(sender, "")
        End With
        Return OForm.XETag.Attribute(sender, "return") = "true"
    End Function
    ''' <summary>
    ''' Runs from a button on the edit dialog, whose parent form holds the new name in NewValue. The
    ''' new name must differ from the current one by exact text. The new name is put into Tabela,
    ''' and InsertForm stores a new table with every grid row that has a product for the current
    ''' PVendaNr. On failure the previous number and name are put back; on success the form is
    ''' reset.
    ''' </summary>
    Private Function DuplicaTabela(sender As Galdenix.Button) As Boolean
        '
        Dim vrSQL As (Ret As Integer, Msg As String, Err As String) = (0, "", "")
        Dim f As Form = CType(sender, ContainerControl).ParentForm
        '
        If f.Controls.Item("NewValue").Text = Me.Controls("Tabela").Text Then
            MessageBox.Show("Informar nome diferente da Tabela atual.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        Else
            Dim TabelaPrecoNr As String = Me.Controls("TabelaPrecoNr").Text
            Dim nomeAntigo As String = Me.Controls("Tabela").Text
            Me.Controls("Tabela").Text = f.Controls.Item("NewValue").Text
            vrSQL = InsertForm()
            If vrSQL.Msg <> "" Then MessageBox.Show(vrSQL.Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            If vrSQL.Err <> "" Then AGESaveLog(String.Format("{0}-DuplicaTabela", Name), vrSQL.Msg, vrSQL.Err)
            If vrSQL.Ret = 0 Then
                Controls("TabelaPrecoNr").Text = TabelaPrecoNr
                Controls("Tabela").Text = nomeAntigo
            Else
                CancelInput()
            End If
            Return vrSQL.Ret > 0
        End If
    End Function
    ''' <summary>
    ''' Renames the stored table in one batch that first looks for another table with the requested
    ''' name.
    ''' </summary>
    Private Function EditaTabela(sender As Galdenix.Button) As Boolean
        SetUSer()
        Dim f As Form = CType(sender, ContainerControl).ParentForm
        Dim vrSQL As (Ret As Integer, Msg As String, Err As String) = (0, "", "")
        Dim lsCtrls As List(Of Control) =
            New List(Of Control) From {CType(f.Controls.Item("NewValue"), Control),
                                       Me.Controls.Item("TabelaPrecoNr"),
                                       Me.Controls.Item("UserAlt"),
                                       Me.Controls.Item("Atualizado")}
        Dim lsParams As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(lsCtrls, lsParams, False)
        '
        Dim Rename As String = "UPDate TabelaPreco Set Tabela=@NewValue,UserAlt=@UserAlt,Atualizado=@Atualizado Where TabelaPrecoNr=@TabelaPrecoNr"
        ' With no table of that name, the update runs and @@ROWCOUNT is returned as a number;
        ' otherwise the batch returns text naming the number of the table that holds the name. The
        ' search includes the table itself, so renaming to its current name also returns that
        ' text.
        Dim Check As String = String.Format("Declare @ret as Decimal; Select @ret=TabelaPrecoNr From TabelaPreco Where Tabela=@NewValue;
 if @ret Is Null begin {0}{1} SELECT @@ROWCOUNT end else Select Concat('Já existe uma Tabela com este nome(',@ret,').')", Rename, Chr(13))


        Using SQLTrans = SQLConnect.BeginTransaction
            Using cmd As New SqlClient.SqlCommand With {
                     .CommandText = Check,
                     .Connection = SQLConnect,
                     .Transaction = SQLTrans}
                Try
                    cmd.Parameters.AddRange(lsParams.ToArray)
                    Dim o = cmd.ExecuteScalar
                    Select Case True
                        ' A numeric scalar means the rename path ran: the new name is shown and
                        ' stored in the tag attribute "tag"; text means the name was taken and is
                        ' shown as the message.
                        Case IsNumeric(o)
                            vrSQL.Ret = 1
                            Me.Controls.Item("Tabela").Text = f.Controls.Item("NewValue").Text
                            vrSQL.Msg = "Tabela de Preço renomeada com sucesso."
                            OForm.XETag.SetAttribute(Controls("Tabela"), "tag", Controls("Tabela").Text)
                        Case Else
                            vrSQL.Ret = 0
                            vrSQL.Msg = o.ToString
                    End Select


                    SQLTrans.Commit()
                Catch ex As Exception
                    SQLTrans.Rollback()
                    vrSQL.Ret = 0
                    vrSQL.Msg = "Não foi possível Renomear Tabela de Preço."
                    vrSQL.Err = ex.Message
                End Try
            End Using
        End Using
        If vrSQL.Msg <> "" Then MessageBox.Show(vrSQL.Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If vrSQL.Err <> "" Then AGESaveLog(String.Format("{0}-EditaTabela", Text), vrSQL.Msg, vrSQL.Err)
        Return vrSQL.Ret > 0
    End Function
    ''' <summary>
    ''' Sets the defaultvalue attribute of UsuarioNr, UserCad and UserAlt to the current user and
    ''' fills Cadastrado and Atualizado with the current time. Every write calls it first so the
    ''' audit columns are current.
    ''' </summary>
    Private Sub SetUSer()
        Dim cls As String() = New String() {"UsuarioNr", "UserCad", "UserAlt"}
        For Each c As String In cls
            OForm.XETag.SetAttribute(Controls(c), "defaultvalue", keyUserNr.ToString)
        Next
        ' Day, month, year and time to milliseconds; the two fields are read from separate Now
        ' calls.
        Controls.Item("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls.Item("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' Cancelling before EndEdit discards the typed value and then leaves edit mode, so the grid
    ''' keeps the stored value.
    ''' </summary>
    Private Sub ResetCell(obGrid As MeGrid.Grid)
        If Not obGrid.CurrentCell Is Nothing Then
            If obGrid.CurrentCell.IsInEditMode Then
                obGrid.CancelEdit()
                obGrid.EndEdit()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Before closing, the text validation handlers are removed from an active text box so closing
    ''' does not run them, and an open grid editor is cancelled. Returns that text box, or Nothing.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing
        Select Case ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return ActiveControl
            Case GetType(DataGridViewTextBoxEditingControl)
                ResetCell(FGrade)
            Case Else
                'Is ok
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Clears every control inside the button's parent panel and hides the panel.
    ''' </summary>
    Private Function PanelClose(sender As Galdenix.Button) As Boolean
        OForm.Controls.ClearControls(CType(sender, Control).Parent.Controls.OfType(Of Control))
        CType(sender, Control).Parent.Visible = False
        Return True
    End Function
    ''' <summary>
    ''' Any exception while detaching handlers is ignored so that Close always runs.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        '
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        '
        Close()
        Return True
    End Function

End Class
