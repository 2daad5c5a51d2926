' Maintains holiday calendars. Each calendar has a header row in Feriado and day/name rows in
' FeriadoItem, and the grid edits the items. Calendars are created, updated, renamed, duplicated
' and deleted here. Function keys route to save, cancel and delete, and those actions only run
' when the user's permission flags allow them. A save runs in one transaction on the shared
' connection. It creates the header plus every item when no calendar number is loaded; otherwise
' it upserts only the grid rows flagged as edited. Choosing a calendar number reloads the grid
' from FeriadoItem, and the grid always keeps one blank row at the end for new input.
Imports System.ComponentModel
Imports System.Xml.Linq
Imports MeGrid
Imports MeGrid.Grid
Imports System.Data.SqlClient
Imports OForm
Imports OGrid
Imports AGEDeclares
''' <summary>
''' Form-level state: FGrade is resolved in Load and used by nearly every method, and clsAcesso
''' holds the permission flags that gate saving and deleting.
''' </summary>
Public Class Feriados
    Private TTipForm As System.Windows.Forms.ToolTip
    Private FGrade As Grid
    ''' <summary>
    ''' Access row returned by the permission query; Load refuses to open the form when it is
    ''' Nothing.
    ''' </summary>
    Private drAcesso As DataRow
    ''' <summary>
    ''' Permission holder filled by GetAcesso. Its Ler, Gravar and Excluir values decide whether the
    ''' form opens, whether F5 saves, whether F7 deletes and which menu buttons are enabled.
    ''' </summary>
    Private clsAcesso As New AGEClass.Acessocls
    ''' <summary>
    ''' Adds an extended window style bit on top of whatever the base form already requests, leaving
    ''' the other style bits untouched.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cParams As CreateParams = MyBase.CreateParams
            cParams.ExStyle = cParams.ExStyle Or &H2000000
            Return cParams
        End Get
    End Property
    ''' <summary>
    ''' Intercepts keys before the focused control sees them, so function keys act on the form even
    ''' while a grid cell or text box is being edited.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            ' Keys.F1 through Keys.F12 are consecutive enum values, so this range covers F1 to F11
            ' and leaves out F12. Any modifier raises the value past F12, so Shift+F5, for
            ' example, falls through to the default branch.
            Case Keys.F1 <= keyData And keyData < Keys.F12
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            ' Alt+F4 is matched as the combined value and routed through MeClose, so the exit
            ' cleanup runs before the form closes.
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(CType(Controls("MeClose"), Galdenix.Button))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    ''' <summary>
    ''' Dispatches unmodified function keys. F2, F4 and F6 have empty cases and are consumed without
    ''' any action, because Visual Basic Select Case does not fall through.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1 ' HELP
                ' Builds a help search query from the form caption, with spaces turned into '+' so
                ' the words stay separate terms in the query string.
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
                Return
            Case Keys.F3 ' CANCELAR
                CancelInput()
                Return
            Case Keys.F5 ' GRAVAR
                ' Saving happens only when the user's Gravar permission equals exactly 1; any
                ' other value makes F5 do nothing.
                If clsAcesso.Gravar = 1 Then UPDateForm()
                Return
            Case Keys.F7 ' DELETE
                If clsAcesso.Excluir = 1 Then DeleteForm()
                Return
            Case Keys.F2
            Case Keys.F4
            Case Keys.F6
            Case Keys.F11
                ' Acts only when a debugger is attached, so the key has no effect in normal use.
                If Debugger.IsAttached Then
                    ' Apenas para testes durante desenvolvimento.
                    Dim F As New ETL.Programador
                    F.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
                Return
        End Select
    End Sub
    ''' <summary>
    ''' Opening order matters. Permission check first, then the form selector, then the grid lookup.
    ''' SetUSer and InitGrade run next, because both need the grid and the user controls. Handlers
    ''' are attached last.
    ''' </summary>
    Private Sub Feriados_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' When FormAcessos fails, the form closes and Exit Sub stops the rest of Load from
        ' touching a grid that was never set up.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Controls, Me.Name.ToString) Then
            Me.Close()
            Exit Sub
        End If
        ' Searches nested containers too, because the grid named dgdados may sit inside a panel
        ' rather than directly on the form.
        FGrade = CType(Controls.Find("dgdados", True).FirstOrDefault(), Grid)
        SetUSer() : InitGrade()
        ' Cell validation is delegated to a shared grid routine, while data errors are handled
        ' locally.
        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating
        AddHandler FGrade.DataError, AddressOf DG_DataError
    End Sub
    ''' <summary>
    ''' Day-row check that currently accepts every row.
    ''' </summary>
    Private Function LevFeriado(dgr As DataGridViewRow) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Because the event has a handler, the grid does not show its default data-error dialog for
    ''' bad cell values.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Returns the first text cell of the current row whose column is marked nullvalue="0" and
    ''' whose displayed text is empty. Returns Nothing when every required cell is filled.
    ''' </summary>
    Private Function ExistColNullValue(dg As Grid) As DataGridViewCell
        Dim Rl =
            From dc As DataGridViewCell In dg.CurrentRow.Cells
            Where TypeOf dc Is DataGridViewTextBoxCell AndAlso
                XECol.Attribute(dc.OwningColumn, "nullvalue") = "0" And dc.FormattedValue = ""
            Select dc
        Return Rl.FirstOrDefault
    End Function
    ''' <summary>
    ''' Each activation republishes this form's window handle to the MDI parent and re-enables the
    ''' toolbar buttons to match this form's permissions.
    ''' </summary>
    Private Sub Feriados_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        My.Forms.AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
        ' CInt of a Boolean gives -1 for True and 0 for False, so save and delete are passed as -1
        ' when allowed and 0 when denied.
        Aplicacao.MenuBotoes(CInt(clsAcesso.Gravar <> 0), 1, 1, CInt(clsAcesso.Excluir <> 0), 0, 0)
    End Sub
    ''' <summary>
    ''' Clears the form's saved query state, drops the permission object and switches every menu
    ''' button off before disposing, so other forms do not inherit this form's buttons.
    ''' </summary>
    Private Sub Feriados_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(CInt(False), CInt(False), CInt(False), CInt(False), CInt(False), CInt(False))
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' Fills clsAcesso through GetAcesso for this application, form name and user. Access is
    ''' granted only when an access row came back and Ler is positive.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim QSQL As New AGE.QSQL.UserApl
        drAcesso = QSQL.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    ''' <summary>
    ''' Flags the cell's row as edited (Editou = 1), which is the marker UpInsItens and UPDateForm
    ''' use to pick rows to write.
    ''' </summary>
    Private Sub EditRow(ByVal sender As DataGridViewCell)
        sender.DataGridView.Rows(sender.RowIndex).Cells("Editou").Value = 1
    End Sub
    ''' <summary>
    ''' Opens the browse dialog using the XML in the GridStyle control's Tag. After the dialog
    ''' closes, it reads the choice attribute of the Browse element in the sender's Tag and returns
    ''' True only when that attribute is "true".
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim Docx As New XElement(XElement.Parse(Controls("GridStyle").Tag))
        Dim B As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        B.ShowBrowse(sender, Docx, Nothing)
        B.Dispose()
        With New XElement(XElement.Parse(sender.Tag.ToString))
            Return .Element("Browse").Attribute("choice").Value = "true"
        End With
    End Function
    ''' <summary>
    ''' Opens the edit dialog for the button and reports success only when the button's Tag
    ''' attribute "return" equals "true" after the dialog closes.
    ''' </summary>
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        Dim Et As New EditControl With {.ShowInTaskbar = False}
        Et.ShowForm(sender, "")
        Return XETag.Attribute(sender, "return") = "true"
    End Function
    ''' <summary>
    ''' Resets the form through LoadMoment whenever the calendar field is entered, and always lets
    ''' input continue.
    ''' </summary>
    Private Function EPCalendario(sender As TextBox) As Boolean
        OForm.ext.LoadMoment(Me, True)
        Return True
    End Function
    ''' <summary>
    ''' Runs after a calendar number is chosen. It first enables the controls whose notify attribute
    ''' contains the sender's relation value, then disables those matching the sender's own notify
    ''' value. A control matching both therefore ends up disabled.
    ''' </summary>
    Private Function PosCalendarioNr(sender As TextBox) As Boolean
        Dim XetagSender As String = XETag.Attribute(sender, "relation")
        Dim Lc = (From C As Control In Controls.OfType(Of Control)()
        Where XETag.Attribute(C, "notify").Contains(XetagSender))
        For Each C As Control In Lc.ToList
            C.Enabled = True
        Next
        Dim Xetagnotify As String = XETag.Attribute(sender, "notify")
        Dim Oc = (From C As Control In Controls.OfType(Of Control)()
        Where XETag.Attribute(C, "notify").Contains(Xetagnotify))
        For Each C As Control In Oc.ToList
            C.Enabled = False
        Next
        ' The grid is refilled from FeriadoItem for the chosen calendar before focus is tracked.
        DataReload()
        ' Stores the handle of the grid's active editor in the sender's Tag so focus can be
        ' returned to that editor.
        If FGrade.EditingControl IsNot Nothing Then XETag.SetAttribute(sender, "focusfound", CStr(CInt(FGrade.EditingControl.Handle)))
        Return True
    End Function
    ''' <summary>
    ''' Validates a typed day. It rejects a date already shown in the grid. When the day already
    ''' exists in the database for the loaded calendar, it fills the row with the stored holiday and
    ''' Editou = 0.
    ''' </summary>
    Private Function PosDia(sender As Control,
              dgr As DataGridViewRow) As Boolean
        Dim Ret As Boolean = True
        ' Compares formatted text, so a duplicate is found only when the typed text matches the
        ' grid's display format of the date.
        Dim Row = (From dc As DataGridViewRow In FGrade.Rows
                   Where dc.Cells("Dia").FormattedValue = sender.Text).
                  FirstOrDefault
        If Row IsNot Nothing Then Return False
        ' With no calendar number loaded there is nothing stored to look up, so any day not
        ' already in the grid is accepted.
        If Controls("CalendarioNr").Text = "" Then Return True
        Dim StrSQL As String =
            "Select Feriado,0 Editou From FeriadoItem Where CalendarioNr=@CalendarioNr And Dia=@Dia"
        Dim LisParameters As New List(Of SqlParameter)
        LisParameters.Add(New SqlParameter("@CalendarioNr", CDec(Controls("CalendarioNr").Text)))
        LisParameters.Add(New SqlParameter("@Dia", CDate(sender.Text)))
        Dim oDt As New DataTable
        Using oDa As New SqlDataAdapter(StrSQL, ETL.Global.SQLConnect)
            oDa.SelectCommand.Parameters.AddRange(LisParameters.ToArray)
            oDa.Fill(oDt)
        End Using
        ' A day found in the database is loaded unmarked (Editou 0), so a save will not rewrite it
        ' unless the user then edits it.
        If oDt.Rows.Count > 0 Then
            dgr.Cells("Exclui").Value = False
            dgr.Cells("Dia").Value = CDate(sender.Text)
            dgr.Cells("Feriado").Value = oDt.Rows.Item(0).Item("Feriado")
            dgr.Cells("Editou").Value = oDt.Rows.Item(0).Item("Editou")
        End If
        Return Ret
    End Function
    ''' <summary>
    ''' Rejects an empty holiday name. When the edited row is the last row in the grid, a new blank
    ''' row is appended so there is always a spare line for the next entry.
    ''' </summary>
    Private Function PosFeriado(sender As Control,
              dgr As DataGridViewRow) As Boolean
        If sender.Text = "" Then Return False
        If FGrade.Rows.Count - 1 = dgr.Index Then
            FGrade.Rows.Add()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Cancels any pending cell edit first, so the grid does not commit a half-typed value while it
    ''' is being cleared. It then empties the grid down to one blank row, resets the form and puts
    ''' focus on the calendar number.
    ''' </summary>
    Private Sub CancelInput()
        ResetCell(FGrade)
        CleardtDados()
        OForm.ext.LoadMoment(Me, True)
        Controls("CalendarioNr").Focus()
    End Sub
    ''' <summary>
    ''' Returns True when a required text box is empty; True here means the form is not ready to
    ''' save. The first empty box gets a message and the focus.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim Rt As Boolean = False
        ' Collects the text boxes whose Tag marks them nullvalue="0", which is how required fields
        ' are declared.
        Dim TXTNull =
            XETag.ControlsEntry(Controls.OfType(Of TextBox)(),
                                                 New List(Of Control),
                                                 {"TextBox"},
                                                 "nullvalue", {"0"}, "[")
        Dim Rl = (From X As Control In TXTNull
                  Where X.Text = "").FirstOrDefault()
        Rt = Rl IsNot Nothing
        If Rt Then
            MessageBox.Show("Necessário informar.", XETag.Caption(Rl))
            AGEControls.SetFocusFound(Rl)
        End If
        Return Rt
    End Function
    ''' <summary>
    ''' Returns False only when the focused text box fails its validation, and in that case restores
    ''' its text from the Tag attribute "tag". A dirty grid editor keeps the focus so its pending
    ''' value is not lost.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim Ret As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType Is GetType(TextBox)
                Ret = OForm.Funcs.VDActiveControl(CType(Me.ActiveControl, TextBox))
                If Not Ret Then Me.ActiveControl.Text = XETag.Attribute(Me.ActiveControl, "tag")
            Case Me.ActiveControl.GetType Is GetType(DataGridViewTextBoxEditingControl)
                If FGrade.IsCurrentCellDirty Then Me.ActiveControl.Focus()
            Case Else
        End Select
        Return Ret
    End Function
    ''' <summary>
    ''' Select Case True stops at the first condition that holds. Cases with empty bodies leave Ret
    ''' False, so only the Else branch reports the entry as valid.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        If Not DBSQL.Funcs.CheckConnect() Then Return False
        Dim Ret As Boolean = False
        ' The order of checks is connection, focused control, required form fields, then the first
        ' grid row.
        Select Case True
            Case Not VDActiveControl()
            Case ExistNullValue()
            ' At least the first grid row must have both a day and a holiday name. Example: a
            ' calendar whose only row lacks a name fails here.
            Case _
                {"Dia", "Feriado"}.Any(Function(X) FGrade.Rows.Item(0).Cells(X).FormattedValue = "")
            Case Else
                Ret = True
        End Select
        Return Ret
    End Function
    ''' <summary>
    ''' Save entry point. It stamps the user and time, counts the rows flagged as edited and then
    ''' picks an action. The result is 0 on failure and positive on success, and a positive result
    ''' clears the form.
    ''' </summary>
    Private Function UPDateForm() As Integer
        Dim Params As (Retorno As Integer, MsgRet As String, LogMsg As String) = (0, "", "")
        SetUSer()
        Dim nItens = (From x In FGrade.Rows
                      Let r = CType(x, DataGridViewRow)
                      Where r.Cells("Editou").FormattedValue = "1").Count
        ' With no edited rows, the save counts as done and skips validation. Otherwise, an empty
        ' calendar number means a new calendar (InsertForm), and a filled one means upserting the
        ' edited items (UpInsItens).
        Select Case True
            Case nItens = 0
                Params.Retorno = 1
            Case Not VDDataEntry()
                Return Params.Retorno
            Case Controls("CalendarioNr").Text = ""
                Params = InsertForm()
            Case Else
                Params = UpInsItens()
        End Select
        ' Technical error text goes only to the log; the user sees the friendlier MsgRet.
        If Params.LogMsg <> "" Then DGCodes.AGESaveLog($"{Name}-UPDateForm", Params.MsgRet, Params.LogMsg)
        If Params.MsgRet <> "" Then MessageBox.Show(Params.MsgRet, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If Params.Retorno > 0 Then CancelInput()
        Return Params.Retorno
    End Function
    ''' <summary>
    ''' Writes every edited grid row to FeriadoItem as an update-or-insert inside one transaction.
    ''' The returned tuple carries the affected-row count, the user message and the log text.
    ''' </summary>
    Private Function UpInsItens() As (Retorno As Integer, MsgRet As String, LogMsg As String)
        Dim rt As (Retorno As Integer, MsgRet As String, LogMsg As String) = (0, "", "")
        Dim oLisControls As New List(Of Control) From
            {
            Controls("CalendarioNr"),
            Controls("UserCad"),
            Controls("Cadastrado"),
            Controls("UserAlt"),
            Controls("Atualizado")
        }
        Dim LisParameters As New List(Of SqlParameter)
        ' Builds parameters from the calendar number and the audit controls; these are added again
        ' to each row's command.
        DBSQL.Funcs.CtrlsParameters(oLisControls, LisParameters, False)
        Dim StrInsert As String =
                "Insert Into FeriadoItem(CalendarioNr,UserCad,Cadastrado,"
        Dim StrValues As String =
                ") Values(@CalendarioNr,@UserCad,@Cadastrado,"
        Dim StrUPDate As String =
                "UPDate FeriadoItem Set UserAlt=@UserAlt,Atualizado=@Atualizado,"
        Dim StrWhere As String =
            " Where CalendarioNr=@CalendarioNr And Dia=@Dia"
        ' Only grid columns selected for insert supply column names and values, so the SQL matches
        ' the grid layout.
        Dim LCols = OGrid.Funcs.SelectCols(FGrade, "insert", {".tb-", ".tb+"}).ToList
        For Each C In LCols
            StrInsert &= C.Name & ","
            StrValues &= "@" & C.Name & ","
            StrUPDate &= $"{C.Name}=@{C.Name},"
        Next
        ' Trailing commas are removed and the values list is closed with ')'. The insert text and
        ' the values text are joined later, inside the final batch.
        StrInsert = StrInsert.TrimEnd(CChar(",")) : StrValues = StrValues.TrimEnd(CChar(",")) & ")"
        StrUPDate = StrUPDate.TrimEnd(CChar(","))
        ' One batch per row: if the calendar/day pair exists, it updates the name columns and the
        ' audit fields; otherwise it inserts with the creation audit fields.
        Dim StrSQL As String = $"if Exists(Select 1 From FeriadoItem{StrWhere}){vbCr} {StrUPDate}{StrWhere}{vbCr} else {vbCr}{StrInsert}{StrValues}"
        ' Skips the trailing blank row. Example: 4 rows with the last lacking Dia gives xRows = 2,
        ' so rows 0 to 2 are processed.
        Dim xRows As Integer = FGrade.RowCount - 1
        If {"Dia", "Feriado"}.
            Any(Function(X) FGrade.Rows.Item(xRows).Cells(X).FormattedValue = "") Then
            xRows -= 1
        End If
        ' Every row shares one transaction, so a single failed row rolls back all rows written in
        ' this save.
        Using SQLTRS As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Try
                Dim oCmd As New SqlCommand With {
                    .CommandText = StrSQL,
                    .Connection = ETL.Global.SQLConnect,
                    .Transaction = SQLTRS
                }
                Using cmd = oCmd
                    For Idx = 0 To xRows
                        Dim dgr As DataGridViewRow =
                            FGrade.Rows(Idx)
                        ' Rows loaded from the database or left untouched keep Editou 0 and are
                        ' skipped.
                        If dgr.Cells("Editou").FormattedValue <> "1" Then Continue For
                        ' Parameters are rebuilt for every row and cleared after execution,
                        ' because the same command object is reused.
                        cmd.Parameters.AddRange(LisParameters.ToArray)
                        For Each dr In LCols
                            cmd.Parameters.AddWithValue($"@{dr.Name}", dgr.Cells(dr.Name).Value)
                        Next
                        rt.Retorno = cmd.ExecuteNonQuery
                        cmd.Parameters.Clear()
                        ' A batch that affects no rows counts as failure. The DataException
                        ' carries the holiday name for the user message and triggers the rollback.
                        If rt.Retorno = 0 Then Throw New AGEClass.DataException($"Não foi possível gravar Feriado {dgr.Cells("Feriado").FormattedValue}")
                    Next
                End Using
                SQLTRS.Commit()
            Catch ex As AGEClass.DataException
                Dim Err As AGEClass.DataException = ex
                SQLTRS.Rollback()
                rt.Retorno = 0
                rt.MsgRet = Err.Message
            Catch ex As Exception
                Dim Err As Exception = ex
                SQLTRS.Rollback()
                rt.Retorno = 0
                rt.LogMsg = Err.Message
                rt.MsgRet = "Não foi possível gravar Feriado(s)."
            End Try
        End Using
        Return rt
    End Function
    ''' <summary>
    ''' Creates a new calendar header and inserts every non-blank grid row as its items in one
    ''' transaction, whether or not the row is flagged as edited. The new calendar number appears in
    ''' the success message.
    ''' </summary>
    Private Function InsertForm() As (Retorno As Integer, MsgRet As String, LogMsg As String)
        Dim rt As (Retorno As Integer, MsgRet As String, LogMsg As String) = (0, "", "")
        Dim oLisControls As New List(Of Control) From
            {
            Controls("Calendario"),
            Controls("UserCad"),
            Controls("Cadastrado")
        }
        Dim NewDec As Object, StrNew As Boolean
        Dim LisParameters As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(oLisControls, LisParameters, False)
        ' After the insert, the batch returns SCOPE_IDENTITY as the new calendar number.
        Dim StrSQL As String =
                "Insert Into Feriado(Calendario,UserCad,Cadastrado) Values(@Calendario,@UserCad,@Cadastrado) Select SCOPE_IDENTITY() ret"  ' Calendario -> Está retornando ret
        ' If the name is already taken, the batch returns a text message in ret instead of a
        ' number; the code below tells the two apart.
        Dim StrInsert As String =
                String.Format(
            "if Exists(Select 1 From Feriado Where Calendario=@Calendario){0} Select 'Calendário já cadastrado.' ret else {1}",
            vbCr, StrSQL
            )
        ' Item inserts reuse the creation audit controls. The new calendar number is added as a
        ' parameter once the header exists.
        Dim oLP2 As New List(Of Control) From
            {
            Controls("UserCad"),
            Controls("Cadastrado")
        }
        Dim LisParameters2 As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(oLP2, LisParameters2, False)
        Dim LP3 As New List(Of SqlParameter)
        Dim StrInsert2 As String =
                "Insert Into FeriadoItem(CalendarioNr,"
        Dim StrValues2 As String =
                ") Values(@CalendarioNr,"
        Dim LCols = OGrid.Funcs.SelectCols(FGrade, "insert", {".tb-", ".tb+"}).ToList
        For Each C In LCols
            StrInsert2 &= C.Name & ","
            StrValues2 &= "@" & C.Name & ","
        Next
        StrInsert2 = StrInsert2.TrimEnd(CChar(",")) : StrValues2 = StrValues2.TrimEnd(CChar(",")) & ")"
        ' Same trailing blank-row rule as UpInsItens: the last row is excluded when its day or
        ' name is empty.
        Dim xRows As Integer = FGrade.RowCount - 1
        If {"Dia", "Feriado"}.
            Any(Function(X) FGrade.Rows.Item(xRows).Cells(X).FormattedValue = "") Then
            xRows -= 1
        End If
        Using SQLTRS As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
            Try
                Dim oCmd As New SqlCommand With {
                    .CommandText = StrInsert,
                    .Connection = ETL.Global.SQLConnect,
                    .Transaction = SQLTRS
                }
                Using cmd = oCmd
                    cmd.Parameters.AddRange(LisParameters.ToArray)
                    NewDec = cmd.ExecuteScalar
                    StrNew = True
                    ' Select Case with a True selector runs the first case whose expression is
                    ' True. A numeric result means the header was inserted; Nothing means no
                    ' result; any other value is the duplicate-name text.
                    Select Case StrNew
                        Case IsNumeric(NewDec)
                            rt.MsgRet = $"Calendário gravado com o número {NewDec.ToString}."
                            rt.Retorno = 1
                            ' The new number becomes the @CalendarioNr parameter shared by every
                            ' item insert.
                            LisParameters2.Add(New SqlParameter("@CalendarioNr", CDec(NewDec)))
                            Dim oCmd2 As New SqlCommand With {
                            .CommandText = StrInsert2 & StrValues2,
                            .Connection = ETL.Global.SQLConnect,
                            .Transaction = SQLTRS
                        }
                            Using cmd2 = oCmd2
                                ' Row parameters are added before each execution and cleared after
                                ' it, so each row's values do not pile up on the reused command.
                                For Idx2 = 0 To xRows
                                    cmd2.Parameters.AddRange(LisParameters2.ToArray)
                                    Dim dgr As DataGridViewRow =
                                        FGrade.Rows(Idx2)
                                    For Each dr In LCols
                                        cmd2.Parameters.AddWithValue($"@{dr.Name}", dgr.Cells(dr.Name).Value)
                                    Next
                                    rt.Retorno = cmd2.ExecuteNonQuery
                                    cmd2.Parameters.Clear()
                                    If rt.Retorno = 0 Then Throw New AGEClass.DataException($"Não foi possível inserir Feriado {dgr.Cells("Feriado").FormattedValue}")
                                Next
                            End Using
                        Case NewDec Is Nothing
                            rt.Retorno = 0
                            Throw New AGEClass.DataException("Não foi possível gravar Feriado(InsertForm).")
                        ' Shows the duplicate-name text returned by the batch as the user message
                        ' and rolls back.
                        Case Else
                            rt.Retorno = 0
                            Throw New AGEClass.DataException(NewDec.ToString)
                    End Select
                    ' The commit happens only on the numeric branch, because the other branches
                    ' throw before reaching it.
                    SQLTRS.Commit()
                End Using
            Catch ex As AGEClass.DataException
                Dim Err As AGEClass.DataException = ex
                SQLTRS.Rollback()
                rt.Retorno = 0
                rt.MsgRet = Err.Message
            Catch ex As Exception
                Dim Err As Exception = ex
                SQLTRS.Rollback()
                rt.Retorno = 0
                rt.LogMsg = Err.Message
                rt.MsgRet = "Não foi possível gravar Feriado."
            End Try
        End Using
        Return rt
    End Function
    ''' <summary>
    ''' Deletes the whole loaded calendar after confirmation, items first and then the header.
    ''' Nothing happens when no calendar number is loaded or the user answers No.
    ''' </summary>
    Private Sub DeleteForm()
        Select Case True
            Case Controls("CalendarioNr").Text = ""
                ActiveControl.Focus()
            Case MessageBox.Show("Confirma a exclusão do Calendário?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbNo
                ActiveControl.Focus()
            Case Else
                Dim RowAnt As (Row As String, Notice As String) = ("", "")
                Dim StrSQL As String =
                    $"Delete From FeriadoItem Where CalendarioNr=@CalendarioNr{vbCr} Delete From Feriado Where CalendarioNr=@CalendarioNr"
                Dim LisParameters As New List(Of SqlParameter)
                LisParameters.Add(New SqlParameter("@CalendarioNr", CDec(Controls("CalendarioNr").Text)))
                ' Dependency check: if a PVenda row uses this calendar, the query returns a
                ' message naming that company.
                Dim LstTbl As New ArrayList From {
                    "Select Top 1 Concat('Empresa ',NomeCurto,', possuí esse Calendário') ret From PVenda Where CalendarioNr=@CalendarioNr"
                }
                ' DeleteRow receives the dependency checks and the delete statements. A non-empty
                ' Row in its result blocks the delete and is shown to the user; Notice is only
                ' logged.
                RowAnt = DBSQL.Funcs.DeleteRow(LstTbl, StrSQL, LisParameters)
                If RowAnt.Notice <> "" Then DGCodes.AGESaveLog($"{Name}-DeleteForm", RowAnt.Notice, "")
                If RowAnt.Row <> "" Then
                    MessageBox.Show(RowAnt.Row, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    ActiveControl.Focus() : Return
                End If
                ' After a successful delete, the form is reset for new input.
                CancelInput()
        End Select
    End Sub
    ''' <summary>
    ''' Handles ticking a row's delete checkbox. For a saved calendar, it deletes that day in the
    ''' database, updates the header audit fields and then removes the row from the grid. For an
    ''' unsaved calendar, it only removes the row.
    ''' </summary>
    Private Sub RemoveRow(ByVal sender As DataGridViewCheckBoxCell,
                          ByVal dgr As DataGridViewRow)
        ' Unticking the checkbox does nothing.
        If Not sender.Value Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect() Then Return
        ' Incomplete rows, such as the trailing blank row, cannot be removed.
        If {"Dia", "Feriado"}.Any(Function(X) dgr.Cells(X).FormattedValue = "") Then
            Exit Sub
        End If
        Dim xCol As Integer
        If Controls("CalendarioNr").Text <> "" Then
            ' The grid keeps a blank row at the end, so a count of 2 means one real holiday.
            ' Removing it is refused so a saved calendar never ends up with no items.
            If FGrade.Rows.Count < 3 Then
                MessageBox.Show($"Limite de Remoção de Linhas atingido.{vbCr}Solicite exclusão do Calendário.{vbCr}Isso irá evitar que o Calendário fique 'orfão' de Feriados.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' The dialog defaults to No. Declining unticks the box and refreshes the editor so the
            ' checkbox shows the restored value.
            If MessageBox.Show("Confirma a exclusão do Feriado?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = vbNo Then
                sender.Value = False : FGrade.RefreshEdit() : Exit Sub
            End If
            SetUSer()
            Dim Params As (Retorno As Integer, MsgRet As String, LogMsg As String) = (0, "", "")
            Dim oLc As New List(Of Control) From
                {
                Controls("CalendarioNr"),
                Controls("UserAlt"),
                Controls("Atualizado")
            }
            Dim LPar As New List(Of SqlParameter)
            DBSQL.Funcs.CtrlsParameters(oLc, LPar, False)
            LPar.Add(New SqlParameter("@Dia", dgr.Cells("Dia").Value))
            Dim StrDelItem As String =
                        $"UPDate Feriado Set UserAlt=@UserAlt,Atualizado=@Atualizado Where CalendarioNr=@CalendarioNr"
            Dim StrSQL As String =
                        $"Delete From FeriadoItem Where CalendarioNr=@CalendarioNr And Dia=@Dia"
            ' The item delete and the header audit update share one transaction. If the delete
            ' affects no rows, the update never runs and the transaction rolls back.
            Using SQLTRS = ETL.Global.SQLConnect.BeginTransaction
                Dim Comando As New SqlCommand With {
                    .CommandText = StrSQL,
                    .Connection = ETL.Global.SQLConnect,
                    .Transaction = SQLTRS
                }
                Using Cmd = Comando
                    Try
                        Cmd.Parameters.AddRange(LPar.ToArray)
                        Params.Retorno = Cmd.ExecuteNonQuery
                        If Params.Retorno > 0 Then
                            Cmd.CommandText = StrDelItem
                            Params.Retorno = Cmd.ExecuteNonQuery
                            If Params.Retorno = 0 Then Throw New AGEClass.DataException("Não foi possível Atualizar Calendário.")
                        Else
                            Throw New AGEClass.DataException("Não foi possível Excluir Feriado.")
                        End If
                        SQLTRS.Commit()
                    Catch ex As AGEClass.DataException
                        Dim Err As AGEClass.DataException = ex
                        SQLTRS.Rollback()
                        Params.Retorno = 0
                        Params.MsgRet = Err.Message
                    Catch ex As Exception
                        Dim Err As Exception = ex
                        SQLTRS.Rollback()
                        Params.Retorno = 0
                        Params.LogMsg = Err.Message
                        Params.MsgRet = "Não foi possível Atualizar Calendário."
                    End Try
                End Using
            End Using
            If Params.MsgRet <> "" Then MessageBox.Show(Params.MsgRet, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            If Params.LogMsg <> "" Then DGCodes.AGESaveLog($"{Name}-RemoveRow", Params.MsgRet, Params.LogMsg)
            ' On any database failure, the row stays in the grid so the grid and the table stay in
            ' sync.
            If Params.Retorno = 0 Then Exit Sub
        End If
        ' The column index is saved before removal, so the new current row can be selected in that
        ' same column.
        xCol = FGrade.CurrentCell.ColumnIndex
        ' EnterLeave is switched off before the row is removed, and LeaveCell is set once the
        ' removal is done.
        FGrade.EnterLeave = False
        FGrade.Rows.Remove(dgr)
        FGrade.LeaveCell = True
        FGrade.CurrentCell = FGrade.Item(xCol, FGrade.CurrentRow.Index)
        FGrade.CurrentCell.Selected = True
        FGrade.Focus()
    End Sub
    ''' <summary>
    ''' Leaves the grid with exactly one blank row, the state new input expects.
    ''' </summary>
    Private Sub CleardtDados()
        FGrade.EnterLeave = False
        FGrade.Rows.Clear() : FGrade.Rows.Add()
    End Sub
    ''' <summary>
    ''' Loads the items of the calendar in CalendarioNr, ordered by day. Exclui and Editou come back
    ''' as 0, so the rows start unticked and unedited.
    ''' </summary>
    Private Sub DataReload()
        Dim StrSQL As String =
            "Select cast(0 as bit) Exclui,Dia,Feriado,0 Editou From FeriadoItem Where CalendarioNr=@CalendarioNr Order By Dia"
        Dim oLisControls As New List(Of Control) From
            {
                Controls("CalendarioNr")
            }
        Dim LisParameters As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(oLisControls, LisParameters, False)
        FGrade.EnterLeave = False
        Dim oDt As New DataTable
        Using oDa As New SqlDataAdapter(StrSQL, ETL.Global.SQLConnect)
            oDa.SelectCommand.Parameters.AddRange(LisParameters.ToArray)
            oDa.Fill(oDt)
        End Using
        With FGrade
            .Rows.Clear()
            Dim Idx As Integer = 0
            Dim Rws = oDt.Rows, Cls = oDt.Columns, GDados = .Rows
            Dim ColRws As Integer = Rws.Count
            Dim GridRws As Integer = .Rows.Count
            ' Adds only as many rows as are missing. Example: 5 items after the clear leave 0 grid
            ' rows, so 5 are added; one blank row is then appended, giving 6.
            If GridRws < ColRws Then .Rows.Add(ColRws - GridRws)
            For Each dr As DataRow In Rws
                For Each DC As DataColumn In Cls
                    ' Query columns are copied into grid cells by name, so the grid must have
                    ' columns named Exclui, Dia, Feriado and Editou.
                    GDados(Idx).Cells(DC.ColumnName).Value = dr.Item(DC)
                Next
                Idx += 1
            Next
            FGrade.Rows.Add()
            FGrade.EnterLeave = True
            ' Idx now equals the number of loaded items, which is the index of the appended blank
            ' row, so the cursor lands ready for a new holiday.
            .CurrentCell = FGrade.Item(.FirstDisplayedCell.ColumnIndex, Idx)
        End With
    End Sub
    ''' <summary>
    ''' Builds the grid columns from the GRFeriados layout, makes the last visible column fill the
    ''' remaining width and adds the first blank row.
    ''' </summary>
    Private Sub InitGrade()
        With FGrade
            .EnterLeave = False
            OGrid.Funcs.XERowColumns(FGrade, "GRFeriados", 1, 0)
            With .VisibleColumns.LastOrDefault
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            End With
            .Rows.Add()
            .EnterLeave = True
        End With
    End Sub
    ''' <summary>
    ''' Puts the current user number into both user fields, as their text and as the Tag
    ''' defaultvalue, and stamps both timestamps with millisecond precision. Every save or removal
    ''' calls this first, so the audit parameters are current.
    ''' </summary>
    Private Sub SetUSer()
        For Each Ctl In {"UserCad", "UserAlt"}
            XETag.SetAttribute(Controls(Ctl), "defaultvalue", ETL.Global.keyUserNr.ToString)
            Controls(Ctl).Text = CStr(ETL.Global.keyUserNr)
        Next
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' Discards the current cell's pending edit, if any, and leaves edit mode. Does nothing when
    ''' there is no current cell.
    ''' </summary>
    Private Sub ResetCell(ByVal obGrid As Grid)
        With obGrid
            If .CurrentCell Is Nothing Then Exit Sub
            If .CurrentCell.IsInEditMode Then
                .CancelEdit()
                .EndEdit()
            End If
        End With
    End Sub
    ''' <summary>
    ''' True while the calendar name is empty.
    ''' </summary>
    Private Function ReleasedgDados() As Boolean
        Select Case True
            Case Controls("Calendario").Text = ""
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Returns True when the calendar name is empty, or when the row is missing its day or holiday
    ''' name. A complete row on a named calendar returns False.
    ''' </summary>
    Private Function ReleaseDel(sender As DataGridViewRow) As Boolean
        Dim Ret As Boolean = ReleasedgDados()
        Select Case True
            Case Ret
            Case _
                {"Dia", "Feriado"}.Any(Function(X) sender.Cells(X).FormattedValue = "")
                Return True
            Case Else
                Ret = False
        End Select
        Return Ret
    End Function
    ''' <summary>
    ''' True only while the calendar name is empty.
    ''' </summary>
    Private Function ReleaseDia(sender As DataGridViewRow) As Boolean
        Select Case True
            Case ReleasedgDados()
            Case Else
                Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Saves the loaded grid items under a new calendar. The name comes from the NewValue control
    ''' on the button's form, and InsertForm is reused to do the inserts. On failure the previous
    ''' number and name are put back; on success the form is reset.
    ''' </summary>
    Private Function DuplicaCalendario(sender As Galdenix.Button) As Boolean
        Dim Params As (Retorno As Integer, MsgRet As String, LogMsg As String) = (0, "", "")
        Dim Fr As Form = sender.ParentForm()
        Dim xLast As String = Controls("CalendarioNr").Text
        Dim xCalJanter As String = Controls("Calendario").Text
        ' InsertForm reads the name from the Calendario control, so the new name is placed there
        ' before the call.
        Controls("Calendario").Text = Fr.Controls("NewValue").Text
        Params = InsertForm()
        If Params.MsgRet <> "" Then MessageBox.Show(Params.MsgRet, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If Params.LogMsg <> "" Then DGCodes.AGESaveLog($"{Name}-DuplicaFeriado", Params.MsgRet, Params.LogMsg)
        Select Case Params.Retorno
            Case 0
                Controls("CalendarioNr").Text = xLast
                Controls("Calendario").Text = xCalJanter
            Case Else
                CancelInput()
        End Select
        Return Params.Retorno > 0
    End Function
    ''' <summary>
    ''' Renames the loaded calendar to the value in the NewValue control of the button's form and
    ''' updates the change audit fields in one transaction. Zero affected rows counts as failure.
    ''' </summary>
    Private Function EditaCalendario(sender As Galdenix.Button) As Boolean
        SetUSer()
        Dim Params As (Retorno As Integer, MsgRet As String, LogMsg As String) = (0, "", "")
        Dim Fr As Form = sender.ParentForm()
        ' The SQL placeholders carry the same names as these controls: @CalendarioNr, @NewValue,
        ' @UserAlt and @Atualizado.
        Dim oLisControls As New List(Of Control) From
            {
            Controls("CalendarioNr"),
            Fr.Controls("NewValue"),
            Controls("UserAlt"),
            Controls("Atualizado")
        }
        Dim LisParameters As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(oLisControls, LisParameters, False)
        Dim StrSQL As String =
            "Update Feriado Set Calendario=@NewValue,UserAlt=@UserAlt,Atualizado=@Atualizado Where CalendarioNr=@CalendarioNr"
        Using SQLTRS = ETL.Global.SQLConnect.BeginTransaction
            Try
                Dim Comando As New SqlCommand With {
                        .CommandText = StrSQL,
                        .Connection = ETL.Global.SQLConnect,
                        .Transaction = SQLTRS
                    }
                Using Cmd = Comando
                    Cmd.Parameters.AddRange(LisParameters.ToArray)
                    Params.Retorno = Cmd.ExecuteNonQuery
                    If Params.Retorno = 0 Then Throw New AGEClass.DataException("Não foi possível editar Calendário")
                End Using
                SQLTRS.Commit()
            Catch ex As AGEClass.DataException
                Dim Err As AGEClass.DataException = ex
                SQLTRS.Rollback()
                Params.Retorno = 0
                Params.MsgRet = Err.Message
            Catch ex As Exception
                Dim Err As Exception = ex
                SQLTRS.Rollback()
                Params.Retorno = 0
                Params.LogMsg = Err.Message
                Params.MsgRet = "Não foi possível editar Calendário."
            End Try
        End Using
        If Params.MsgRet <> "" Then MessageBox.Show(Params.MsgRet, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        If Params.LogMsg <> "" Then DGCodes.AGESaveLog($"{Name}-EditaFeriado", Params.MsgRet, Params.LogMsg)
        ' The on-screen name is changed only after the database update succeeds.
        If Params.Retorno > 0 Then Controls("Calendario").Text = Fr.Controls("NewValue").Text
        Return Params.Retorno > 0
    End Function
    ''' <summary>
    ''' Prepares the focused control for closing. A text box loses its validation handlers so
    ''' closing does not trigger validation, and a grid editor has its pending edit cancelled.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then
            Return Nothing
        End If
        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Me.ActiveControl
            Case GetType(DataGridViewTextBoxEditingControl)
                ResetCell(FGrade)
            Case Else
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Runs the exit preparation and ignores any error it raises, so the form always closes and the
    ''' result is always True.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        Me.Close()
        Return True
    End Function
End Class
