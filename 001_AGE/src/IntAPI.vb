' A Windows form that edits the WebAPI records of one PVendaNr, each keyed by Aplicacao and
' holding a URL, two tokens, an IntAut flag and a TransacaoNr. On load it checks the user's
' access, finds the grid and builds its DataTable from the controls named in the grid's "notify"
' tag attribute. Typing a PVendaNr fills dtDados, which the grid is bound to, and typing an
' Aplicacao loads that row into the input controls. InsertGrid validates the input, then UpInsForm
' encodes the tokens and runs a single insert-or-update batch in a transaction. PopGrid then
' mirrors the saved row into dtDados, and RemoveRow deletes both the database row and the grid
' row. Behaviour is driven by XML kept in each control's Tag ("insert", "notify", "nullvalue",
' "format", "error").
Imports SerializeXML
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports AGEWEB
Imports AGEClass
Imports System.ServiceModel
Imports System.Net.Http
Imports Newtonsoft.Json
Imports OForm

Public Class IntAPI
    ''' <summary>
    ''' Holds the per-control validation messages; ShowNoticia sets them and ExistNoticia looks for
    ''' any that remain.
    ''' </summary>
    Dim Noticia As New ErrorProvider
    Dim TTipForm As ToolTip
    ''' <summary>
    ''' The table the grid is bound to. InitGrid replaces it once, and afterwards it is only cleared
    ''' and refilled, so the binding and the Aplicacao primary key survive.
    ''' </summary>
    Dim dtDados As New DataTable
    Dim dgDados As MeGrid.Grid
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos; Ler gates opening the form, Gravar enables the insert
    ''' button and Excluir gates RemoveRow.
    ''' </summary>
    Dim clsAcesso As New AGEClass.Acessocls
    ''' <summary>
    ''' Set to True by PosAplicacao when no WebAPI row exists for the typed Aplicacao, and reset
    ''' after a save or a cancel.
    ''' </summary>
    Dim NewLine As Boolean = False
    ''' <summary>
    ''' Any key from F1 up to F11 is consumed here and passed to TeclasAcao, while F12 falls outside
    ''' the range. A function key pressed with Shift or Ctrl adds a modifier bit, so its value
    ''' exceeds F12 and it goes to the base handler. Alt+F4 is routed to MeClose.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        '13 = Enter
        '27 = Esc
        '40 = Down
        '38 = Up
        '37 = Left
        '39 = right
        '112 F1
        '113 F2
        '114 F3
        '115 F4
        '116 F5
        '117 F6
        '118 F7
        '119 F8
        '120 F9
        Select Case True
            Case (keyData >= Keys.F1 And keyData < Keys.F12)
                TeclasAcao(keyData)
                Return True
            Case (keyData = Keys.Back)
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case (keyData = (Keys.Alt Or Keys.F4))
                MeClose(Controls("MeClose"))
                Return True
        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' F1 opens a support search in the browser, with spaces in the form caption replaced by "+".
    ''' F3 clears the input through CancelInput. F11 acts only while a debugger is attached. Other
    ''' function keys are swallowed without action.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                System.Diagnostics.Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
        End Select
        If System.Diagnostics.Debugger.IsAttached Then
            Select Case Tecla
                Case Keys.F11
                    Dim pg As ETL.Programador = New ETL.Programador
                    pg.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
            End Select
        End If

    End Sub
    ''' <summary>
    ''' GetAcesso fills clsAcesso through its last argument. Access needs both a returned row and
    ''' read permission; VB "And" evaluates both sides.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim cls As New QSQL.UserApl
        drAcesso = cls.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, clsAcesso)
        Return (Not drAcesso Is Nothing And clsAcesso.Ler)
    End Function
    ''' <summary>
    ''' The access check runs first and XESeletor second; if either fails, the form closes before
    ''' the grid is looked up or initialised.
    ''' </summary>
    Private Sub IntAPI_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If
        If Not Funcs.XESeletor(Controls, Me.Name) Then
            Me.Close()
            Exit Sub
        End If
        ' The grid is searched for recursively, so it may sit inside a container; the suppressing
        ' DataError handler is attached before data is bound.
        dgDados = Controls.Find("dgdados", True).FirstOrDefault
        AddHandler dgDados.DataError, AddressOf DG_DataError
        Controls("GradeIns").Enabled = clsAcesso.Gravar
        InitGrid()
        SetUSer()
    End Sub
    ''' <summary>
    ''' Builds the browse style from the XML in the GridStyle label's Tag. It returns true only when
    ''' the "choice" attribute of this form's own Tag XML reads "true" after the browse has run.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xestyle As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Using r = New ETL.ETLBrowse
            r.ShowInTaskbar = False
            r.ShowBrowse(sender, xestyle, Nothing)
        End Using
        Dim xe As New XElement(XElement.Parse(Me.Tag.ToString))
        Return xe.Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Same as ShowBrowse, but hands the browse an explicit DataTable to list instead of Nothing.
    ''' </summary>
    Private Function ShowDataTable(sender As Control, dt As DataTable) As Boolean
        Dim xestyle As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Using r = New ETL.ETLBrowse
            r.ShowInTaskbar = False
            r.ShowBrowse(sender, xestyle, dt)
        End Using
        Dim xe As New XElement(XElement.Parse(Me.Tag.ToString))
        Return xe.Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' The result is read from the "return" attribute of the button's tag after
    ''' EditControl.ShowForm runs.
    ''' </summary>
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        Dim r As New EditControl With {.ShowInTaskbar = False}
        r.ShowForm(sender, "")
        Return XETag.Attribute(sender, "return") = "true"
    End Function
    ''' <summary>
    ''' Offers the names of the public instance fields of AGEWEB.Sites as choices, one row per field
    ''' in an "Aplicacao" column, through ShowDataTable.
    ''' </summary>
    Private Function ShowAplicacao(sender As Control) As Boolean

        Dim WSite = New AGEWEB.Sites
        Dim WSiteType = WSite.GetType()
        Dim Fields = WSiteType.GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
        Dim dtv As New DataTable
        dtv.Columns.Add("Aplicacao")
        For Each f As System.Reflection.FieldInfo In Fields
            Dim dr = dtv.NewRow()
            dr("Aplicacao") = f.Name
            dtv.Rows.Add(dr)
        Next
        Return ShowDataTable(sender, dtv)
    End Function

    ''' <summary>
    ''' Clears every sibling control whose "relation" attribute matches the sender's own "relation"
    ''' value.
    ''' </summary>
    Private Function ClearRelation(sender As TextBox) As Boolean
        Dim xe As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim cs As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control), "relation", False, xe.Attribute("relation").Value)
        OForm.Controls.ClearControls(cs)
        Return True
    End Function
    ''' <summary>
    ''' Copies the clicked row into the insert controls listed in the grid's "notify" attribute, in
    ''' TabIndex order. Check boxes take the cell value as Boolean, and the others take the
    ''' formatted text. Both tokens are then passed through DeCodpwds so they can be edited, and
    ''' focus goes to the first control.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        Dim notif = XETag.Attribute(CType(dgr.DataGridView, Control), "notify").Split(",")
        Dim css1 = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, notif).OrderBy(Function(X) X.TabIndex)
        For Each c In css1
            If TypeOf (c) Is Galdenix.Check Then
                CType(c, Galdenix.Check).Checked = CType(dgr.Cells(c.Name).Value, Boolean)
            Else
                c.Text = CStr(dgr.Cells(c.Name).FormattedValue)
            End If
        Next
        Controls("CToken").Text = AGEWEB.DeCodpwds(Controls("CToken").Text, AGEWeb.PermissaoAcesso(AGEMDI.Handle))
        Controls("AToken").Text = AGEWEB.DeCodpwds(Controls("AToken").Text, AGEWeb.PermissaoAcesso(AGEMDI.Handle))
        css1.First.Focus()
    End Sub
    ''' <summary>
    ''' Cancelling suppresses the grid's default error dialog for bad cell values.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub

#Region "DBLClick's"
    Private Function EscPVenda(sender As TextBox) As Boolean
        PosPVendaNr(Controls("PVendaNr"))
        Return True
    End Function
    ''' <summary>
    ''' Clears the rows instead of replacing the table, so the grid binding and primary key stay
    ''' intact. CDec throws if the PVendaNr text is not numeric. IntAut is cast to bit so it fills
    ''' as a Boolean.
    ''' </summary>
    Private Function PosPVendaNr(sender As TextBox) As Boolean
        '   Carrega Grid  API
        Dim sql As String = "select Aplicacao,URL,AToken,CToken,cast(IntAut as bit) IntAut,WA.TransacaoNr,IP.Transacao" &
        " From WebAPI WA inner join PVenda PV On PV.PVendaNr=WA.PVendaNr " & vbCrLf &
        "Left Join IndPres IP on IP.TransacaoNr=WA.TransacaoNr Where WA.PVendaNr=@PVendaNr Order By Aplicacao"
        ' Rows are cleared before Fill because the fill adds to the rows already in the table.
        dtDados.Rows.Clear()
        Using da As New SqlDataAdapter(sql, ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.Add(New SqlParameter("@PVendaNr", CDec(sender.Text)))
            da.Fill(dtDados)
        End Using
        Return True
    End Function
    Private Function EscAplicacao(sender As TextBox) As Boolean
        Return PosAplicacao(Controls("Aplicacao"))
    End Function
    ''' <summary>
    ''' The local dtDados shadows the field, so this lookup never touches the grid. Returns False
    ''' when no PVendaNr has been typed.
    ''' </summary>
    Private Function PosAplicacao(sender As TextBox) As Boolean
        If Controls("PvendaNr").Text = "" Then Return False
        Dim sql As String = "select URL,AToken,CToken,cast(IntAut as bit) IntAut,WA.TransacaoNr,IP.Transacao" &
        " From WebAPI WA inner join PVenda PV On PV.PVendaNr=WA.PVendaNr " & vbCrLf &
        "Left Join IndPres IP on IP.TransacaoNr=WA.TransacaoNr Where WA.PVendaNr=@PVendaNr and Aplicacao=@Aplicacao"
        Dim dtDados As New DataTable
        Using da As New SqlDataAdapter(sql, ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.Add(New SqlParameter("@PVendaNr", CDec(Controls("PVendaNr").Text)))
            da.SelectCommand.Parameters.Add(New SqlParameter("@Aplicacao", Controls("Aplicacao").Text))
            da.Fill(dtDados)
        End Using
        ' Only result columns that have a control with the same name are filled or cleared.
        Dim cs = (From T As DataColumn In dtDados.Columns.Cast(Of Object)
                  Where Controls(T.ColumnName) IsNot Nothing
                  Select Controls(T.ColumnName)).ToList
        ' For example, PVendaNr 10 with an Aplicacao that has no WebAPI row returns no rows. The
        ' controls are then cleared and NewLine becomes True, marking a new record.
        If dtDados.Rows.Count > 0 Then
            Funcs.DROfControls(cs, dtDados.Rows(0))
            NewLine = False
        Else
            OForm.Controls.ClearControls(cs)
            NewLine = True
        End If
        Return True
    End Function
    Private Function ClearEmpresa(sender As TextBox) As Boolean
        CancelInput(False)

        Return True
    End Function

#End Region

#Region "Grid"
    ''' <summary>
    ''' Validation handlers are detached from the active TextBox while the form is reset and its
    ''' grid rows are emptied, then attached again. Focus goes to the last visible, enabled,
    ''' tab-stop TextBox among the form's top-level controls.
    ''' </summary>
    Private Sub CancelInput(Optional focus As Boolean = True)
        Dim txtc As Control = CheckExitForm()
        Noticia.Clear()
        ext.LoadMoment(Me, True)
        dtDados.Rows.Clear()
        If txtc IsNot Nothing Then
            RestoreTextValidating(txtc)
        End If
        If focus Then
            Dim txt = Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop)
            txt.Focus()
        End If
        NewLine = False
    End Sub
    ''' <summary>
    ''' The type check is exact, so only a plain TextBox loses its handlers. The control is returned
    ''' so the caller can call RestoreTextValidating on it; Nothing means nothing was detached.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing
        Select Case ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler ActiveControl.Validating, AddressOf Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf Funcs.TextValidated
                Return ActiveControl
            Case Else
                Return Nothing
        End Select

    End Function
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf Funcs.TextValidating
        AddHandler sender.Validated, AddressOf Funcs.TextValidated
    End Sub
    ''' <summary>
    ''' The grid columns come from the controls named in the grid's "notify" attribute. Making
    ''' Aplicacao the primary key lets PopGrid use Rows.Find on it, and adding a second row with the
    ''' same Aplicacao throws.
    ''' </summary>
    Private Sub InitGrid()
        Dim notif = XETag.Attribute(CType(dgDados, Control), "notify").Split(",")
        Dim css As IOrderedEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, notif).OrderBy(Function(X) X.TabIndex)
        dtDados = New DataTable
        dtDados = DBSQL.Funcs.ControlsCreateTable(css)
        dtDados.DefaultView.Sort = "Aplicacao"
        dtDados.PrimaryKey = {dtDados.Columns("Aplicacao")}
        With dgDados
            .DataSource = dtDados
            .EditMode = DataGridViewEditMode.EditProgrammatically
            For Each obj As Control In css
                ' Each column is named after the control's insert alias and copies its visibility,
                ' format and alignment. The width is the control width plus "colw": a 120-pixel
                ' control with colw "30" gives 150, and Val turns a blank colw into 0.
                Dim fld = XETag.AliasIns(obj)
                .Columns(fld).Visible = obj.Visible
                .Columns(fld).DefaultCellStyle.Format = XETag.Attribute(obj, "format")
                .Columns(fld).DefaultCellStyle.Alignment = CInt(XETag.Attribute(obj, "cola"))
                .Columns(fld).Width = obj.Width + Val(XETag.Attribute(obj, "colw"))
                .Columns(fld).HeaderCell.Tag = "<row />"
            Next
        End With
        ' The last visible column fills the remaining width of the grid.
        Dim lc As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        lc.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

#End Region

#Region "Valida Entrada"
    ''' <summary>
    ''' Only a plain TextBox is validated, and with no active control the result is True. On failure
    ''' the text reverts to the control's "tag" attribute value.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim ret As Boolean = True
        Select Case True
            Case (Me.ActiveControl Is Nothing)
            Case (Me.ActiveControl.GetType = GetType(TextBox))
                ret = Funcs.VDActiveControl(Me.ActiveControl)
                If ret Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    Me.ActiveControl.Text = XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return ret
    End Function
    ''' <summary>
    ''' Finds the first entry control (TextBox or Label) that still carries an error message. It
    ''' shows that message under the control's caption and focuses the control only if it is a
    ''' TextBox.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim css As Control = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control),
                                           {"TextBox", "Label"},
                                           "nullvalue",
                                           {"0"},
                                           "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim ret = css IsNot Nothing
        If ret And showmsg Then
            MessageBox.Show(Noticia.GetError(css), XETag.Caption(CType(css, Control)), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf (css) Is TextBox Then
                FocusControl(css)
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' The "error" attribute may hold "alignment,padding", and ",3,2" is appended as a fallback. An
    ''' empty attribute gives "3,2" after TrimStart, which is MiddleRight with padding 2. An
    ''' attribute of "1,5" gives "1,5,3,2", which is TopRight with padding 5.
    ''' </summary>
    Private Sub ShowNoticia(ByVal sender As Object, ByVal msg As Object)
        Dim errorbyxml As String = XETag.Attribute(CType(sender, Control), "error")
        Dim rt As String = (errorbyxml & ",3,2")
        Dim ar = rt.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(CType(sender, Control), CType(Convert.ToInt32(ar(0)), ErrorIconAlignment))
        Noticia.SetIconPadding(CType(sender, Control), Convert.ToInt32(ar(1)))
        Noticia.SetError(CType(sender, Control), CStr(msg))
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    Private Sub FocusControl(ByVal sender As Control)
        Select Case True
            Case (sender.Visible And sender.Enabled)
                sender.Focus()
            Case Else
                AGEControls.SetFocusFound(sender)
        End Select

    End Sub
    ''' <summary>
    ''' Picks the first empty TextBox among those selected by "nullvalue" {"0"}, then asks for it
    ''' and focuses it.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim ret As Boolean = False
        Dim ctr As TextBox = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "nullvalue", True, {"0"}).Where(Function(X) X.Text = "").FirstOrDefault
        ret = ctr IsNot Nothing
        If ret Then
            MessageBox.Show("Necessário informar.", XETag.Caption(CType(ctr, Control)), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(ctr)
        End If
        Return ret

    End Function
    ''' <summary>
    ''' Select Case True stops at the first true case. The checks therefore run in order
    ''' (connection, active field, required fields, pending errors), and only the first failure
    ''' shows its message.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim ret As Boolean = False
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
                Exit Function
            Case Not VDActiveControl()
                Exit Function
            Case ExistNullValue()
                Exit Function
            Case ExistNoticia()
                Exit Function
            Case Else
                ret = True
        End Select
        Return ret
    End Function
#End Region

#Region "Insert Grid"

    ''' <summary>
    ''' The raw token texts are saved first because UpInsForm encodes them in place. If nothing is
    ''' saved they are restored; if the save succeeds, PopGrid copies the row into the grid and
    ''' clears the inputs. SetUSer runs before validation so that UsuarioNr is filled.
    ''' </summary>
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Dim data As (Integer, String, String) = (0, "", "")
        Dim cod As String = Controls("CToken").Text
        Dim chv As String = Controls("AToken").Text
        SetUSer()
        Select Case True
            Case Not VDDataEntry()
                Return False
        End Select
        data = UpInsForm()
        If data.Item2 <> "" Then
            MessageBox.Show(data.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)

        End If
        ' Item3 holds technical detail and is logged together with the user message in Item2.
        If data.Item3 <> "" Then
            DGCodes.AGESaveLog(Me.Name + "-InsertGrid", data.Item2, data.Item3)
        End If
        If data.Item1 > 0 Then
            PopGrid()
            NewLine = False
        Else
            Controls("CToken").Text = cod
            Controls("AToken").Text = chv
        End If
        cod = ""
        Windows.Forms.Cursor.Current = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' Returns (rows affected, user message, technical detail). Item1 starts at 1 and is
    ''' overwritten by the command result, or by 0 on any exception.
    ''' </summary>
    Private Function UpInsForm() As (Integer, String, String)
        Dim ret As (Integer, String, String) = (1, "", "")
        ' For each token, Mula.var is cleared and this form's handle is written into the owner's
        ' CallFunctions control, so Owner must be set. If DeCodpwds gives an empty result, the
        ' text is treated as plain and encoded in place; otherwise it is left as it is.
        AGEDeclares.Mula.var = ""
        Owner.Controls("CallFunctions").Text = CStr(CInt(Me.Handle))
        Dim TValue As String = AUTIOSQL.DeCodpwds(Me.Controls("AToken").Text)
        If TValue = "" Then
            Owner.Controls("CallFunctions").Text = CStr(CInt(Me.Handle))
            Me.Controls("AToken").Text = AUTIOSQL.Codpwds(Me.Controls("AToken").Text)
        End If
        AGEDeclares.Mula.var = ""
        Owner.Controls("CallFunctions").Text = CStr(CInt(Me.Handle))
        TValue = AUTIOSQL.DeCodpwds(Me.Controls("CToken").Text)
        If TValue = "" Then
            Owner.Controls("CallFunctions").Text = CStr(CInt(Me.Handle))
            Me.Controls("CToken").Text = AUTIOSQL.Codpwds(Me.Controls("CToken").Text)
        End If
        ' The insert lists every ".tb-", ".tb+" and ".ep-" control, but the update sets only the
        ' ".tb+" ones. Column names come from AliasIns, while parameter names come from the
        ' control names. The batch uses @PVendaNr and @Aplicacao, so controls with those names
        ' must be in this set.
        Dim css = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+", ".ep-"})
        Dim colsUp = css.Where(Function(x) XETag.Attribute(x, "insert") = ".tb+").ToList
        Dim ps As New List(Of SqlParameter)(0)
        DBSQL.Funcs.CtrlsParameters(css, ps, False)
        Dim sqlUp As String = "UPDate WebAPI Set "
        Dim sqlwh As String = " Where PVendaNr=@PVendaNr And Aplicacao=@Aplicacao"
        For Each c In colsUp
            sqlUp &= $"{XETag.AliasIns(c)}=@{c.Name},"
        Next
        sqlUp = sqlUp.TrimEnd(",")
        Dim sqlIns1 As String = "Insert Into WebAPI("
        Dim sqlIns2 As String = ") Values("
        For Each c In css
            sqlIns1 &= $"{XETag.AliasIns(c)},"
            sqlIns2 &= $"@{c.Name},"
        Next
        sqlIns1 = sqlIns1.TrimEnd(",")
        sqlIns2 = sqlIns2.TrimEnd(",") & ")"
        css = Enumerable.Empty(Of Control)
        ' The batch looks up an existing row and runs INSERT when there is none, otherwise UPDATE.
        ' ExecuteNonQuery reports the rows changed by that statement, so one saved record gives 1,
        ' and 0 is turned into a DataException.
        Dim sql As String = $"Declare @ret as varchar(50);" &
            $"{ControlChars.Cr} Select @ret=Aplicacao From WebAPI " &
            $"Where PVendaNr=@PVendaNr And Aplicacao=@Aplicacao{vbCrLf} " &
            $"if @ret Is Null begin {sqlIns1}{sqlIns2}{ControlChars.Cr} SELECT @@ROWCOUNT ret end" &
            $"{ControlChars.Cr} else begin {sqlUp}{sqlwh}{ControlChars.Cr} Select @@ROWCOUNT ret end"
        ' The transaction runs on the shared connection, which VDDataEntry has already checked.
        ' Either kind of failure rolls back; a DataException keeps its own message, and any other
        ' exception is reported with a generic message and its text in Item3.
        Using Tr = ETL.Global.SQLConnect.BeginTransaction
            Try
                Using CmdInsert As New SqlCommand()
                    CmdInsert.CommandText = sql
                    CmdInsert.Connection = ETL.Global.SQLConnect
                    CmdInsert.Transaction = Tr
                    CmdInsert.Parameters.AddRange(ps.ToArray)
                    ret.Item1 = CmdInsert.ExecuteNonQuery
                    If ret.Item1 = 0 Then
                        Throw New AGEClass.DataException("Não foi possível gravar Aplicação.")
                    End If
                End Using
                Tr.Commit()
            Catch ex As AGEClass.DataException
                Tr.Rollback()
                ret.Item1 = 0
                ret.Item2 = ex.Message
            Catch ex As Exception
                Tr.Rollback()
                ret.Item1 = 0
                ret.Item3 = ex.Message()
                ret.Item2 = "Não foi possível gravar Aplicação."
            End Try
        End Using
        Return ret
    End Function

    ''' <summary>
    ''' Writes the saved values into dtDados. It updates the row found by the Aplicacao key, or adds
    ''' a new one, with columns matched by control name. The inputs are then cleared and focus goes
    ''' to the first control.
    ''' </summary>
    Private Sub PopGrid()
        Dim cs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+", ".xx+"})
        Dim dr = dtDados.Rows.Find({Me.Controls("Aplicacao").Text})
        If dr Is Nothing Then
            Dim newr = dtDados.NewRow
            For Each c In cs
                newr(c.Name) = XETag.DbValue(c)
            Next
            dtDados.Rows.Add(newr)
        Else
            For Each c In cs
                dr(c.Name) = XETag.DbValue(c)
            Next
        End If
        OForm.Controls.ClearControls(cs)
        cs.First.Focus()
    End Sub

    ''' <summary>
    ''' Aborts when delete permission is 0, the connection check fails or the user answers No.
    ''' DG_DblClick first loads the row into the controls, so the PVendaNr and Aplicacao controls
    ''' supply the delete parameters.
    ''' </summary>
    Private Sub RemoveRow(dgr As DataGridViewRow)
        Select Case True
            Case clsAcesso.Excluir = 0
                Exit Sub
            Case Not DBSQL.Funcs.CheckConnect()
                Exit Sub
            Case (MessageBox.Show(String.Format("Confirma exclusão da Aplicação {0}?", dgr.Cells("Aplicacao").FormattedValue), Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.None) = DialogResult.No)
                Exit Sub
        End Select
        DG_DblClick(dgr)
        Dim sql As String = "Delete From WebAPI Where PVendaNr=@PVendaNr And Aplicacao=@Aplicacao"
        Dim dic As New List(Of SqlParameter)
        dic.Add(New SqlParameter("@PVendaNr", CDec(Controls("PVendaNr").Text)))
        dic.Add(New SqlParameter("@Aplicacao", Controls("Aplicacao").Text))
        Dim al As New Collections.ArrayList
        Dim ret As (String, String) = ("", "")
        ret = DBSQL.Funcs.DeleteRow(al, sql, dic)
        ' DeleteRow returns (user message, technical detail), and both being empty means success.
        ' Only then is the grid row removed and the controls related to Aplicacao cleared.
        If ret.Item1 + ret.Item2 = "" Then
            Dim row As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
            dtDados.Rows.Remove(row)
            ClearRelation(Controls("Aplicacao"))
        ElseIf ret.Item2 <> "" Then
            DGCodes.AGESaveLog(String.Format("{0}-RemoveRow", Me.Name), ret.Item2, "")
        End If
        If ret.Item1 <> "" Then
            MessageBox.Show(ret.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            ActiveControl.Focus()
        End If
    End Sub
#End Region

#Region "Funçoeshariadas"
    ''' <summary>
    ''' Puts the current user number into UsuarioNr both as its text and as the "defaultvalue"
    ''' attribute in its tag.
    ''' </summary>
    Private Sub SetUSer()
        Dim ctr() As String = {"UsuarioNr"}
        For Each c In ctr
            XETag.SetAttribute(Controls(c), "defaultvalue", ETL.Global.keyUserNr.ToString)
            Controls(c).Text = ETL.Global.keyUserNr.ToString
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Detaches validation handlers from the active TextBox before closing; any exception there is
    ''' swallowed so the close still happens.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception

        End Try
        Me.Close()
        Return True
    End Function
    ''' <summary>
    ''' Publishes this form's handle through AGEMDI.DDE each time it is activated and sets the
    ''' MenuBotoes flags; FormClosed later sets all six to 0.
    ''' </summary>
    Private Sub IntAPI_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    ''' <summary>
    ''' Releases the form query, the error icons, the background image and the access object, then
    ''' calls Dispose and ExitForm.
    ''' </summary>
    Private Sub IntAPI_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        Funcs.ExitForm()
    End Sub
End Class
