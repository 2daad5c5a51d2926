' Maintains AjusteTributacao records through a form. The user fills identifying fields, and each
' change looks the database up for a matching adjustment and fills the form from it; F5 saves and
' F7 deletes. Loading checks the user's access, runs XESeletor, picks a default movement and sets
' which of the CST/CSOSN field groups is usable. Controls are found by name among the form's
' direct children and configured by XML in their Tag, read through XETag attributes such as
' insert, notify, relation, rule and defaultvalue. Saving stamps user and time, validates, then
' inserts or updates in one transaction; the returned tuple decides the message, the log entry and
' whether CancelInput resets the form.
Imports System.Data.SqlClient
Imports AGEClass
Imports DGCodes
Imports DBSQL
Imports AGEControls
Imports OForm
Imports ETL

Public Class AjusteTributacao
    ''' <summary>
    ''' Shared error provider. ShowNoticia sets icons on it, ExistNoticia scans it for any pending
    ''' error, and VDActiveControl and ClearNoticia clear it per control.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    Private drAcesso As DataRow
    ''' <summary>
    ''' Filled by the GetAcesso call in FormAcessos. Its Gravar, Excluir and Ler levels gate saving,
    ''' deleting and opening; it is set to Nothing when the form closes.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' Composited painting double-buffers the form and all its children, which reduces
            ' flicker when many fields are enabled, cleared or refilled at once.
            cp.ExStyle = cp.ExStyle Or &H2000000 'WS_EX_COMPOSITED
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        'https://docs.microsoft.com/en-us/dotnet/api/system.windows.forms.control.processcmdkey?view=netframework-4.7.2
        'Gerencia chaves em nível de formulário (respostas a teclas de função. i.e. F3, Delete, etc)
        Select Case True
            ' Modifier bits are part of keyData, so Alt+F4 (F4 Or Alt) is far above F11 and falls
            ' to the third case. Every plain F1–F11 key is consumed here and never reaches the
            ' base class, even the ones TeclasAcao ignores.
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            ' Alt+F4 goes through MeClose so the active text box loses its validation handlers
            ' before the form closes.
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(Me.Controls("MeClose"))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    Private Sub TeclasAcao(Tecla As Keys)
        ' F5 and F7 act only when the access level equals exactly 1. F4 and F6 are listed with no
        ' action, so they are swallowed like F1, F2 and F8–F10.
        Select Case Tecla
            Case Keys.F3 : CancelInput()
            Case Keys.F7 : If clsAcesso.Excluir = 1 Then DeleteForm()
            Case Keys.F5 : If clsAcesso.Gravar = 1 Then UPDateForm()
            Case Keys.F11
                If System.Diagnostics.Debugger.IsAttached = True Then
                    Dim objProgramador As New ETL.Programador
                    objProgramador.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
            Case Keys.F4
            Case Keys.F6
        End Select
    End Sub

    ''' <summary>
    ''' Runs on every activation, so the menu buttons follow this form's save and delete rights
    ''' whenever the user switches back to it.
    ''' </summary>
    Private Sub AjusteTributacao_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = Me.Handle
        MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, 0)
    End Sub

    Private Sub AjusteTributacao_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If System.Diagnostics.Debugger.IsAttached = True Then
            If AGEDeclares.Mula.prgActive = 0 Then
                Programador.DDE.Text = Me.Name & "," & Me.Name & ","
            End If
        End If
    End Sub

    ''' <summary>
    ''' Teardown order: the stored form query and the clipboard are cleared, then access is dropped,
    ''' the menu buttons are zeroed, and only then is the form disposed and ExitForm called.
    ''' </summary>
    Private Sub AjusteTributacao_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        DelFormquery(Me.Name.ToString)
        My.Computer.Clipboard.Clear()
        clsAcesso = Nothing
        Me.BackgroundImage = Nothing
        MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    Private Sub AjusteTributacao_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '1.Acesso(), 2.Seletor(), 3.InitializeControls(), 4.GetCRT()
        Select Case True
            ' Select Case True stops at the first true case, so each setup step runs only when the
            ' ones before it succeeded, and GetCRT runs only after all three pass. A missing
            ' movement table shows a message but leaves the form open.
            Case Not FormAcessos()
                MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Me.Close()
            Case Not XESeletor(Me.Controls, Me.Name.ToString)
                Me.Close()
            Case Not InitializeControls()
                MessageBox.Show("Tabela de Movimentos não encontrada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation) 'VD
            Case Else
                GetCRT()
        End Select
    End Sub

    Private Function InitializeControls() As Boolean
        ' Prefers the 'movimentos' row with codigo '1'; if there is none, any single 'movimentos'
        ' row is used. No rows means the load step fails.
        Dim sSQL As String = "if Exists(select 1 from TableList where nome='movimentos' and codigo='1')" & vbCrLf &
            "select Descricao,Codigo from TableList where nome='movimentos' and codigo='1' else " &
            "select Top 1 Descricao,Codigo from TableList where nome='movimentos'"
        Dim tbl As New DataTable
        Using adm As New SqlDataAdapter(sSQL, SQLConnect)
            adm.Fill(tbl)
        End Using
        If tbl.Rows.Count > 0 Then
            Me.Controls("Movimento").Text = tbl.Rows(0)("Descricao")
            Me.Controls("MovimentoNr").Text = tbl.Rows(0)("Codigo")
            ' The values are kept as defaultvalue in the tags so CancelInput can put the movement
            ' back after each save, delete or cancel.
            XETag.SetAttribute(Me.Controls("Movimento"), "defaultvalue", Me.Controls("Movimento").Text)
            XETag.SetAttribute(Me.Controls("MovimentoNr"), "defaultvalue", Me.Controls("MovimentoNr").Text)
            Return True
        Else
            Return False
        End If
    End Function

    Private Function FormAcessos() As Boolean
        Dim qry As New QSQL.UserApl
        drAcesso = qry.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        ' Opening is allowed only when GetAcesso returns a row and the read level is above zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xlb As New XElement(XElement.Parse(DirectCast(Me.Controls("GridStyle"), Label).Tag))
        Dim Browse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        Browse.ShowBrowse(sender, xlb, Nothing)
        Browse.Dispose()
        Dim xn As New XElement(XElement.Parse(sender.Tag.ToString))
        ' The outcome is read back from the sender's Tag after the browse closes, so the result is
        ' True only when its Browse element has choice="true".
        Return If(xn.Element("Browse").Attribute("choice").Value = "true", True, False)
    End Function

    Private Sub ShowNoticia(ByVal sender As Object, ByVal msg As Object)
        ' Appending ",3,2" supplies defaults. An empty error attribute gives "3,2", so the icon
        ' goes to alignment 3 (MiddleRight) with padding 2. An attribute of "1" gives "1,3,2", so
        ' alignment 1 with padding 3.
        Dim Attr As String = XETag.Attribute(sender, "error") & ",3,2"
        Dim vError As String() = Attr.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(vError(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(vError(1)))
        Noticia.SetError(sender, msg)
    End Sub

    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function

    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim ctrlError As Control = (From X As Control In XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), New String() {"TextBox", "Label"}, "nullvalue", New String() {"0"}, "[") Where Noticia.GetError(X) <> "").FirstOrDefault
        ' 0 or 1 converts to False or True, so a control with any non-empty error text makes the
        ' form count as having an error.
        Dim blnError As Boolean = If(ctrlError Is Nothing, 0, 1)
        If blnError = True Then
            If showmsg = True Then
                MessageBox.Show(Noticia.GetError(ctrlError), XETag.Caption(ctrlError), MessageBoxButtons.OK, MessageBoxIcon.Information) 'VD
                If TypeOf ctrlError Is TextBox Then FocusControl(ctrlError)
            End If
        End If
        Return blnError
    End Function

    Private Function ExistNullValue() As Boolean
        Dim blnError As Boolean = False
        With XETag.ControlsEntry(Me.Controls.OfType(Of TextBox), New List(Of Control), New String() {"TextBox"}, "nullvalue", New String() {"0"}, "[")
            ' The first blank text box among those that XETag.ControlsEntry selects with the
            ' nullvalue criteria blocks saving and receives focus.
            Dim ctrlNullValue As Control = (From X As Control In .AsEnumerable Where X.Text = "").FirstOrDefault
            blnError = If(ctrlNullValue Is Nothing, 0, 1)
            If blnError = True Then
                MessageBox.Show("Necessário informar.", XETag.Caption(ctrlNullValue), MessageBoxButtons.OK, MessageBoxIcon.None) 'VD
                FocusControl(ctrlNullValue)
            End If
            Return blnError
        End With
    End Function

    Private Sub FocusControl(sender As Control)
        Select Case True
            ' A hidden or disabled control cannot take focus, so the request is handed to
            ' SetFocusFound instead.
            Case sender.Visible And sender.Enabled : sender.Focus()
            Case Else : SetFocusFound(sender)
        End Select
    End Sub

    Private Function PosIPICodigo(sender As TextBox) As Boolean
        Select Case True
            Case True
                ' MVA stays read-only while the code is empty or SobRegimeNr is not "1".
                DirectCast(Me.Controls("MVA"), TextBox).ReadOnly = sender.Text = "" Or Me.Controls("SobRegimeNr").Text <> "1"
                DirectCast(Me.Controls("BRICMS"), TextBox).ReadOnly = False
        End Select
        GETAjuste(sender)
        Return True
    End Function

    Private Function ClearIPICodigo(sender As Control) As Boolean
        Select Case True
            Case True
                sender.Text = ""
                ' The text was just cleared, so this expression is always True and MVA ends
                ' read-only; MVA and BRICMS are then emptied before the lookup runs again.
                DirectCast(Me.Controls("MVA"), TextBox).ReadOnly = sender.Text = "" Or Me.Controls("SobRegimeNr").Text <> "1"
                DirectCast(Me.Controls("BRICMS"), TextBox).ReadOnly = True
                ClearArray({"MVA", "BRICMS"})
        End Select
        GETAjuste(sender)
        Return True
    End Function

    Private Function ClearSobRegime(sender As Control) As Boolean
        DirectCast(Me.Controls("MVA"), TextBox).ReadOnly = True
        ClearArray({"MVA"})
        ClearRelation(sender)
        Return True
    End Function

    Private Sub ResetMVA()
        Select Case True
            ' MVA is editable only when IPICodigo is filled and SobRegimeNr is exactly "1". For
            ' example, SobRegimeNr "0" or "-1" locks and blanks it whatever the code holds.
            Case Me.Controls("IPICodigo").Text = "" Or Me.Controls("SobRegimeNr").Text <> "1"
                DirectCast(Me.Controls("MVA"), TextBox).ReadOnly = True
                Me.Controls("MVA").Text = ""
            Case Me.Controls("SobRegimeNr").Text = "0"
                DirectCast(Me.Controls("MVA"), TextBox).ReadOnly = True
                Me.Controls("MVA").Text = ""
            Case Else
                DirectCast(Me.Controls("MVA"), TextBox).ReadOnly = False
        End Select
    End Sub

    Private Function PosSobRegime(sender As TextBox) As Boolean
        ResetMVA()
        GETAjuste(sender)
        Return True
    End Function

    Private Function PosRegimer(sender As TextBox) As Boolean
        GetCRT()
        GETAjuste(sender)
        Return True
    End Function

    Private Function PosRegimea(sender As TextBox) As Boolean
        GETAjuste(sender)
        Return True
    End Function

    Private Function EscCSTICMS(sender As Control) As Boolean
        If Me.Controls("CSOSN").Enabled = False Then
            ' Stores a window handle as the sender's focusfound target: CSTIPI when CSOSN is
            ' disabled by GetCRT, otherwise CSOSN.
            XETag.SetAttribute(sender, "focusfound", Me.Controls("CSTIPI").Handle)
        Else
            XETag.SetAttribute(sender, "focusfound", Me.Controls("CSOSN").Handle)
        End If
        Return True
    End Function

    Private Function PreIPI(sender As TextBox) As Boolean
        ' Each rate box is editable only once its matching CST code has been entered.
        sender.ReadOnly = Me.Controls("CSTIPI").Text = ""
        Return True
    End Function

    Private Function PrePIS(sender As TextBox) As Boolean
        sender.ReadOnly = Me.Controls("CSTPIS").Text = ""
        Return True
    End Function

    Private Function PreCOFINS(sender As TextBox) As Boolean
        sender.ReadOnly = Me.Controls("CSTCOFINS").Text = ""
        Return True
    End Function

    Private Function PosAjusteNr(sender As TextBox) As Boolean
        ' After an adjustment is loaded, MVA and BRICMS are both locked when there is no IPI code.
        ' GetCRT then re-applies the CST/CSOSN enabling for the loaded values.
        Dim Tst As Boolean = Me.Controls("IPICodigo").Text = ""
        DirectCast(Me.Controls("MVA"), TextBox).ReadOnly = Tst
        DirectCast(Me.Controls("BRICMS"), TextBox).ReadOnly = Tst
        GetCRT()
        Return True
    End Function

    Private Function PosxAjusteNr(sender As TextBox) As Boolean
        Dim Tst As Boolean = False
        ' Here MVA stays locked if it came back empty or SobRegimeNr is not "1". BRICMS is always
        ' unlocked, and three identifying fields are blanked before GetCRT re-applies the groups.
        DirectCast(Me.Controls("MVA"), TextBox).ReadOnly = Me.Controls("MVA").Text = "" Or Me.Controls("SobRegimeNr").Text <> "1"
        DirectCast(Me.Controls("BRICMS"), TextBox).ReadOnly = Tst
        ClearArray({"Inscricao", "Fabricacao", "SobRegime"})
        GetCRT()
        Return True
    End Function

    Private Sub CancelInput()
        ext.LoadMoment(Me, True)
        ' Restores the movement fields from the defaults saved by InitializeControls, so a reset
        ' keeps the form's starting movement.
        Me.Controls("Movimento").Text = XETag.Attribute(Me.Controls("Movimento"), "defaultvalue")
        Me.Controls("MovimentoNr").Text = XETag.Attribute(Me.Controls("MovimentoNr"), "defaultvalue")
        Me.Controls("AjusteNr").Focus()
    End Sub

    Private Function UPDateForm() As Integer
        ' The Ajuste flag string is rebuilt from the current fields before validation, so it
        ' always matches what is saved.
        Me.Controls("Ajuste").Text = SETAjuste()

        ' retVal greater than 0 means saved. msgSucess is the text shown to the user, including
        ' data-level refusals. msgError holds exception text, which is only logged.
        Dim iExec As (retVal As Integer,
                      msgSucess As String,
                      msgError As String) = (0, "", "")

        SetUSer()
        Select Case True
            ' A validation failure returns 0 before any database write. An empty AjusteNr means a
            ' new record; otherwise the loaded record is updated.
            Case Not VDDataEntry() : Return iExec.retVal
            Case Not VDRegras() : Return iExec.retVal
            ' VB tuples convert by position, so InsertForm's (val, sucess, except) maps onto
            ' (retVal, msgSucess, msgError).
            Case Me.Controls("AjusteNr").Text = "" : iExec = InsertForm()
            Case Else : iExec = EditForm()
        End Select

        ' Only exceptions are logged. A successful edit sets no message, so it just resets the
        ' form.
        If iExec.msgError <> "" Then AGESaveLog(String.Format("{0}-UPDateForm", Me.Name), iExec.msgSucess, iExec.msgError)
        If iExec.msgSucess <> "" Then MessageBox.Show(iExec.msgSucess, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If iExec.retVal > 0 Then CancelInput()
        Return iExec.retVal
    End Function

    Private Function InsertForm() As (val As Integer, sucess As String, except As String)
        Dim iRet As (val As Integer, sucess As String, except As String) = (0, "", "")

        Dim ctrlsInsert As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+"})
        Dim ctrlslblInsert As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Label), "insert", False, {".u-"})
        Dim pars As New List(Of SqlParameter)
        CtrlsParameters(ctrlsInsert.Concat(ctrlslblInsert), pars, False)

        ' Columns come from each control's AliasIns and values from @ plus its name. For example,
        ' controls A and B give "Insert Into AjusteTributacao(aliasA,aliasB) Values(@A,@B)".
        Dim strfields As String = "Insert Into AjusteTributacao("
        Dim strvalues As String = ") Values("
        For Each ctrl As Control In ctrlsInsert.Concat(ctrlslblInsert)
            With ctrl
                strfields += XETag.AliasIns(ctrl) + ","
                strvalues += "@" + ctrl.Name + ","
            End With
        Next
        strfields = strfields.TrimEnd(",")
        strvalues = strvalues.TrimEnd(",") + ")"

        ' Controls marked ".ix." in notify form the duplicate check. Each adds either alias=@name
        ' or its raw extend condition.
        Dim ctrlsNotify As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "notify", False, {".ix."})

        Dim strExists As String = "Select @ret=AjusteNr From AjusteTributacao Where "
        For Each ctrlN As Control In ctrlsNotify
            Dim strExtend = XETag.Attribute(ctrlN, "extend")
            If strExtend = "" Then
                strExists += $"{XETag.AliasIns(ctrlN)}=@{ctrlN.Name} And "
            Else
                strExists += $"{strExtend} And "
            End If
        Next
        ' Removes the trailing " And " (5 characters); this trim assumes the loop added at least
        ' one condition.
        strExists = strExists.Substring(0, strExists.Length - " And ".Length)

        ' One batch does the check and the insert. It returns either the new identity or a text
        ' message naming the existing AjusteNr, so a duplicate is never inserted.
        Dim strIns As String = $"Declare @ret as Decimal;{vbCr} {strExists} {vbCr}" &
                               $" if @ret Is Null begin {strfields + strvalues}{vbCr}" &
                               $" SELECT SCOPE_IDENTITY() ret end" & vbCrLf &
                               " else begin Select Concat('Já existe um Ajuste para estes dados.(',@ret,')') ret end"

        Using dbCmd As SqlTransaction = SQLConnect.BeginTransaction
            Try
                Using cmd As New SqlCommand With {.CommandText = strIns, .Connection = SQLConnect, .Transaction = dbCmd}
                    cmd.Parameters.AddRange(pars.ToArray)
                    ' A SELECT that only assigns @ret returns no rows, so the scalar is the first
                    ' column of the later SELECT: a number on success, text otherwise.
                    Dim objretVal = cmd.ExecuteScalar
                    Select Case True
                        Case IsNumeric(objretVal)
                            iRet.val = 1
                            iRet.sucess = $"Ajuste gravado com nº {objretVal}"
                        Case Else
                            iRet.val = 0
                            ' Thrown inside the Try so the transaction is rolled back through the
                            ' first Catch, and the server's message becomes the text shown to the
                            ' user.
                            Throw New AGEClass.DataException(objretVal.ToString)
                    End Select
                End Using
                dbCmd.Commit()
            Catch ex As AGEClass.DataException
                dbCmd.Rollback()
                iRet.val = 0
                iRet.sucess = ex.Message
            Catch ex As Exception
                dbCmd.Rollback()
                iRet.val = 0
                iRet.except = ex.Message
                iRet.sucess = "Não foi possível inserir Ajuste."
            End Try
        End Using
        Return iRet
    End Function

    Private Function EditForm() As (val As Integer, sucess As String, except As String)
        Dim iRet As (val As Integer, sucess As String, except As String) = (0, "", "")

        Dim ctrlsEdit As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+"})
        Dim ctrlslblEdit As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Label), "insert", False, {".u+"})
        Dim pars As New List(Of SqlParameter)
        CtrlsParameters(ctrlsEdit.Concat(ctrlslblEdit), pars, False)
        ' UPDateForm calls this only when AjusteNr is not empty. The label filter is ".u+" here
        ' but ".u-" on insert, so the two statements write different label columns.
        pars.Add(New SqlParameter("@AjusteNr", CDec(Me.Controls("AjusteNr").Text)))

        Dim strSQLEdit As String = "Update AjusteTributacao Set "
        For Each ctrl As Control In ctrlsEdit.Concat(ctrlslblEdit)
            strSQLEdit += $"{XETag.AliasIns(ctrl)}=@{ctrl.Name},"
        Next
        strSQLEdit = strSQLEdit.TrimEnd(",") & " Where AjusteNr=@AjusteNr"

        Dim strExists As String = "Select @ret=AjusteNr From AjusteTributacao Where AjusteNr=@AjusteNr"
        ' The update runs only if the record still exists. @@ROWCOUNT comes back as a number;
        ' otherwise a text message says the adjustment may have been deleted by another user.
        Dim strIns As String = $"Declare @ret as Decimal;{vbCr} {strExists} {vbCr}" &
                               $" if not @ret Is Null begin {strSQLEdit}{vbCr}" &
                               $" SELECT @@ROWCOUNT ret end" & vbCrLf &
                               $" else begin Select Concat('Não encontrado Ajuste ',@AjusteNr,', para edição.',CHAR(13),'Possível exclusão por outro usuário.') ret end"
        Using dbCmd As SqlTransaction = SQLConnect.BeginTransaction
            Try
                Using cmd As New SqlCommand With {.CommandText = strIns, .Connection = SQLConnect, .Transaction = dbCmd}
                    cmd.Parameters.AddRange(pars.ToArray)
                    Dim objretVal = cmd.ExecuteScalar
                    Select Case True
                        Case IsNumeric(objretVal)
                            iRet.val = 1
                        Case Else
                            iRet.val = 0
                            Throw New AGEClass.DataException(objretVal.ToString)
                    End Select
                End Using
                dbCmd.Commit()
            Catch ex As AGEClass.DataException
                dbCmd.Rollback()
                iRet.val = 0
                iRet.sucess = ex.Message
            Catch ex As Exception
                dbCmd.Rollback()
                iRet.val = 0
                iRet.except = ex.Message
                iRet.sucess = "Não foi possível Editar Ajuste."
            End Try
        End Using
        Return iRet
    End Function

    Private Function VDActiveControl() As Boolean
        Dim VDTest As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing
            ' Only controls exactly of type TextBox are checked. No active control or any other
            ' type counts as valid. A failed check puts the tag attribute's value back into the
            ' text.
            Case Me.ActiveControl.GetType Is GetType(TextBox)
                VDTest = OForm.Funcs.VDActiveControl(DirectCast(Me.ActiveControl, TextBox))
                If VDTest = True Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    Me.ActiveControl.Text = XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else

        End Select
        Return VDTest
    End Function

    Private Function VDDataEntry() As Boolean
        ' The connection is checked first, because both saving paths open a transaction on
        ' SQLConnect.
        Dim VDTest As Boolean = CheckConnect()
        If VDTest = False Then Return VDTest
        VDTest = False

        Select Case True
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case Else
                VDTest = True
        End Select

        Return VDTest
    End Function

    Private Function VDRegras() As Boolean
        Dim blnError As Boolean = False
        ' All rule-1 identifiers blank blocks saving; one filled is enough. If that passes, the
        ' same all-blank test runs on rule-2 values. An empty set counts as all blank.
        Dim ltCtrlsRuleI As List(Of Control) = (From T As Control In Me.Controls.OfType(Of Control) Where XETag.Attribute(T, "rule") = "1"
        ).ToList
        With ltCtrlsRuleI
            blnError = Aggregate X As Control In ltCtrlsRuleI Into All(X.Text = "")
            If blnError = True Then
                Dim strI As String = "Identificadores míninos para compor um Ajuste."
                For Each ctrl As Control In ltCtrlsRuleI
                    strI += vbCr + XETag.Caption(ctrl)
                Next
                MessageBox.Show(strI, "Necessário Informar", MessageBoxButtons.OK, MessageBoxIcon.Information) 'VD
                Me.Controls("IPICodigo").Focus()
            Else
                .Clear()
                ltCtrlsRuleI = (From T As Control In Me.Controls.OfType(Of Control) Where XETag.Attribute(T, "rule") = "2"
                                ).ToList
                blnError = Aggregate X As Control In ltCtrlsRuleI Into All(X.Text = "")
                If blnError = True Then
                    Dim strI As String = "Valores míminos para compor um Ajuste."
                    For Each ctrl As Control In ltCtrlsRuleI
                        strI += vbCr + XETag.Caption(ctrl)
                    Next
                    MessageBox.Show(strI, "Necessário Informar", MessageBoxButtons.OK, MessageBoxIcon.Information) 'VD
                    Me.Controls("MVA").Focus()
                End If
            End If
        End With
        Return Not blnError
    End Function

    Private Function SETAjuste() As String
        ' Builds a 14-character flag string: "1111" followed by one digit per field, 1 when set.
        ' Text fields count as unset when blank, Nr fields when "-1". For example, only UFA and
        ' IPICodigo set gives "11111000100000".
        Dim str As String = "1111"
        str = str & IIf(Me.Controls("UFA").Text = "", 0, 1)
        str = str & IIf(Me.Controls("InscricaoNr").Text = "-1", 0, 1)
        str = str & IIf(Me.Controls("OperacaoNr").Text = "-1", 0, 1)
        str = str & IIf(Me.Controls("UsoNr").Text = "-1", 0, 1)
        str = str & IIf(Me.Controls("IPICodigo").Text = "", 0, 1)
        str = str & IIf(Me.Controls("FabricacaoNr").Text = "-1", 0, 1)
        str = str & IIf(Me.Controls("SobRegimeNr").Text = "-1", 0, 1)
        str = str & IIf(Me.Controls("STAntecipada").Text = "-1", 0, 1)
        str = str & IIf(Me.Controls("ColaboradorNr").Text = "", 0, 1) & IIf(Me.Controls("GrupoNr").Text = "", 0, 1)
        Return str
    End Function

    Private Function ClearControls(sender As Control) As Boolean

        Dim rel As String = XETag.Attribute(sender, "relation")
        ' Uses substring matching on the relation attribute, so a sender with an empty relation
        ' matches and clears every control.
        Dim ctrls As List(Of Control) = (From T As Control In Me.Controls.OfType(Of Control) Where XETag.Attribute(T, "relation").Contains(rel)).ToList
        OForm.Controls.ClearControls(ctrls)
        Return True
    End Function

    Private Function ClearRelation(sender As Control) As Boolean
        Dim rel As String = XETag.Attribute(sender, "relation")
        Dim ctrls As List(Of Control) = (From T As Control In Me.Controls.OfType(Of Control) Where XETag.Attribute(T, "relation").Contains(rel)).ToList
        OForm.Controls.ClearControls(ctrls)
        Return GETAjuste(sender)
    End Function

    Private Function GETAjuste(sender As Control) As Boolean

        Dim blnFind As Boolean = True

        Dim xml As XElement = XElement.Parse(Me.Controls("Ajuste").Tag)
        With xml.Element("Get")
            ' The Get element in Ajuste's Tag names the query passed to GetQuery. An empty first
            ' element ends the lookup with False before any database call.
            Dim arrGet As String() = GetQuery(Me.Name, .@query, .@number)
            If arrGet(0) = "" Then Return 0
            Dim ctrlsNotify As List(Of Control) = (From T In Me.Controls.OfType(Of Control) Where XETag.Attribute(T, "notify").Contains(".ix.")).ToList

            Dim pars As New List(Of SqlParameter) : CtrlsParameters(ctrlsNotify, pars, False)

            Dim dtRight As New DataTable
            Using adtRight As New SqlDataAdapter(arrGet(0), SQLConnect)
                adtRight.SelectCommand.Parameters.AddRange(pars.ToArray)
                ClipDeclare(pars)
                adtRight.Fill(dtRight)
            End Using
            ' The notify controls supply the parameters. Any rows found fill only the controls
            ' whose names match result columns, using the first row.
            blnFind = dtRight.Rows.Count > 0
            If blnFind = True Then
                'Select controls based on sqlquery
                ctrlsNotify.Clear()
                ctrlsNotify = (From T In dtRight.Columns.Cast(Of Object)
                               Where Me.Controls.Item(T.ColumnName) IsNot Nothing Select Me.Controls.Item(T.ColumnName)).Cast(Of Control).ToList
                DROfControls(ctrlsNotify, dtRight.Rows(0))
            Else
                ' With no match, the previously loaded adjustment's identity and fiscal message
                ' fields are blanked, so an update cannot target a stale AjusteNr.
                ClearArray({"AjusteNr", "Referencia", "Validade", "CDMSGFiscal", "MsgFiscal"})
            End If
        End With

        ' The result is True whenever a query ran, found or not; only a missing query gives False.
        Return True
    End Function

    Private Sub EnableArray(aCtrls() As String, TF As Boolean)
        For Each Key As String In aCtrls
            Me.Controls(Key).Enabled = TF
        Next
    End Sub

    Private Sub ClearArray(aCtrls() As String)
        For Each Key As String In aCtrls
            Me.Controls(Key).Text = ""
        Next
    End Sub

    Private Function GetCRT() As Boolean
        Select Case True
            Case True
                ' "cst" or any other value enables only the CST ICMS group. "csosn" with
                ' MovimentoNr "0" or "2" enables both groups. "csosn" with any other movement
                ' enables only CSOSN. Whichever code field is disabled is also blanked, so no
                ' stale code is saved.
                Select Case Me.Controls("CSTR").Text.ToLower
                    Case "cst"
                        EnableArray({"CSTICMS", "BWCSTICMS", "DCSTICMS"}, True)
                        EnableArray({"CSOSN", "BWCSOSN", "DCSOSN"}, False)
                        ClearArray({"CSOSN", "DCSOSN"})
                    Case "csosn"
                        Select Case Me.Controls("MovimentoNr").Text
                            Case "0", "2"
                                EnableArray({"CSTICMS", "BWCSTICMS", "DCSTICMS"}, True)
                                EnableArray({"CSOSN", "BWCSOSN", "DCSOSN"}, True)
                                ClearArray({"CSOSN", "DCSOSN"})
                            Case Else
                                EnableArray({"CSOSN", "BWCSOSN", "DCSOSN"}, True)
                                EnableArray({"CSTICMS", "BWCSTICMS", "DCSTICMS"}, False)
                                ClearArray({"CSTICMS", "DCSTICMS"})
                        End Select
                    Case Else
                        EnableArray({"CSTICMS", "BWCSTICMS", "DCSTICMS"}, True)
                        EnableArray({"CSOSN", "BWCSOSN", "DCSOSN"}, False)
                        ClearArray({"CSOSN", "DCSOSN"})
                End Select
        End Select
        Return True
    End Function

    Private Sub DeleteForm()
        If Me.Controls("AjusteNr").Text = "" Then Return
        ' The AjusteNr text goes through DBNumber before being joined into the SQL. A result above
        ' zero is treated as deleted.
        Dim SQLAjuste As String = "Delete From AjusteTributacao Where AjusteNr=" & DBNumber(Me.Controls("AjusteNr").Text)
        Select Case moInsertSql(SQLAjuste, Nothing, Nothing)
            Case Is > 0
                MessageBox.Show("Ajuste excluído com sucesso.", "Exclusão")
                CancelInput()
            Case Else
                MessageBox.Show(IIf(AGEDeclares.Mula.var <> "", AGEDeclares.Mula.var, "Não foi possível efetuar exclusão."), "Exclusão")
                Me.Controls("AjusteNr").Focus()
        End Select
        ' Mula.var carries the failure text from moInsertSql. It is reset so a later failure does
        ' not show an old message.
        AGEDeclares.Mula.var = ""
    End Sub

    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Return Nothing
        Select Case Me.ActiveControl.GetType() 'VD
            Case GetType(TextBox)
                ' Removing the validation handlers from the focused text box lets the form close
                ' without validating a half-typed value. RestoreTextValidating attaches them
                ' again.
                RemoveHandler Me.ActiveControl.Validating, AddressOf TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf TextValidated
                Return Me.ActiveControl
            Case Else
                Return Nothing
        End Select
    End Function

    Private Sub RestoreTextValidating(ByVal sender As TextBox)
        AddHandler sender.Validating, AddressOf TextValidating
        AddHandler sender.Validated, AddressOf TextValidated
    End Sub

    Private Sub SetUSer()
        For Each key As String In {"UserCad", "UserAlt"}
            XETag.SetAttribute(Me.Controls(key), "defaultvalue", keyUserNr.ToString)
        Next
        ' Both timestamps use day/month/year with milliseconds, and the user number is stored as
        ' the default for both user fields before any save.
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        ' Any error while detaching handlers is ignored so the close always proceeds.
        Try : CheckExitForm() : Catch : End Try
        Me.Close()
        Return True
    End Function

End Class
