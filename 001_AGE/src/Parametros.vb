' Lists the rows of the Personal table in a grid and saves each edited Personalizacao value back
' with a parameterized update inside a transaction. On load it checks the user's read access and
' the form setup, then fills the grid, turning Boolean rows into check boxes and right-aligning
' Int32 ones. EditRow validates an edit by the row's kbtype and, for a few PersonalNr codes, calls
' a matching ExisteLancamento method found by reflection before UpdRow writes it. A rejected edit
' puts the cell's Tag value back, and closing goes through MeClose, which first drops any open
' cell edit.
Imports MeGrid
Imports OGrid
Imports FragsComps
Imports AGEClass
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Public Class Parametros
    Private dtDados As New DataTable

    Private dgDados As Grid

    Private drAcesso As DataRow
    Private clsAcesso As New Acessocls

    ''' <summary>
    ''' F1 through F11 go to TeclasAcao and are consumed. Because keyData carries modifier bits,
    ''' Ctrl+F5 has a larger value and falls outside this range. Ctrl+V and Ctrl+C on a TextBox use
    ''' the KeyBoard helpers, whose result decides whether the key is consumed. Alt+F4 is routed to
    ''' MeClose so the usual close path runs.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData >= Keys.F1 And keyData <= Keys.F11 Then
            'handle the F11, etc. key here
            TeclasAcao(keyData)
            Return True
        End If
        If keyData = (Keys.Control Or Keys.V) Then
            'handle the Ctrl+V key here
            Dim ctl = Control.FromHandle(msg.HWnd)
            ' The check compares exact types, so a control derived from TextBox is not matched and
            ' falls through to the base handling.
            If ctl.GetType = GetType(TextBox) Then
                Return KeyBoard.KeybPaste(CType(ctl, TextBox))
            End If
        End If
        If keyData = (Keys.Control Or Keys.C) Then
            'handle the Ctrl+C key here
            Dim ctl = Control.FromHandle(msg.HWnd)
            If ctl.GetType = GetType(TextBox) Then
                Return KeyBoard.KeybCopy(ctl)
            End If
        End If
        If keyData = (Keys.Alt Or Keys.F4) Then 'Evita que use o F4 do ALT qndo off
            MeClose(CType(Controls.Item("MeClose"), Galdenix.Button))
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' F1 opens a help search in the default browser using the form caption with spaces turned into
    ''' '+'. F11 does something only under an attached debugger, where it writes the form name twice
    ''' into the DDE control of a new ETL.Programador. The other function keys are swallowed with no
    ''' action.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        If Tecla = Keys.F1 Then
            Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
        End If
        If Tecla = Keys.F11 Then
            If System.Diagnostics.Debugger.IsAttached Then
                Dim fclsProgram As New ETL.Programador
                fclsProgram.Controls.Item("DDE").Text = Name & "," & Name & ","
            End If
        End If
    End Sub

    ''' <summary>
    ''' Access needs both a row from GetAcesso and a positive Ler value on clsAcesso. GetAcesso
    ''' receives clsAcesso and is expected to fill it. And does not short-circuit, so Ler is read
    ''' even when no row came back.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim clsUserApl As New QSQL.UserApl
        drAcesso = clsUserApl.GetAcesso(APLcls.APLNr, Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    ''' <summary>
    ''' The order matters: the access check, then XESeletor, and either failure closes the form
    ''' before the grid is used. dgDados must be found and its handler attached before InitGrid
    ''' fills it.
    ''' </summary>
    Private Sub Parametros_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Close()
            Exit Sub
        End If

        If Not OForm.Funcs.XESeletor(Controls, Name) Then
            Me.Close()
            Exit Sub
        End If

        dgDados = Controls.Find("dgdados", True).FirstOrDefault
        AddHandler dgDados.DataError, AddressOf DG_DataError
        InitGrid()
    End Sub

    ''' <summary>
    ''' Cancelling the error keeps the grid from raising its default error dialog, for example when
    ''' a stored value cannot be shown in a check box cell.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Saves the cell's EditedFormattedValue, which is the typed text or check state before commit,
    ''' to the Personal row with the same PersonalNr. Ret carries the row count, a message for the
    ''' user and the technical error text.
    ''' </summary>
    Private Sub UpdRow(ByVal cell As DataGridViewCell)

        Cursor.Current = Cursors.WaitCursor

        Dim MyRow As DataGridViewRow = cell.OwningRow
        Dim Ret As (result As Integer, msgok As String, msgErro As String) = (0, "", "")

        Dim parameters As New List(Of SqlParameter) From {
            New SqlParameter("@PersonalNr", MyRow.Cells("PersonalNr").Value),
            New SqlParameter("@Personalizacao", MyRow.Cells("Personalizacao").EditedFormattedValue)
        }
        Dim strUpd As String = "Update Personal " &
                               "Set Personalizacao=@Personalizacao " &
                               "Where PersonalNr=@PersonalNr"

        ' The update runs inside a transaction on the shared connection, so a failure rolls it
        ' back.
        Using Trans As SqlTransaction = Global.ETL.Global.SQLConnect.BeginTransaction
            Try
                Using CMD As New SqlCommand With {
                    .CommandText = strUpd,
                    .Connection = Global.ETL.Global.SQLConnect,
                    .Transaction = Trans
                }
                    CMD.Parameters.AddRange(parameters.ToArray)

                    Ret.result = CMD.ExecuteNonQuery

                    ' Zero affected rows means no row matched PersonalNr. This becomes a
                    ' DataException so the user sees its message without a log entry.
                    If Ret.result = 0 Then
                        Throw New AGEClass.DataException($"Não foi possível editar {MyRow.Cells("Descricao").FormattedValue}.")
                    End If
                End Using

                Trans.Commit()
            Catch ex As AGEClass.DataException
                Trans.Rollback()
                Ret.result = 0
                Ret.msgok = ex.Message
            Catch ex As Exception
                Trans.Rollback()
                Ret.result = 0
                Ret.msgErro = ex.Message
                Ret.msgok = $"Não foi possível editar {MyRow.Cells("Descricao").FormattedValue}."
            End Try
        End Using

        ' On any failure the grid edit is dropped and the cell shows again the value it had before
        ' the edit (the grid keeps it in the cell's Tag), so it does not keep a value that was never
        ' saved; under Mono the edited value is still the typed text after CancelEdit.
        If Ret.result = 0 Then
            cell.DataGridView.CancelEdit()
            cell.Value = cell.Tag
            If Ret.msgErro <> "" Then
                AGESaveLog($"{Name}-UpdRow", Ret.msgok, Ret.msgErro)
            End If
        End If

        ' msgok stays empty on success, so a message only appears after a failure.
        If Ret.msgok <> "" Then
            MessageBox.Show(Ret.msgok, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' EnterLeave is off while the edit is checked and saved and is turned back on at the end.
    ''' Int32 values must be numeric, Boolean values are saved directly, and other types are saved
    ''' directly except for four PersonalNr codes, which have extra checks.
    ''' </summary>
    Private Sub EditRow(sender As DataGridViewCell)
        dgDados.EnterLeave = False

        Select Case sender.OwningRow.Cells("kbtype").FormattedValue
            Case "Int32"
                If Not OForm.Funcs.IsNumeric(sender.EditedFormattedValue) Then
                    sender.DataGridView.CancelEdit()
                    sender.Value = sender.Tag
                Else
                    UpdRow(sender)
                End If
            Case "Boolean"
                UpdRow(sender)
            Case Else
                ' The mask must be groups of '#' joined by single dots. For example "##.###"
                ' matches, while "##." and "#a#" do not.
                Dim re As Regex = New Regex("^(#+\.)*#+$")
                Select Case sender.OwningRow.Cells("PersonalNr").Value
                    Case 2000, 2002, 2010, 2015
                        Dim IsMatch = re.IsMatch(sender.EditedFormattedValue)
                        If Not IsMatch Then
                            sender.DataGridView.CancelEdit()
                            sender.Value = sender.Tag
                        Else
                            ' The method name is built from the code, for example 2010 gives
                            ' ExisteLancamento2010. It is looked up as a private instance method
                            ' with case ignored, and it receives the PersonalNr text, not the
                            ' edited value.
                            Dim meth As String = $"ExisteLancamento{sender.OwningRow.Cells("PersonalNr").Value.ToString}"
                            Dim minfo As System.Reflection.MethodInfo = Me.GetType().GetMethod(meth,
                                System.Reflection.BindingFlags.NonPublic Or
                                System.Reflection.BindingFlags.Instance Or
                                System.Reflection.BindingFlags.IgnoreCase)
                            Dim DVDelegate As Func(Of String, Boolean) = CType([Delegate].CreateDelegate(GetType(Func(Of String, Boolean)), Me, minfo), Func(Of String, Boolean))
                            Dim VerEx As Boolean = DVDelegate.Invoke(sender.OwningRow.Cells("PersonalNr").Value.ToString)

                            If Not VerEx Then
                                sender.DataGridView.CancelEdit()
                                sender.Value = sender.Tag
                            Else
                                UpdRow(sender)
                            End If
                        End If
                    Case Else
                        UpdRow(sender)
                End Select
        End Select

        dgDados.EnterLeave = True
    End Sub

    ''' <summary>
    ''' Cancelling first and then ending the edit drops the typed value instead of committing it.
    ''' </summary>
    Private Sub ResetCell(obGrid As Grid)
        If obGrid.CurrentCell Is Nothing Then Exit Sub

        If obGrid.CurrentCell.IsInEditMode Then
            obGrid.CancelEdit()
            obGrid.EndEdit()
        End If
    End Sub

    ''' <summary>
    ''' Always returns True. It only acts when focus is inside the grid's text editor, where it
    ''' throws away the pending edit.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim ret As Boolean = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType = GetType(DataGridViewTextBoxEditingControl)
                ResetCell(dgDados)
            Case Else

        End Select
        Return ret
    End Function

    Private Sub InitGrid()
        Dim strSQL As String

        ' Rows with a negative PersonalNr are left out, and the rest are grouped by Modulo.
        strSQL = "select Modulo,Descricao,Personalizacao,Comentario,PersonalNr,kbtype " &
                 "from Personal " &
                 "where PersonalNr>-1 " &
                 "order by Modulo,PersonalNr"

        dtDados = New DataTable
        Using da As New SqlDataAdapter(strSQL, Global.ETL.Global.SQLConnect)
            da.Fill(dtDados)
        End Using
        With dgDados
            .EnterLeave = False

            .DataSource = dtDados
            OGrid.Funcs.XERowColumns(dgDados, "GRParametros", 0, 0)

            Dim index = 0

            ' index walks the grid rows in step with the DataTable rows, so it relies on the grid
            ' showing them in table order.
            For Each row As DataRow In dtDados.Rows
                Select Case row.Item("kbtype")
                    Case "Boolean"
                        Dim cell As DataGridViewTextBoxCell = CType(dgDados.Rows(index).Cells("Personalizacao"), DataGridViewTextBoxCell)
                        Dim TabelaSel As Object = dgDados.Rows(index).Cells("Personalizacao").Value
                        ' The stored value is converted to Boolean, the text cell is replaced by a
                        ' check box cell that keeps its style, and the value is set again on the
                        ' cell that is now in the grid.
                        Dim dgvc As New DataGridViewCheckBoxCell With {
                            .Value = CType(TabelaSel, Boolean),
                            .Style = cell.Style
                        }
                        dgvc.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                        MeGrid.Grid.SetCell(dgDados.Rows(index), "Personalizacao", dgvc)
                        dgDados.Rows(index).Cells("Personalizacao").Value = CType(TabelaSel, Boolean)
                    Case "Int32"
                        Dim dgvc As DataGridViewTextBoxCell = CType(dgDados.Rows(index).Cells("Personalizacao"), DataGridViewTextBoxCell)
                        dgvc.Style.Alignment = DataGridViewContentAlignment.MiddleRight

                End Select

                index += 1
            Next

            .EnterLeave = True
        End With

        ''Para quando mudar o tamanho da grade manter a ultima coluna no fim
        Dim colLast = dgDados.VisibleColumns.LastOrDefault
        colLast.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    ''' <summary>
    ''' Each activation publishes the form's window handle through AGEMDI.DDE and resets the menu
    ''' buttons.
    ''' </summary>
    Private Sub Parametros_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        AGEMDI.DDE.Text = CStr(CInt(Handle))
        Call MenuBotoes(0, 0, 0, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Errors from VDActiveControl are ignored so the form still closes.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            VDActiveControl()
        Catch ex As Exception
            'Continua e fecha se há problema com VDActiveControl()
        End Try

        Close()
        Return True
    End Function

    ''' <summary>
    ''' Removes the form's query registration, releases the background image and access object,
    ''' resets the menu buttons, disposes the form and then calls ExitForm.
    ''' </summary>
    Private Sub Parametros_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        BackgroundImage = Nothing
        clsAcesso = Nothing
        Call MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

#Region "Regras de Validação"

    ''' <summary>
    ''' The query looks for any sales order that has a cost center and returns a message naming it.
    ''' If both parts of the result are empty, the edit is allowed. A non-empty first part is shown
    ''' to the user, a non-empty second part is logged, and either one blocks the edit.
    ''' </summary>
    Private Function ExisteLancamento2000(sender As String) As Boolean

        Dim strSQL As String = ""
        Dim parameters As New List(Of SqlParameter)
        Dim lstSQL As New ArrayList From {
            "Select Top 1 Concat('Pedido de Venda ',PedidoNr,', contém centro de custo') ret From PedidoVenda Where Not CDCNr Is Null"
            }

        Dim result = ("", "")
        result = DBSQL.Funcs.DeleteRow(lstSQL, strSQL, parameters)

        If result.Item1 & result.Item2 = "" Then
            Return True
        Else
            If result.Item2 <> "" Then
                AGESaveLog($"{Name}-ExisteLancamento2000", result.Item2, "")
            End If
            If result.Item1 <> "" Then
                MessageBox.Show(result.Item1, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Codes 2002, 2010 and 2015 pass this check in every case, so only their mask pattern is
    ''' enforced.
    ''' </summary>
    Private Function ExisteLancamento2002(sender As String) As Boolean
        'pode sempre
        Return True
    End Function

    Private Function ExisteLancamento2010(sender As String) As Boolean
        'Pode sempre

        Return True
    End Function

    Private Function ExisteLancamento2015(sender As String) As Boolean
        'Pode sempre

        Return True
    End Function

#End Region

End Class
