' A Windows Forms form that lists the closed reconciliation periods (rows of BancoConciliacao) for
' one bank account and lets the user delete a period. On load it checks the user's read
' permission, builds the controls, and binds the grid to dtDados. PosContaBancaria fills dtDados
' through DataReload, and the Clear/ClearGrid paths empty it. RemoveRow deletes one day inside a
' transaction and removes the bound row only after the delete commits. ProcessCmdKey routes
' function keys to TeclasAcao, and closing the form releases the table and resets the menu
' buttons.
Imports LandeDor
Imports MeGrid
Imports FragsComps
Imports CButtonLib
Imports Galdenix
Imports OForm.Funcs
Imports DBSQL.Funcs
Imports ETL.[Global]

Public Class FechBancario

    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    Private dtDados As New DataTable
    Private FGrade As Grid
    Private drAcesso As DataRow
    Private clsAcesso As New AGEClass.Acessocls

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim Parms As CreateParams = MyBase.CreateParams
            ' Adds the WS_EX_COMPOSITED extended style, so the form and its child controls paint
            ' double-buffered and flicker less.
            Parms.ExStyle = Parms.ExStyle Or &H2000000
            Return Parms
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Covers F1 through F11; F12 fails the strict comparison and goes to the base handler.
        ' Alt+F4 never matches here, because the Alt flag (262144) plus F4 (115) far exceeds F12
        ' (123).
        If keyData >= Keys.F1 And keyData < Keys.F12 Then
            TeclasAcao(keyData) : Return True
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = (Keys.F4 Or Keys.Alt) Then
            MeClose(Controls("MeClose")) : Return True   '<<< Bloqueia <Alt + F4> >>>
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            ' Opens a support search using the form caption as the term, with spaces turned into
            ' '+'.
            Case Keys.F1 : Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" &
                                         Replace(Text, " ", "+"))
            Case Keys.F3 : CancelInput()
            Case Keys.F11
                ' This helper form is created only while a debugger is attached.
                If Debugger.IsAttached Then
                    Dim fPG As New ETL.Programador
                    fPG.Controls("DDE").Text = Me.Name & "," & Name & ","
                End If
        End Select
    End Sub

    Private Sub FechBancario_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Publishes this form's window handle, as text, in the MDI parent's DDE control each time
        ' the form becomes active.
        AGEMDI.DDE.Text = Handle
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    Private Sub FechBancario_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Cleanup runs in this order: drop the form query, clear error marks, empty and dispose
        ' dtDados, zero all menu buttons, then dispose the form.
        OForm.Funcs.DelFormquery(Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing : clsAcesso = Nothing
        dtDados.Rows.Clear() : dtDados.Dispose()
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    Private Function FormAcessos() As Boolean
        Dim Query As New QSQL.UserApl()
        ' GetAcesso returns the permission row for this application, form name and user, and fills
        ' clsAcesso.
        drAcesso = Query.GetAcesso(AGEClass.APLcls.APLNr, Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        ' Access is granted only when a permission row exists and its Ler value is above zero.
        Return If(drAcesso IsNot Nothing And clsAcesso.Ler > 0, True, False)
    End Function

    Private Sub FechBancario_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The permission check runs first, so XESeletor builds the controls only for an authorised
        ' user. Either failure closes the form.
        If (FormAcessos() = False) Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close() : Exit Sub
        ElseIf (OForm.Funcs.XESeletor(Controls, Name.ToString) = False) Then
            Me.Close() : Exit Sub
        End If

        ' Searches child controls recursively for the grid named dgdados.
        FGrade = DirectCast(Controls.Find("dgdados", True).FirstOrDefault, Grid)

        SetUSer()
        ' InitGrade replaces dtDados with a table built from the GRFechBancario definition before
        ' the grid is bound.
        InitGrade()

        '- Grid.CellValidating EVENT
        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating

    End Sub

    Private Function ShowBrowse(sender As Control) As Boolean

        Dim TAG As New XElement(XElement.Parse(Controls("GridStyle").Tag))
        Dim Brw As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        Brw.ShowBrowse(sender, TAG, Nothing)
        Brw.Dispose()

        ' After browsing, the sender's tag XML holds the choice. Only the exact text "true" yields
        ' True.
        Dim tagName As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim FindNewTable As String = tagName.Element("Browse").Attribute("choice").Value

        Return If(FindNewTable = "true", True, False)
    End Function

    Private Sub ClearGrid()
        ' DataReload and RemoveRow also switch EnterLeave off before they change dtDados.
        FGrade.EnterLeave = False : dtDados.Rows.Clear()
    End Sub

    Private Function ClearBancoNr(sender As TextBox) As Boolean
        ClearRelation(sender) : ClearGrid() : Return True
    End Function

    Private Function PosBancoNr(sender As TextBox) As Boolean
        ClearGrid() : Return True
    End Function

    Private Function ClearContaBancaria(sender As TextBox) As Boolean
        ClearRelation(sender) : ClearGrid() : Return True
    End Function

    Private Function PosContaBancaria(sender As TextBox) As Boolean

        ' A False result means the account has no closed periods, so the related fields are
        ' cleared after the notice.
        Dim result As Boolean = DataReload() : If (result = False) Then
            MessageBox.Show("Nenhum período fechado para este Banco/Conta.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information) : ClearRelation(sender)
        End If

        Return result
    End Function

    Private Function DataReload() As Boolean

        ' The left join keeps periods whose registering user has no match; for those, UserCad
        ' comes back null. Rows are ordered by Dia.
        Dim Sql As String = "Select Dia,Saldo,Emitido,Vinculado,US.Nome UserCad,BC.Cadastrado " & vbNewLine &
        "from BancoConciliacao BC Left Join Usuarios US on US.UsuarioNr=BC.UserCad Where BC.BancoContaNr=@BancoContaNr order by Dia"

        Dim colCtrDados As New List(Of Control) From
        {
            Controls("BancoContaNr")
        }
        Dim SqlParms As New List(Of SqlClient.SqlParameter)
        ' The query needs @BancoContaNr, which is taken from the BancoContaNr control.
        CtrlsParameters(colCtrDados, SqlParms, False)
        FGrade.EnterLeave = False : dtDados.Rows.Clear()
        Using da As New SqlClient.SqlDataAdapter(Sql, SQLConnect)
            da.SelectCommand.Parameters.AddRange(SqlParms.ToArray)
            ' Fill adds rows to the table whose columns were set up by InitGrade.
            da.Fill(dtDados)
        End Using

        Dim result As Boolean = dtDados.Rows.Count > 0
        If (result) Then
            ' LeaveCell is switched on only when at least one period was loaded.
            FGrade.LeaveCell = True
        End If

        Return result
    End Function

    Private Sub CancelInput()
        ' F3 clears the grid, restores the form state through LoadMoment, and returns focus to the
        ' bank number.
        ClearGrid() : OForm.ext.LoadMoment(Me, True) : Controls("BancoNr").Focus()
    End Sub


    Private Sub RemoveRow(dgr As DataGridViewRow)

        ' Captures the bound DataRow before any deletion, so the same row can be removed from
        ' dtDados later.
        Dim dr As DataRow = dgr.DataBoundItem.Row

        If (CheckConnect() = False) Then Exit Sub
        If (dtDados.Rows.Count > 0) Then


            Dim MsgText = "Confirma a a liberação do Perído?"
            ' Button2 (No) is the default, so pressing Enter does not release the period.
            Dim MsgResult = MessageBox.Show(MsgText, Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            If (MsgResult = DialogResult.No) Then Exit Sub

            SetUSer()
            ' Result holds the number of rows deleted. UserMsg is what the user sees, and
            ' ProgError holds technical text for the log.
            Dim SqlResult As (Result As Integer, UserMsg As String, ProgError As String) = (0, "", "")
            Dim SqlText As String = ""

            Dim ColCtrDados As New List(Of Control) From {
            Controls("BancoContaNr")
            }
            '  ARRAY OF PARAMETERS
            Dim SqlParms As New List(Of SqlClient.SqlParameter)
            '  BUILDING COMMAND PARAMETERS
            CtrlsParameters(ColCtrDados, SqlParms, False)
            '  ADDING PARAMETERS		  
            SqlParms.Add(New SqlClient.SqlParameter("@Dia", dgr.Cells("Dia").Value))

            SqlText = "Delete From BancoConciliacao Where BancoContaNr=@BancoContaNr And Dia=@Dia"

            Using Trans = SQLConnect.BeginTransaction()
                Using sqlCmd As New SqlClient.SqlCommand With {.CommandText = SqlText, .Connection = SQLConnect, .Transaction = Trans}
                    Try
                        sqlCmd.Parameters.AddRange(SqlParms.ToArray)
                        SqlResult.Result = sqlCmd.ExecuteNonQuery()
                        ' Zero affected rows raises DataException, which rolls back and shows its
                        ' own message. Any other exception rolls back, shows a generic message and
                        ' keeps the technical text.
                        If (SqlResult.Result = 0) Then
                            Throw New AGEClass.DataException("Não foi possível Excluir Período.")
                        End If
                        Trans.Commit()
                    Catch ex As AGEClass.DataException
                        Trans.Rollback()
                        SqlResult.Result = 0 : SqlResult.UserMsg = ex.Message
                    Catch ex As Exception
                        Trans.Rollback()
                        SqlResult.Result = 0 : SqlResult.ProgError = ex.Message : SqlResult.UserMsg = "Não foi possível Atualizar Excluir Periodo."
                    End Try
                End Using
            End Using

            If (SqlResult.UserMsg <> "") Then
                MessageBox.Show(SqlResult.UserMsg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            ' Only unexpected exceptions are written to the log.
            If (SqlResult.ProgError <> "") Then
                DGCodes.AGESaveLog($"{Name}-RemoveRow", SqlResult.UserMsg, SqlResult.ProgError)
            End If

            ' On failure the grid is left unchanged.
            If (SqlResult.Result = 0) Then
                Exit Sub
            End If

        End If

        ' The current column index is kept so the cursor stays in the same column after the row
        ' disappears.
        Dim mCol As Integer : mCol = FGrade.CurrentCell.ColumnIndex : FGrade.EnterLeave = False
        ' AcceptChanges leaves the table with no pending changes after the removal.
        dtDados.Rows.Remove(dr) : dtDados.AcceptChanges()

        If (dtDados.Rows.Count > 0) Then
            FGrade.LeaveCell = True
            FGrade.CurrentCell = FGrade(mCol, FGrade.CurrentRow.Index)
            FGrade.CurrentCell.Selected = True : FGrade.Focus()
        Else
            ' When the last period is gone, the account fields are cleared and focus moves back to
            ' the account box.
            ClearRelation(Controls.Item("ContaBancaria"))
            Controls("ContaBancaria").Focus()
        End If

    End Sub

    Private Sub InitGrade()

        With FGrade

            .EnterLeave = False
            dtDados = New DataTable : dtDados = SQLCreateTable("GRFechBancario")
            .DataSource = dtDados
            OGrid.Funcs.XERowColumns(FGrade, "GRFechBancario", 0, 0)
            ' The last visible column fills the remaining grid width.
            With MeGrid.Grid.VisibleColumnsOf(FGrade).Last
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            End With

        End With

    End Sub

    Private Sub SetUSer()
        For Each ValidCTRL In {"UsuarioNr"}
            ' Setting both the defaultvalue attribute and the text means a reset of UsuarioNr
            ' restores the current user number.
            OForm.XETag.SetAttribute(Controls.Item(ValidCTRL), "defaultvalue", keyUserNr.ToString) : Controls(ValidCTRL).Text = keyUserNr
        Next
    End Sub

    Private Function CheckExitForm() As Control

        ' Detaches the validation handlers from a focused TextBox, so its validation does not run
        ' while the form closes.
        If (Me.ActiveControl Is Nothing) Then Return Nothing
        Select Case ActiveControl.GetType
            Case GetType(System.Windows.Forms.TextBox)
                RemoveHandler ActiveControl.Validating, AddressOf TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf TextValidated
                Return Me.ActiveControl
            Case Else
                Return Nothing
        End Select

    End Function

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        ' Errors from CheckExitForm are ignored. The form closes and True is returned either way.
        Try
            Dim Ctrl = CheckExitForm()
        Catch ex As Exception

        End Try : Me.Close() : Return True
    End Function

End Class
