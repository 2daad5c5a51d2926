' Edits the single-row decimals settings table through a form whose text boxes are named after
' that table's columns. Load runs three gates in order: user access rights, the form selector,
' then SetComps, which checks the connection and the count of open forms before loading the row
' into the boxes. F5 saves with an INSERT when no row was loaded and an UPDATE otherwise, inside a
' transaction. dtDados carries the loaded row between loading and saving, and closing the form
' clears menus, the clipboard and references.
Imports AGE.Aplicacao
Imports AGE.DBSQL
Imports AGE.ETL
Imports System.Data.SqlClient

Imports FragButton
Imports FragsComps

Public Class Decimais
    Private drAcesso As DataRow
    ''' <summary>
    ''' Holds at most one row from decimais. Its row count is what UPDateForm uses to choose between
    ''' INSERT and UPDATE.
    ''' </summary>
    Private dtDados As New DataTable
    ''' <summary>
    ''' Access rights for this form. Ler must be above zero to open the form, and Gravar must equal
    ''' 1 for F5 to save.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim CP As System.Windows.Forms.CreateParams = MyBase.CreateParams
            CP.ClassStyle = CP.ClassStyle
            Return CP
        End Get
    End Property

    ''' <summary>
    ''' Keys.F1 through F11 span the values 112 to 122, so any key in that range is swallowed even
    ''' when TeclasAcao ignores it, as F3 is. Alt+F4 has the Alt flag &amp;H40000 set, giving
    ''' 262259, so it misses the range and reaches the ElseIf.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If (keyData >= Keys.F1) And (keyData <= Keys.F11) Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = (Keys.F4 Or Keys.Alt) Then
            MeClose(CType(Controls("MeClose"), Galdenix.Button))
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a help search built from the form caption, with each space replaced by
                ' "+".
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" + Replace(Text, " ", "+"))
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then
                    UPDateForm()
                End If
            Case Keys.F11
                'DDE
                If Debugger.IsAttached Then
                    ' Only runs under an attached debugger. It writes the form name twice,
                    ' comma-separated, into the DDE control of a new Programador.
                    Dim _Programador As New Programador
                    _Programador.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub

    Private Function SetComps() As Boolean
        If Not AUTIOSQL.CheckBDConect() Then
            Return False
        End If

        ' Editing is refused while more than two forms are open (a screen that closed itself in its
        ' Load stays listed, disposed, under Mono).
        If Application.OpenForms.Cast(Of Form).Count(Function(f) Not f.IsDisposed) > 2 Then
            MessageBox.Show("Necessário fechar Formulário(s) aberto(s) para editar as configurações de decimais.", "Decimais", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If

        InitTable()

        ' The query returns at most one row. Each column name is used as a control name, so every
        ' column needs a control of the same name. An empty table leaves the boxes as they were.
        For Each Row As DataRow In dtDados.Rows
            For Each Column As DataColumn In dtDados.Columns
                Controls(Column.ColumnName).Text = Row(Column)
            Next
        Next

        Return True
    End Function

    Private Function InitTable() As Boolean
        Dim _Select As String = "select top 1 Desconto,Comissao,Frete,Tributo,Qtde,Peso,EUnitario,SUnitario,ETotal,STotal from decimais"

        ' Clearing only the rows keeps the columns, so Fill refills the same schema when the table
        ' is reloaded after an INSERT.
        dtDados.Rows.Clear()
        Using da As New SqlDataAdapter(_Select, ETL.Global.SQLConnect)
            da.Fill(dtDados)
        End Using

        Return True
    End Function

    Private Function ExistNullValue() As Boolean
        Dim _ret As Boolean
        ' Takes the first text box selected by XETag.ControlsEntry with the "nullvalue" settings
        ' whose text is empty. If one is found, it shows its caption in a message and moves focus
        ' to it.
        Dim _ctrl As Control = OForm.XETag.ControlsEntry(Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[") _
           .Where(Function(X) X.Text = "").FirstOrDefault()
        _ret = _ctrl IsNot Nothing
        If _ret Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(_ctrl), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(_ctrl)
        End If

        Return _ret
    End Function

    Private Sub FocusControl(ByVal sender As Control)
        'Similar of Transfere focus, but changed if not visibled or not enabled, focus in congener control 
        If sender.Visible And sender.Enabled Then
            sender.Focus()
        Else
            ' When the box is hidden or disabled, focus goes instead to the control whose window
            ' handle is stored as text in its "focusfound" tag attribute.
            Dim _hndl As String = OForm.XETag.Attribute(sender, "focusfound")
            If _hndl <> "" Then
                Dim _tryfind As Control = Control.FromHandle(CLng(_hndl))
                If _tryfind.Visible And _tryfind.Enabled Then
                    _tryfind.Focus()
                End If
            End If
        End If
    End Sub

    Private Function UPDateForm() As Integer
        Dim _ret As Integer
        Dim _msg As (Count As Integer, Message As String, Trace As String) = (0, "", "")

        If DBSQL.Funcs.CheckConnect() Then
            ' A missing value ends the method here with 0, before anything is written and before
            ' the final focus on Qtde.
            If ExistNullValue() Then
                _ret = _msg.Count
                Return _ret
            End If

            Dim ltxt = Controls.OfType(Of TextBox).Select(Function(T) T).ToList()
            Dim listParam As List(Of SqlParameter) = New List(Of SqlParameter)()
            DBSQL.Funcs.CtrlsParameters(ltxt, listParam, False)

            Dim _update As String = ""
            ' The UPDATE has no WHERE clause, so it rewrites every row. This relies on the table
            ' holding one row.
            If dtDados.Rows.Count = 0 Then
                _update = "Insert Into Decimais(Desconto,Comissao,Frete,Tributo,Qtde,Peso,EUnitario,SUnitario,ETotal,STotal)" & vbCrLf &
                    "Values(@Desconto,@Comissao,@Frete,@Tributo,@Qtde,@Peso,@EUnitario,@SUnitario,@ETotal,@STotal)"
            Else
                _update = "UPDate Decimais Set Desconto=@Desconto,Comissao=@Comissao,Frete=@Frete,Tributo=@Tributo,Qtde=@Qtde," & vbCrLf &
                    "Peso=@Peso,EUnitario=@EUnitario,SUnitario=@SUnitario,ETotal=@ETotal,STotal=@STotal"
            End If
            Using _tran = ETL.Global.SQLConnect.BeginTransaction()
                Try
                    Using cmd As New SqlClient.SqlCommand With {.CommandText = _update, .Connection = ETL.Global.SQLConnect, .Transaction = _tran}
                        cmd.Parameters.AddRange(listParam.ToArray)
                        _msg.Count = cmd.ExecuteNonQuery
                        ' The commit happens before the affected-row count is checked, so a count
                        ' of 0 is still committed and only changes the message.
                        _tran.Commit()

                        If _msg.Count = 0 Then
                            _msg.Message = "Não foi possível gravar Decimais."
                        Else
                            _msg.Message = "Decimais gravadas com sucesso." & vbCr & vbCr & "Feche o sistema e abra novamente para que as configurações sejam aplicadas!"
                        End If
                    End Using
                Catch _Error As Exception
                    ' On any error the transaction is rolled back, the count is forced to 0, and
                    ' the exception text is kept for the log.
                    _tran.Rollback()
                    _msg.Trace = _Error.Message
                    _msg.Count = 0
                    _msg.Message = "Não foi possível gravar Decimais."
                End Try
            End Using

            ' Only failures that raised an exception are logged. A zero-row result just shows its
            ' message.
            If _msg.Trace <> "" Then
                DGCodes.AGESaveLog("Decimais-UPDateForm", _msg.Message, _msg.Trace)
            End If
            If _msg.Message <> "" Then
                MessageBox.Show(_msg.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            ' After the first INSERT the row is reloaded, so the next F5 runs an UPDATE instead of
            ' inserting a second row.
            If dtDados.Rows.Count = 0 Then
                InitTable()
            End If
        End If

        Controls("Qtde").Focus()
        ' Returns the affected-row count: normally 1, and 0 on failure or when the connection
        ' check fails.
        _ret = _msg.Count
        Return _ret
    End Function

    Private Sub Decimais_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = CStr(CInt(Handle))
        ' Only the first menu button reflects a right (Gravar); the other five are passed as 0.
        MenuBotoes(clsAcesso.Gravar, 0, 0, 0, 0, 0)
    End Sub

    Private Sub Decimais_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString())
        My.Computer.Clipboard.Clear()
        clsAcesso = Nothing
        TTipForm = Nothing
        BackgroundImage = Nothing
        ' The menu is cleared before the form is disposed, and ExitForm runs last.
        MenuBotoes(0, 0, 0, 0, 0, 0) : MyBase.Dispose() : OForm.Funcs.ExitForm()
    End Sub

    Private Function FormAcessos() As Boolean
        Dim clsUserApl As New QSQL.UserApl
        drAcesso = clsUserApl.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)

        ' Opening needs both an access row and a positive Ler.
        Return (drAcesso IsNot Nothing) And clsAcesso.Ler > 0
    End Function

    Private Sub Decimais_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            Close() : Exit Sub
        End If

        If Not OForm.Funcs.XESeletor(Controls, Name.ToString()) Then
            Close() : Exit Sub
        End If

        If Not SetComps() Then
            Close() : Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Detaches the validation handlers from the active text box so that closing does not validate
    ''' a half-edited field. The type must be exactly TextBox; subclasses fall through and get
    ''' Nothing.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then
            Return Nothing
        Else
            Select Case ActiveControl.GetType()
                Case GetType(TextBox)
                    RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                    RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                    Return ActiveControl
            End Select
            Return Nothing
        End If
    End Function

    Private Function MeClose(ByVal sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        ' Close runs even if detaching the handlers threw.
        Close()
        Return True
    End Function
End Class
