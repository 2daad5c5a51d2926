' Maintains the stock locations in the EstoqueLocal table. All rows are loaded into a DataTable
' that is bound to a grid. Double-clicking a row copies it into the input controls, and saving
' runs an insert or an update inside a transaction, then writes the saved values back into the
' DataTable. Deleting first runs queries that look for rows in other tables that still use the
' location. The access flags in clsAcesso control whether the form opens, whether saving is
' enabled and whether deleting is allowed.
Imports Galdenix
Imports ETL
Imports OForm
Imports System.Data.SqlClient
Imports MeGrid
Imports System.Xml.Linq

Public Class EstoqueLocal
    ''' <summary>
    ''' Holds one error message per control. ExistNoticia scans it before a save, and CancelInput
    ''' clears it.
    ''' </summary>
    Dim Noticia As ErrorProvider = New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' In-memory copy of every location, keyed on LocalNr by InitGrid. PopGrid and RemoveRow change
    ''' it directly, so the bound grid updates without a reload.
    ''' </summary>
    Dim dtDados As DataTable = New DataTable
    Dim dgDados As Grid
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos. Ler gates opening the form, Gravar the save button and
    ''' Excluir deletion.
    ''' </summary>
    Dim clsAcesso As AGEClass.Acessocls = New AGEClass.Acessocls

    ''' <summary>
    ''' F1 through F11 are consumed even when TeclasAcao has no action for the key. A modified key
    ''' such as Shift+F5 carries a modifier flag, so its value exceeds F11 and it goes to the base
    ''' handler, except Alt+F4, which closes through MeClose.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Select Case True
            Case (keyData >= Keys.F1 And keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True
            Case (keyData = (Keys.Alt Or Keys.F4))
                MeClose(DirectCast(Controls("MeClose"), Galdenix.Button))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    Private Sub TeclasAcao(Tecla As Keys)

        Select Case Tecla
            Case Keys.F1
                ' Opens a help search in the default browser, using the form caption with its
                ' spaces turned into plus signs as the search term.
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" + Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                ' Only when a debugger is attached: writes the form name twice, comma separated,
                ' into the DDE control of a new Programador.
                If Debugger.IsAttached Then
                    Dim prog As Programador = New Programador
                    prog.Controls("DDE").Text = Name + "," + Name + ","
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The checks run in order and each closes the form on failure. The grid must be found and
    ''' hooked before InitGrid binds data to it.
    ''' </summary>
    Private Sub EstoqueLocal_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Close()

            Exit Sub
        End If

        If Not Funcs.XESeletor(Controls, Name) Then
            Close()

            Exit Sub
        End If

        ' The search covers nested containers. Without the DataError handler, bad cell values
        ' would raise the grid's default error dialog.
        dgDados = Controls.Find("dgdados", True).FirstOrDefault
        AddHandler dgDados.DataError, AddressOf DG_DataError

        ' The save control is enabled only when Gravar is exactly 1.
        Controls("GradeIns").Enabled = clsAcesso.Gravar = 1

        InitGrid()

    End Sub

    ''' <summary>
    ''' Fills the controls named in the grid's notify attribute, in tab order, from the cells with
    ''' the same names. Check boxes take the raw cell value, and other controls take the formatted
    ''' text, so the grid's display format carries into the input.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        Dim Forms As String() = XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim insctrls = Controls.OfType(Of Control).SelectCtrls("insert", False, Forms).OrderBy(Function(X) X.TabIndex)

        For Each ctrl As Control In insctrls
            If TypeOf ctrl Is Galdenix.Check Then
                CType(ctrl, Galdenix.Check).Checked = (dgr.Cells(ctrl.Name).Value)
            Else
                ctrl.Text = dgr.Cells(ctrl.Name).FormattedValue
            End If
        Next
        insctrls.First.Focus()

    End Sub
    ''' <summary>
    ''' Leaves silently if the user lacks delete rights or there is no connection, and leaves
    ''' quietly if the user answers No.
    ''' </summary>
    Private Sub RemoveRow(dgr As DataGridViewRow)
        Select Case True
            Case clsAcesso.Excluir = 0
                Exit Sub
            Case Not DBSQL.Funcs.CheckConnect()
                Exit Sub
            Case MessageBox.Show("Confirma exclusão do local de estoque?", Text, MessageBoxButtons.YesNo) = DialogResult.No
                Exit Sub
        End Select

        ' Loads the row into the controls, so the LocalNr text box holds the key that the delete
        ' parameter reads.
        DG_DblClick(dgr)

        Dim str As String = "Delete From EstoqueLocal Where LocalNr=@LocalNr"
        Dim psqls As New List(Of SqlParameter)

        psqls.Add(New SqlParameter("@LocalNr", CDec(Controls("LocalNr").Text)))

        ' Each query returns a text when another table still refers to this location. For example,
        ' a product whose LocalNrE matches yields "Produto <code>, contém este Local de Entrada".
        ' They are passed to DeleteRow together with the delete statement.
        Dim wheres As New ArrayList
        wheres.Add("Select Top 1 Concat('Produto ',Codigo,', contém este Local de Entrada') ret From Produto PD,ProdutoEmpresa PE Where PE.ProdutoNr=PD.ProdutoNr and LocalNrE=@LocalNr")
        wheres.Add("Select Top 1 Concat('Produto ',Codigo,', contém este Local de Saída') ret From Produto PD,ProdutoEmpresa PE Where PE.ProdutoNr=PD.ProdutoNr and LocalNrS=@LocalNr")
        wheres.Add("Select Top 1 Concat('Colaborador ',ColaboradorNr,', contém este Local de Estoque') ret From Colaborador Where LocalNr=@LocalNr")
        wheres.Add("Select Top 1 'Existe movimentação de estoque nesse Local' ret From Estoque Where LocalNr=@LocalNr")

        Dim errsql As (msg As String, log As String) = ("", "")
        errsql = DBSQL.Funcs.DeleteRow(wheres, str, psqls)

        ' The row leaves dtDados and the input is cleared only when both msg and log are empty. A
        ' log text is saved when present, and any msg is shown afterwards in either case.
        If (errsql.msg + errsql.log) = "" Then
            Dim dr As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
            dtDados.Rows.Remove(dr)

            CancelInput()

        Else
            If errsql.log <> "" Then
                DGCodes.AGESaveLog("EstoqueLocal - RemoveRow", errsql.log, "")
            End If
        End If
        If errsql.msg <> "" Then
            MessageBox.Show(errsql.msg, Text, MessageBoxButtons.OK)
            ActiveControl.Focus()
        End If
    End Sub

    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Swallows the grid's formatting or commit exception.
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' The validation handlers are detached before ext.LoadMoment resets the controls, so the
    ''' abandoned value is not validated. They are then reattached, and focus goes to the last
    ''' visible, enabled tab-stop text box among the form's direct children.
    ''' </summary>
    Private Sub CancelInput()
        Dim txt As Control = CheckExitForm()
        Noticia.Clear()
        ext.LoadMoment(Me, True)
        If txt IsNot Nothing Then
            RestoreTextValidating(CType(txt, TextBox))
        End If


        Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()

    End Sub
    ''' <summary>
    ''' Matches the exact TextBox type only; subclasses fall to Else. A returned control has lost
    ''' its handlers, and the caller must restore them through RestoreTextValidating.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then
            Return Nothing
        End If
        Select Case ActiveControl.GetType()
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

    Private Function FormAcessos() As Boolean
        Dim func As New QSQL.UserApl
        drAcesso = func.GetAcesso(AGEClass.APLcls.APLNr, Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        ' Access needs both a row from GetAcesso and a Ler value above zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0

    End Function
    ''' <summary>
    ''' Builds the column and value lists from the insert controls selected by the ".tb+" and "u-"
    ''' filters. Column names come from AliasIns and parameter names from the control names. The
    ''' batch looks for an existing row with the same Local first, and inserts only when none is
    ''' found.
    ''' </summary>
    Private Function InsertForm(Trans As SqlTransaction) As (Integer, String, String)
        Dim iret As (key As Integer, msg As String, log As String) = (0, "", "")

        Dim insctrls = Controls.OfType(Of Control).SelectCtrls("insert", False, ".tb+", "u-")
        Dim psqls As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(insctrls, psqls, False)

        Dim icmdu = "Insert Into EstoqueLocal("
        Dim icmdv = ") Values("
        For Each col As Control In insctrls
            icmdu = icmdu + XETag.AliasIns(col) + ","
            icmdv = icmdv + "@" + col.Name + ","
        Next
        icmdu = icmdu.TrimEnd(",")
        icmdv = icmdv.TrimEnd(",") + ")"

        Dim str As String = "Declare @ret as Decimal;" + vbCr
        str = str + "Select @ret=LocalNr From EstoqueLocal Where Local=@Local " + vbCr
        str = str + "if @ret Is null begin " + vbCr + icmdu + icmdv + vbCr
        str = str + "  SELECT SCOPE_IDENTITY() ret end " + vbCr
        ' A duplicate returns text, not a number. If "Depósito" already exists as LocalNr 7, the
        ' scalar is "nº 7", the message ends "já cadastrado com o nº 7" and key stays 0, so the
        ' caller rolls back.
        str = str + " else Select Concat('nº ',@ret) ret "

        Try
            Dim cmd As New SqlCommand
            cmd.CommandText = str
            cmd.Connection = SQLConnect
            cmd.Transaction = Trans
            Using dr As SqlCommand = cmd
                dr.Parameters.AddRange(psqls.ToArray)

                Dim s As Object = dr.ExecuteScalar
                Select Case True
                    Case IsNumeric(s)
                        iret.key = s
                        ' The new identity is written back so that PopGrid finds or adds the grid
                        ' row under this key.
                        Controls("LocalNr").Text = iret.key
                    Case Else
                        iret.msg = "Local de Estoque já cadastrado com o " + s.ToString
                End Select

            End Using

        Catch ex As Exception
            ' A key of 0 makes InsertGrid roll back. The message goes to the user and the
            ' exception text to the log.
            iret.key = 0
            iret.msg = "Não foi possível inserir Local de Estoque."
            iret.log = ex.Message
        End Try

        Return iret

    End Function
    Private Function EditForm(Trans As SqlTransaction) As (key As Integer, msg As String, log As String)
        Dim eret As (key As Integer, msg As String, log As String) = (0, "", "")

        Dim inswhere = Controls.OfType(Of Control).SelectCtrls("insert", False, ".tb-")
        Dim insctrls = Controls.OfType(Of Control).SelectCtrls("insert", False, ".tb+", "u+")
        Dim psqls As New List(Of SqlParameter)

        DBSQL.Funcs.CtrlsParameters(inswhere, psqls, False)
        DBSQL.Funcs.CtrlsParameters(insctrls, psqls, False)

        Dim str As String = "UPDate EstoqueLocal Set "
        Dim strwhere As String = " Where "

        For Each col As Control In insctrls
            str = str + XETag.AliasIns(col) + "=@" + col.Name + ","
        Next
        For Each col As Control In inswhere
            strwhere = strwhere + XETag.AliasIns(col) + "=@" + col.Name + " And "
        Next
        str = str.TrimEnd(",")
        ' Cuts the trailing " And " left after the last condition.
        strwhere = strwhere.Substring(0, strwhere.Length - " And ".Length)

        Dim mast As String = "Declare @ret as Decimal;" + vbCr
        mast = mast + "Select @ret=LocalNr From EstoqueLocal Where Local=@Local And Not LocalNr=@LocalNr " + vbCr
        mast = mast + "if @ret Is null begin " + vbCr + str + strwhere + vbCr
        mast = mast + "  SELECT @@ROWCOUNT ret end " + vbCr
        mast = mast + " else Select Concat('nº ',@ret) ret "

        Try
            Dim cmd As New SqlCommand
            cmd.CommandText = mast
            cmd.Connection = SQLConnect
            cmd.Transaction = Trans

            Using dr As SqlCommand = cmd
                dr.Parameters.AddRange(psqls.ToArray)
                Dim s As Object = dr.ExecuteScalar

                Select Case True
                    Case IsNumeric(s)
                        eret.key = s
                    Case Else
                        eret.msg = "Local de Estoque já cadastrado com o " + s.ToString
                End Select
            End Using

        Catch ex As Exception
            eret.key = 0
            eret.msg = "Não foi possível editar Local de Estoque."
            eret.log = ex.Message
        End Try

        Return eret
    End Function
    ''' <summary>
    ''' Copies the saved controls into dtDados. Rows.Find needs the primary key set in InitGrid. A
    ''' missing row, as after an insert, is added; otherwise the existing row is overwritten. Each
    ''' selected control name must match a column.
    ''' </summary>
    Private Sub PopGrid()
        Dim insctrls = Controls.OfType(Of Control).SelectCtrls("insert", False, ".tb-", ".tb+", ".gr.")
        Dim drCli As DataRow = dtDados.Rows.Find(New Object() {CDec(Controls("LocalNr").Text)})

        If drCli Is Nothing Then
            Dim nr As DataRow = dtDados.NewRow
            For Each ctrl As Control In insctrls
                nr(ctrl.Name) = XETag.DbValue(ctrl)
            Next
            dtDados.Rows.Add(nr)
        Else
            For Each ctrl As Control In insctrls
                drCli(ctrl.Name) = XETag.DbValue(ctrl)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Stamps both user controls with keyUserNr as their default value and both timestamps with the
    ''' current time to the millisecond, day first.
    ''' </summary>
    Private Sub SetUSer()
        Dim UserControls = New String() {"UserCad", "UserAlt"}


        For Each col In UserControls
            XETag.SetAttribute(Controls(col), "defaultvalue", keyUserNr.ToString)
        Next
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")

    End Sub
    ''' <summary>
    ''' An empty LocalNr means a new record and selects InsertForm, otherwise EditForm. The result
    ''' returns False only when validation fails, and True whether or not the save succeeded.
    ''' </summary>
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean

        Cursor.Current = Cursors.WaitCursor
        Dim iret As (key As Integer, msg As String, log As String) = (0, "", "")
        ' Runs before validation so the audit fields are already filled when values are checked
        ' and collected.
        SetUSer()

        Select Case True
            Case Not VDDataEntry()
                Return False
        End Select

        Using tran As SqlTransaction = SQLConnect.BeginTransaction
            If Controls("LocalNr").Text = "" Then
                iret = InsertForm(tran)
            Else
                iret = EditForm(tran)

            End If
            Try
                ' Only a positive key commits, so duplicates, failures and updates that matched no
                ' row are all undone.
                If iret.key > 0 Then
                    tran.Commit()
                Else
                    tran.Rollback()
                End If

            Catch ex As Exception
                iret.key = 0
                iret.msg = "Erro - Conexão Banco de Dados."
                iret.log = ex.Message
                tran.Dispose()
            End Try
        End Using
        If iret.msg <> "" Then
            MessageBox.Show(iret.msg, Text, MessageBoxButtons.OK)
        End If
        If iret.log <> "" Then
            DGCodes.AGESaveLog(Name + "-InsertGrid", iret.msg, iret.log)
        End If
        ' The grid is updated and the input cleared only after a successful commit.
        If iret.key > 0 Then
            PopGrid()
            CancelInput()

        End If
        Cursor.Current = Cursors.Default
        Return True

    End Function

    ''' <summary>
    ''' Validates only when the active control is exactly a TextBox. A failed value is replaced by
    ''' the control's tag attribute. With no active control, or another type, the result is True.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        VDActiveControl = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType() = GetType(TextBox)
                VDActiveControl = Funcs.VDActiveControl(ActiveControl)
                If VDActiveControl Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ActiveControl.Text = XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else
        End Select
    End Function

    Private Function VDDataEntry() As Boolean
        ' A case that matches leaves the Select without a Return, so the function yields its
        ' default False. Only when the connection, active value, required fields and pending
        ' errors all pass does it return True.
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia(True)
            Case Else
                Return True
        End Select
    End Function

    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        ' Finds the first text box or label that still has an error in Noticia, shows the message
        ' under its caption and focuses it when it is a text box.
        Dim msgerr As Control = XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"},
                                        "nullvalue", New String() {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        ExistNoticia = (msgerr IsNot Nothing)

        If ExistNoticia And showmsg Then
            MessageBox.Show(Noticia.GetError(msgerr), XETag.Caption(msgerr), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            If TypeOf msgerr Is TextBox Then
                FocusControl(msgerr)
            End If
        End If
    End Function

    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The error attribute can supply an alignment and a padding, and ",3,2" is the fallback.
        ' An empty attribute gives ",3,2", which becomes alignment 3 and padding 2. An attribute
        ' of "1,5" gives "1,5,3,2", so alignment is 1 and padding is 5.
        Dim str As String = XETag.Attribute(sender, "error") + ",3,2"
        Dim msg4 = str.TrimStart(","c).Split(","c)
        Noticia.SetIconAlignment(sender, Convert.ToInt32(msg4(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(msg4(1)))
        Noticia.SetError(sender, msg)
    End Sub

    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function

    Private Function ExistNullValue() As Boolean
        ' A text box marked with nullvalue "0" is required. The first empty one stops the save,
        ' with its caption as the title of the message.
        Dim textnull As TextBox = CType(Controls.OfType(Of TextBox).SelectCtrls(
                        "nullvalue", True, "0").Where(Function(X) X.Text = "").FirstOrDefault, TextBox)
        ExistNullValue = (textnull IsNot Nothing)
        If ExistNullValue Then
            MessageBox.Show("Necessário informar.", XETag.Caption(textnull), MessageBoxButtons.OK)
            FocusControl(textnull)
        End If

    End Function

    ''' <summary>
    ''' A hidden, disabled or read-only control cannot take focus, so the sibling named in its
    ''' focusfound attribute is focused instead, when visible and enabled.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Dim IsTextBox As Boolean = sender.GetType() Is GetType(TextBox)
        Select Case True
            Case IsTextBox And sender.Visible And sender.Enabled AndAlso Not _
                    DirectCast(sender, TextBox).ReadOnly
                sender.Focus()
            Case Not IsTextBox And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim ctrlfocus As String = XETag.Attribute(sender, "focusfound")
                If ctrlfocus <> "" Then
                    Dim F2Focus As Control = sender.Parent.Controls(ctrlfocus)
                    If F2Focus.Visible And F2Focus.Enabled Then F2Focus.Focus()

                End If
        End Select
    End Sub

    ''' <summary>
    ''' Opens ETLBrowse with the layout XML kept in the GridStyle label's Tag. After it closes, the
    ''' sender's Tag is read back, and the result is whether the Browse element's choice attribute
    ''' is "true".
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xfrm As XElement = New XElement(XElement.Parse(DirectCast(Controls("GridStyle"), Label).Tag))
        Dim choiced As New ETLBrowse With {.ShowInTaskbar = False}
        choiced.ShowBrowse(sender, xfrm, Nothing)
        choiced.Dispose()

        Dim sdr As XElement = New XElement(XElement.Parse(sender.Tag.ToString))

        Return (sdr.Element("Browse").Attribute("choice").Value = "true")
    End Function

    Private Sub InitGrid()
        dtDados.Rows.Clear()

        Dim Forms As String() = XETag.Attribute(dgDados, "notify").Split(",")
        Dim insctrls = Controls.OfType(Of Control).SelectCtrls("insert", False, Forms).OrderBy(Function(X) X.TabIndex)

        ' The left join keeps locations without a collaborator. Suspenso is cast to bit so the
        ' column comes back as Boolean.
        Dim cmd As String = "Select EL.Local,EL.ColaboradorNr,CO.Colaborador,Cast(EL.Suspenso as bit) Suspenso,EL.LocalNr from EstoqueLocal EL Left Join Colaborador CO on CO.ColaboradorNr=EL.ColaboradorNr order by EL.LocalNr"
        Using da As SqlDataAdapter = New SqlDataAdapter(cmd, SQLConnect)
            da.Fill(dtDados)
        End Using
        ' Set after the fill so that PopGrid can look rows up with Rows.Find.
        dtDados.PrimaryKey = New DataColumn() {dtDados.Columns("LocalNr")}
        dgDados.DataSource = dtDados
        ' Cells cannot be edited in the grid; changes go only through the input controls.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each col As Control In insctrls
            dgDados.Columns(col.Name).Visible = col.Visible
            dgDados.Columns(col.Name).DefaultCellStyle.Format = XETag.Attribute(col, "format")
            dgDados.Columns(col.Name).DefaultCellStyle.Alignment = CInt(XETag.Attribute(col, "cola"))
            ' Val yields 0 for an empty colw, so the column is then exactly as wide as its
            ' control.
            dgDados.Columns(col.Name).Width = col.Width + Val(XETag.Attribute(col, "colw"))
        Next
        Dim collast = dgDados.VisibleColumns.LastOrDefault
        ' The last visible column takes up the remaining width.
        collast.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

    End Sub

    ''' <summary>
    ''' Detaching the validation handlers first keeps closing from validating the active text box.
    ''' Errors while detaching are ignored so that the form still closes.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        Close()
        Return True
    End Function
    Private Sub EstoqueLocal_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Publishes the window handle to the main window's DDE control and sets the toolbar
        ' buttons for this form.
        AGEMDI.DDE.Text = CInt(Handle)
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)

    End Sub
    ''' <summary>
    ''' Releases the form's query registration, errors and access object, and zeroes the toolbar
    ''' buttons before disposing.
    ''' </summary>
    Private Sub EstoqueLocal_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Funcs.DelFormquery(Name.ToString)
        Noticia.Clear()
        BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Dispose()
        Funcs.ExitForm()

    End Sub
End Class
