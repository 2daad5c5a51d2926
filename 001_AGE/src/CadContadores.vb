' Shows a grid of document counters (sales point, document, description, series, counter) read
' from the Contadores table and lets users with write access edit the series and counter values.
' Load runs three gates in order: the access check, then the selector setup, then grid building;
' any failure closes the form. SetComps binds one DataTable to the grid once, and LoadContadores
' refills that same table for another group. Each saved cell goes to UpContador, which updates one
' row by PVendaNr and Doc inside its own transaction. ProcessCmdKey sends Enter, Tab and Esc in
' grid cells to shared validation code.
Imports System.Data.SqlClient
Imports System.Windows.Forms.DataGridView
Imports FragsComps.KeyBoard
Imports AGEBoot
Imports Galdenix
Imports System.ComponentModel

Public Class CadContadores

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' Starts from the base parameters so their styles are kept, and only ORs one extra bit
            ' into the extended style.
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or 33554432
            Return cp
        End Get
    End Property
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        'Sub que implementa ações para as TECLAS
        Select Case True
            ' A match here skips the other cases and falls to the base handling at the end.
            Case keyData = (Keys.LButton Or Keys.MButton Or Keys.Back Or Keys.Shift)
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Return
                Dim mCWnd As Control = Control.FromHandle(msg.HWnd)
                Select Case mCWnd.GetType()
                    Case GetType(DataGridViewTextBoxEditingControl)
                        Dim tbx As DataGridViewTextBoxEditingControl = mCWnd
                        ' On Enter the validation result is ignored and the key is always
                        ' consumed, so the grid never moves the cell itself.
                        Dim TRes As Boolean = OGrid.Funcs.ExecValidating(tbx, keyData)
                        Return True
                End Select
            Case keyData = Keys.Tab
                Dim mCWnd As Control = Control.FromHandle(msg.HWnd)
                Select Case mCWnd.GetType()
                    Case GetType(DataGridViewTextBoxEditingControl)
                        Dim tbx As DataGridViewTextBoxEditingControl = mCWnd
                        Dim TRes As Boolean = OGrid.Funcs.ExecValidating(tbx, keyData)
                        ' If validation returns False, the key goes on to the base handling, so
                        ' Tab still moves focus normally.
                        If TRes Then Return True
                End Select
            Case keyData = Keys.Escape
                Dim mCWnd As Control = Control.FromHandle(msg.HWnd)
                Select Case mCWnd.GetType()
                    Case GetType(DataGridViewTextBoxEditingControl)
                        Dim tbx As DataGridViewTextBoxEditingControl = mCWnd
                        With tbx.EditingControlDataGridView.CurrentCell
                            .DataGridView.EndEdit()
                            .Selected = True
                        End With
                        Return True
                End Select
            Case keyData = (Keys.Control Or Keys.V)
                Dim mCWnd As Control = Control.FromHandle(msg.HWnd)
                ' The type must be exactly TextBox; a subclass falls through to the default copy
                ' and paste.
                If mCWnd.GetType() = GetType(TextBox) Then
                    Return KeybPaste(mCWnd)
                End If
            Case keyData = (Keys.Control Or Keys.C)
                Dim mCWnd As Control = Control.FromHandle(msg.HWnd)
                If mCWnd.GetType() = GetType(TextBox) Then
                    Return KeybCopy(mCWnd)
                End If
            Case keyData = (Keys.Alt Or Keys.F4)
                ' MeClose ignores its argument, so whatever control is found under that name has
                ' no effect on the close.
                MeClose(Me.Controls("MeClose"))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F11
                ' Only works under an attached debugger; it fills the helper's DDE box with the
                ' form name twice, comma separated.
                If Debugger.IsAttached Then
                    Dim objProg As New ETL.Programador
                    objProg.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub
    Private Sub CadContadores_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Writes this window's handle into the main window's DDE box each time the form becomes
        ' active.
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
    End Sub

    Private Sub CadContadores_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        ' Cleanup order: release shared state, clear the data table, reset the menu buttons,
        ' dispose, then call the shared exit routine last.
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        dtDados.Clear()
        dtDados.Dispose()
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    Private FGrade As MeGrid.Grid
    ''' <summary>
    ''' The same instance stays bound to the grid for the form's life; LoadContadores only clears
    ''' and refills its rows.
    ''' </summary>
    Private dtDados As New DataTable     'TABELA PARA O GRID

    Private drAcesso As DataRow
    Private clsAcesso As New AGEClass.Acessocls
    Private Function FormAcessos() As Boolean
        Dim Sec As New QSQL.UserApl
        drAcesso = Sec.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(EPC.UserNr), clsAcesso)
        ' Uses And, so both sides are evaluated; access is granted only when a row was found and
        ' the read level is above zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    Private Sub CadContadores_Load(sender As Object, e As EventArgs) Handles Me.Load
        If FormAcessos() = False Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Close()
            Return
        End If

        If OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) = False Then
            Close()
            Exit Sub
        End If

        If SetComps() = False Then
            Me.Close()
            Return
        End If
        ' The handlers can only be attached now because SetComps is what assigns FGrade.
        Dim mDTGrid As MeGrid.Grid = FGrade
        AddHandler mDTGrid.CellValidating, AddressOf OGrid.Funcs.CellValidating
        AddHandler mDTGrid.DataError, AddressOf DG_DataError

        ' With no write permission, both editable columns become read-only, so EditSerie and
        ' EditContador cannot be reached through the grid.
        If clsAcesso.Gravar = 0 Then
            mDTGrid.Columns("Serie").ReadOnly = True
            mDTGrid.Columns("Contador").ReadOnly = True
        End If
        mDTGrid.LeaveCell = True
        mDTGrid.Focus()
        mDTGrid.Select()
    End Sub
    Private Function SetComps() As Boolean
        If DBSQL.Funcs.CheckConnect = False Then Return False
        Dim SQL As String = "Select PVendaNr,Doc,Descricao,cast(Serie as varchar(5)) Serie,Contador From Contadores " &
                "Where Grupo=0 and PVendaNr> -1 " &
                "Order By PVendaNr,Descricao"

        ' Searches child containers too, so the grid may sit inside a panel.
        FGrade = Me.Controls.Find("dgDados", True).FirstOrDefault
        With FGrade
            ' EnterLeave is off while the table is built and filled, and is turned back on only
            ' once the data is in place.
            .EnterLeave = False
            dtDados = New DataTable
            ' Columns come from the GRContadores layout before any rows are loaded, so the fill
            ' must match that schema.
            dtDados = DBSQL.Funcs.SQLCreateTable("GRContadores")

            .DataSource = dtDados
            OGrid.Funcs.XERowColumns(FGrade, "GRContadores", 0, 0)
            Dim UL As DataGridViewColumn
            Using Conn As SqlDataAdapter = New SqlDataAdapter(SQL, SQLConnect)
                Conn.Fill(dtDados)
            End Using
            ' The last visible column takes up the remaining width.
            UL = .VisibleColumns.LastOrDefault
            UL.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            .EnterLeave = True
        End With
        Return True
    End Function
    Private Function LoadContadores(sender As Galdenix.Button) As Boolean
        Dim Grupo As Integer
        ' If the tag attribute is missing or not numeric, TryParse leaves Grupo at 0, the same
        ' group the form loads first. Grupo is an Integer, so only its digits go into the query.
        Integer.TryParse(OForm.XETag.Attribute(sender, "notify"), Grupo)
        Dim SQL As String = String.Format("Select PVendaNr,Doc,Descricao,Serie,Contador From Contadores " &
                "Where Grupo={0} and PVendaNr> -1 " &
                "Order By PVendaNr,Descricao", Grupo)

        ' Moves the brVisoes marker under the button that was clicked.
        Controls("brVisoes").Left = sender.Left + 1
        FGrade.EnterLeave = False
        ' Clears rows rather than replacing the table, so the binding and column setup from
        ' SetComps stay in place.
        dtDados.Rows.Clear()
        Using Conn As SqlDataAdapter = New SqlDataAdapter(SQL, SQLConnect)
            Conn.Fill(dtDados)
        End Using
        FGrade.LeaveCell = True
        Return True
    End Function
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Having any handler attached stops the grid's default error dialog; Cancel is left false.
        e.Cancel = False
    End Sub
    Private Function UpContador(UpQry As String, dgr As DataGridViewRow, Optional Valor As Object = Nothing) As Boolean
        Dim UPRes As (Reg As Integer, MsgError As String, Log As String) = (0, "", "")
        ' UpQry must set a column from @Valor; the row is found by its PVendaNr and Doc cells, and
        ' empty cells are sent as DBNull.
        Dim Sql As String = String.Format("{0} Where PVendaNr=@PVendaNr And Doc =@Doc", UpQry)

        Using TrUpd As SqlTransaction = SQLConnect.BeginTransaction()
            Try
                Using cmd As New SqlCommand With {.CommandText = Sql, .Connection = SQLConnect, .Transaction = TrUpd}
                    cmd.Parameters.AddWithValue("@PVendaNr", If(dgr.Cells("PVendaNr").Value, DBNull.Value))
                    cmd.Parameters.AddWithValue("@Doc", If(dgr.Cells("Doc").Value, DBNull.Value))
                    cmd.Parameters.AddWithValue("@Valor", If(Valor, DBNull.Value))
                    UPRes.Reg = cmd.ExecuteNonQuery
                    ' Zero rows affected counts as a failure: for example, if no row matches the
                    ' PVendaNr and Doc pair, the transaction is rolled back and the user sees the
                    ' message with the row's description.
                    If UPRes.Reg = 0 Then Throw New AGEClass.DataException($"Não foi possível gravar Contador {dgr.Cells("Descricao").FormattedValue}")
                End Using
                TrUpd.Commit()
            Catch exc As AGEClass.DataException
                TrUpd.Rollback()
                UPRes = (0, exc.Message, "")
            Catch exc As Exception
                TrUpd.Rollback()
                ' Unexpected errors show a generic message, and the exception text is kept only
                ' for the log.
                UPRes = (0, "Não foi possível gravar Contador.", exc.Message)
            End Try
        End Using
        ' Only unexpected errors write a log entry; a DataException shows its message without
        ' logging.
        If UPRes.Log <> "" Then DGCodes.AGESaveLog($"{Me.Name}-UpContador", UPRes.MsgError, UPRes.Log)
        If UPRes.MsgError <> "" Then MessageBox.Show(UPRes.MsgError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' True only when at least one row was updated and the commit succeeded, because both catch
        ' blocks reset Reg to 0.
        Return UPRes.Reg > 0
    End Function
    Private Sub EditSerie(sender As DataGridViewCell)
        Dim Up As String = "UPDate Contadores Set Serie=@Valor"
        ' Uses EditedFormattedValue, the pending text in the editor, rather than Value.
        UpContador(Up, sender.OwningRow, sender.EditedFormattedValue)

    End Sub
    Private Sub EditContador(sender As DataGridViewCell)
        Dim Up As String = "UPDate Contadores Set Contador=@Valor"
        UpContador(Up, sender.OwningRow, sender.Value)
    End Sub

    Private Sub ResetCell(obGrid As MeGrid.Grid)
        With obGrid
            If .CurrentCell IsNot Nothing Then
                ' CancelEdit before EndEdit throws away the pending text, so leaving the edit does
                ' not commit it.
                If .CurrentCell.IsInEditMode Then
                    .CancelEdit()
                    .EndEdit()
                End If
            End If
        End With
    End Sub

    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing
        Select Case ActiveControl.GetType
            Case GetType(TextBox)
                ' Removes the shared validation handlers so the focused text box is not validated
                ' while the form closes.
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return ActiveControl
            Case GetType(DataGridViewTextBoxEditingControl)
                ResetCell(FGrade)
            Case Else
        End Select
        Return Nothing
    End Function
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            ' Any exception here is swallowed so the form always closes; the returned control is
            ' not used.
            CheckExitForm()
        Catch ex As Exception
        End Try
        Me.Close()
        Return True
    End Function

End Class
