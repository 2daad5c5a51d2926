' Edits Markup records: a header (name, Suspenso, Multiplicador, Arredondar, user and time stamps)
' plus a grid of items, each with a Descricao and an Aliquota. Load checks the user's access, then
' builds the grid and the dtItens staging table. Entering aliquotas recomputes Multiplicador as 1
' plus the aliquota total divided by 100. F5 runs UPDateForm, which validates and then calls
' InsertForm for a new markup or EditForm for an existing one; both first copy grid rows into
' dtItens through PopdtItens. SetUSer must run before any write, because the write parameters and
' item stamps are read from the user and timestamp controls it fills.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Linq
Imports System.Data
Imports ACBrLib.Core.Boleto
Imports System.Net.WebRequestMethods
Imports System.Drawing.Printing
Imports System.Security.Cryptography
Imports System.Web
Imports System.Data.OleDb
Imports System.Drawing.Text
Imports System.Security.Claims
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices
Imports AGEClass
Imports AGEDeclares
Imports DBSQL
Imports FragsCheck
Imports FragLabel
Imports AGE.AGETables

Public Class Markup
    ''' <summary>
    ''' Used by VDActiveControl to clear the error on a valid TextBox, and cleared when the form
    ''' closes.
    ''' </summary>
    Private Noticia As ErrorProvider = New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' Staging table for item rows. InitGrade replaces it with a table built from the grid's item
    ''' columns, PopdtItens refills it before each save, and UPDateForm empties it after every save
    ''' attempt.
    ''' </summary>
    Private dtItens As DataTable = New DataTable("MarkupItem")
    ''' <summary>
    ''' Found by name ("dgdados") during Load; every grid method depends on this lookup having run
    ''' first.
    ''' </summary>
    Private FGrade As MeGrid.Grid
    Private drAcesso As DataRow
    ''' <summary>
    ''' Permission flags filled by FormAcessos: Ler &gt; 0 is needed to open the form, Gravar = 1
    ''' enables F5 and Excluir = 1 enables F7.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls = New Acessocls

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim parms As CreateParams = MyBase.CreateParams
            ' ORs one extra extended-style bit into the base parameters, keeping every style bit
            ' the base class already set.
            parms.ExStyle = parms.ExStyle Or &H2000000
            Return parms
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean

        ' Select Case True runs the first case whose condition is true, so the order of the checks
        ' matters.
        Select Case True
            ' Covers F1 to F11 (F12 is excluded) and returns True so the keys are consumed.
            ' Combinations with Shift, Ctrl or Alt have values above F12 because of the high
            ' modifier bits, so they fall outside this range.
            Case (keyData >= Keys.F1 And keyData < Keys.F12)
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            ' Alt+F4 is routed through MeClose so that pending edits are unhooked before the form
            ' closes.
            Case keyData = (Keys.Alt Or Keys.F4)
                MeClose(Controls("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function

    Private Sub TeclasAcao(Tecla As Keys)

        Select Case Tecla
            Case Keys.F1
                ' The form caption, with spaces turned into "+", is sent as the search term of a
                ' help-desk query.
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F5
                ' Saving and deleting run only when the matching access flag equals exactly 1.
                If clsAcesso.Gravar = 1 Then
                    UPDateForm()
                End If
            Case Keys.F7
                If clsAcesso.Excluir = 1 Then
                    DeleteForm()
                End If
            Case Keys.F11
                ' Only when a debugger is attached, writes the form name twice, comma-separated,
                ' into the DDE control of an ETL.Programador instance.
                If Debugger.IsAttached Then
                    Dim Programador As ETL.Programador = New ETL.Programador
                    Programador.Controls("DDE").Text = Name & "," & Name & ","
                End If
            ' F2, F4 and F6 do nothing, but ProcessCmdKey still consumes them.
            Case Keys.F2
            Case Keys.F4
            Case Keys.F6
        End Select

    End Sub

    Private Function LevAliquota(dgr As DataGridViewRow) As Boolean

        ' Accepts every row; no condition is tested.
        Return True

    End Function

    ''' <summary>
    ''' Callout for the first aliquota entered after a reset. Once an aliquota is accepted, it locks
    ''' the MarkupNr and Markup fields and points the column's callout at PosAliquota, so later
    ''' entries skip the locking. CancelInput points the callout back here.
    ''' </summary>
    Private Function IPosAliquota(sender As Windows.Forms.Control,
                                 dgr As DataGridViewRow) As Boolean
        Dim Lretorno As Boolean = PosAliquota(sender, dgr)

        If Lretorno Then
            Controls("MarkupNr").Enabled = False
            Controls("Markup").Enabled = False
            OGrid.XECol.SetAttribute(dgr.Cells(sender.Name).OwningColumn, "callout", "PosAliquota")
        End If

        Return Lretorno

    End Function


    ''' <summary>
    ''' Rejects an empty aliquota, zero, or a value above 100, and also rejects the entry when the
    ''' new grid total would exceed 100. Example: with 80 already entered, typing 15 gives a total
    ''' of 95 and is accepted, while typing 25 gives 105 and is refused. Non-numeric text makes CDec
    ''' throw.
    ''' </summary>
    Private Function PosAliquota(sender As Windows.Forms.Control,
                                 dgr As DataGridViewRow) As Boolean

        Select Case True
            Case sender.Text = ""
                Return False
            Case CDec(sender.Text) = 0
                Return False
            Case CDec(sender.Text) > 100
                Return False
            ' Evaluated only after the range checks pass; as a side effect it rewrites the
            ' Multiplicador field.
            Case CalcMultiplicador()
                ' Editing the last row appends a blank row, which keeps the trailing empty row
                ' that UPDateForm and DupMarkup use to find where the items end.
                If FGrade.Rows.Count - 1 = dgr.Index Then
                    FGrade.Rows.Add()
                End If
                Return True
        End Select

        Return False

    End Function


    Private Sub Markup_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        ' Each time the form gains focus, publishes its window handle to the main window and sets
        ' the menu buttons from this user's save and delete rights.
        AGEMDI.DDE.Text = Handle

        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, 0)

    End Sub

    Private Sub Markup_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        ' Clears the query registration and the menu buttons before disposing, so that nothing
        ' else still points at this form.
        OForm.Funcs.DelFormquery(Name.ToString)
        Noticia.Clear()
        BackgroundImage = Nothing

        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)

        MyBase.Dispose()
        OForm.Funcs.ExitForm()

    End Sub

    Private Function FormAcessos() As Boolean

        Dim clsUserApl As QSQL.UserApl = New QSQL.UserApl
        ' GetAcesso both returns the access row and fills clsAcesso, which is passed in.
        drAcesso = clsUserApl.GetAcesso(APLcls.APLNr, Name, CInt(EPC.UserNr), clsAcesso)

        ' Both parts are required: an access row must exist and reading must be allowed.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0

    End Function

    Private Sub Markup_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Order matters: access is checked, then the controls are built from their tags, and only
        ' then are the grid looked up and initialised.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Close()
            Exit Sub
        End If

        If Not OForm.Funcs.XESeletor(Controls, Name.ToString) Then
            Close()
            Exit Sub
        End If

        ' InitGrade and all grid code dereference FGrade, so this lookup must come before them.
        FGrade = Controls.Find("dgdados", True).FirstOrDefault

        SetUSer()
        InitGrade()

        ' Validation is hooked only after InitGrade has created the columns and the first row.
        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating

    End Sub

    Private Sub EditRow(sender As DataGridViewCell)

        ' Marks the row as edited. Because Editou now holds 1 and the button follows "Editou = 0",
        ' Duplicar becomes disabled.
        sender.DataGridView.Rows(sender.RowIndex).Cells("Editou").Value = 1
        Controls("Duplicar").Enabled = sender.DataGridView.Rows(sender.RowIndex).Cells("Editou").Value = 0

    End Sub


    Private Function ShowBrowse(sender As Windows.Forms.Control) As Boolean

        ' The browse layout comes from the XML stored in the GridStyle control's Tag.
        Dim oItmBrowse As XElement = New XElement(XElement.Parse(Controls("GridStyle").Tag))
        Dim Browse As ETL.ETLBrowse = New ETL.ETLBrowse With {.ShowInTaskbar = False}
        Browse.ShowBrowse(sender, oItmBrowse, Nothing)
        Browse.Dispose()

        Dim xe As XElement = New XElement(XElement.Parse(sender.Tag.ToString()))

        ' The browse's outcome is read back from the sender's Tag: the result is True only when
        ' its Browse element carries choice="true".
        Return xe.Element("Browse").Attribute("choice").Value = "true"

    End Function

    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean

        Dim EditCtrl As EditControl = New EditControl With {.ShowInTaskbar = False}
        EditCtrl.ShowForm(sender, "")

        ' Success is read from the "return" attribute that the edit dialog leaves in the sender's
        ' tag.
        Return OForm.XETag.Attribute(sender, "return") = "true"

    End Function

    ''' <summary>
    ''' Toggles the header's Suspenso flag in the database from the checkbox state and stamps the
    ''' change with the alteration user and time.
    ''' </summary>
    Private Function SuspendeMarkup(sender As Galdenix.Check) As Boolean
        Dim Result As (Integer, String, String) = (0, "", "")

        ' Refreshes UserAlt and Atualizado so that the update records the current user and time.
        SetUSer()

        Dim AliasHandle As List(Of IntPtr) = New List(Of IntPtr)
        Dim Parameters As List(Of SqlParameter) = New List(Of SqlParameter)

        ' The four controls supply @MarkupNr, @Suspenso (the checkbox), @UserAlt and @Atualizado
        ' for the query below.
        AliasHandle.Add(Controls("MarkupNr").Handle)
        AliasHandle.Add(sender.Handle)
        AliasHandle.Add(Controls("UserAlt").Handle)
        AliasHandle.Add(Controls("Atualizado").Handle)

        DBSQL.Funcs.HandlesParameters(AliasHandle, Parameters)

        Dim QryUP As String = "UPDate Markup Set Suspenso=@Suspenso,UserAlt=@UserAlt,Atualizado=@Atualizado Where MarkupNr=@MarkupNr"

        Using Trans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction

            Using SqlCom As New SqlCommand With {.CommandText = QryUP,
                                .Connection = ETL.Global.SQLConnect,
                                .Transaction = Trans}
                Try
                    SqlCom.Parameters.AddRange(Parameters.ToArray)

                    Result.Item1 = SqlCom.ExecuteNonQuery()
                    SqlCom.Parameters.Clear()

                    ' Zero affected rows means no header has this MarkupNr; the exception rolls
                    ' back the transaction and its text becomes the message shown to the user.
                    If Result.Item1 = 0 Then
                        Throw New AGEClass.DataException("Não foi possível Suspender Markup.")
                    End If

                    If sender.Checked Then
                        Result.Item2 = "Markup Suspenso com sucesso."
                    Else
                        Result.Item2 = "Removido Suspensão do Markup."
                    End If

                    Trans.Commit()

                Catch ex As AGEClass.DataException
                    Trans.Rollback()
                    Result.Item1 = 0
                    Result.Item2 = ex.Message

                Catch ex As Exception
                    Trans.Rollback()
                    Result.Item1 = 0

                    Result.Item2 = "Não foi possível Suspender Markup."
                    Result.Item3 = ex.Message

                End Try
            End Using

        End Using

        If Result.Item2 <> "" Then MessageBox.Show(Result.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' A log entry is written only when Item3 is set, which happens only for unexpected
        ' exceptions.
        If Result.Item3 <> "" Then DGCodes.AGESaveLog(String.Format("{0}-SuspendeMarkup", Name), Result.Item2, Result.Item3)

        Return Result.Item1 > 0

    End Function
    ''' <summary>
    ''' Returns the form to blank entry: cancels any cell edit, leaves one empty grid row, reloads
    ''' the form state, and re-arms the first-aliquota callout so the header unlocks again.
    ''' </summary>
    Private Sub CancelInput()

        ResetCell(FGrade)
        CleardtDados()
        OForm.ext.LoadMoment(Me, True)

        ' Points the column back at IPosAliquota so that the first accepted aliquota locks
        ' MarkupNr and Markup again.
        OGrid.XECol.SetAttribute(FGrade.Columns("Aliquota"), "callout", "IPosAliquota")
        Controls("MarkupNr").Focus()

    End Sub

    Private Function ExistNullValue() As Boolean

        Dim Return_ As Boolean = False
        ' Picks the TextBoxes that OForm.XETag.ControlsEntry selects by their "nullvalue"
        ' attribute with value "0". The first empty one gets a message captioned with its label
        ' and receives focus, and the result is True.
        Dim TBoxs As IEnumerable(Of Windows.Forms.Control) = OForm.XETag.ControlsEntry(Controls.OfType(Of TextBox), New List(Of Windows.Forms.Control), {GetType(TextBox).Name}, "nullvalue", {"0"}, "[")
        Dim FirstControlEmpty As Windows.Forms.Control = TBoxs.Where(Function(X As Windows.Forms.Control) X.Text = "").FirstOrDefault

        Return_ = FirstControlEmpty IsNot Nothing

        If Return_ Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(FirstControlEmpty))
            AGEControls.SetFocusFound(FirstControlEmpty)
        End If

        Return Return_

    End Function

    ''' <summary>
    ''' Result starts as True and is set to False only when a focused TextBox fails validation;
    ''' having no active control, or any other control type, leaves it True.
    ''' </summary>
    Private Function VDActiveControl() As Boolean

        VDActiveControl = True

        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType() Is GetType(TextBox)
                VDActiveControl = OForm.Funcs.VDActiveControl(ActiveControl)
                ' A TextBox that fails validation has its text restored from the value kept in its
                ' "tag" attribute.
                If VDActiveControl Then Noticia.SetError(ActiveControl, "") Else ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
            Case ActiveControl.GetType() Is GetType(DataGridViewTextBoxEditingControl)
                ' A grid cell with an uncommitted edit keeps focus, but the result is still True.
                If FGrade.IsCurrentCellDirty Then
                    ActiveControl.Focus()
                End If
            Case Else
        End Select
        Return VDActiveControl

    End Function

    ''' <summary>
    ''' The connection is checked first. After that the result is True only if the active control
    ''' validates, no required TextBox is empty, and the first grid row has both Descricao and
    ''' Aliquota, so at least one complete item is required.
    ''' </summary>
    Private Function VDDataEntry() As Boolean

        VDDataEntry = DBSQL.Funcs.CheckConnect()
        If Not VDDataEntry Then Exit Function

        VDDataEntry = False

        Select Case True
            Case Not VDActiveControl()
            Case ExistNullValue()
            ' Only row 0 is checked here; the rows that are saved are decided by the LastRow scan
            ' in UPDateForm.
            Case {"Descricao", "Aliquota"}.Any(Function(X As String) FGrade.Rows(0).Cells(X).FormattedValue = "")
            Case Else
                VDDataEntry = True
        End Select

    End Function

    ''' <summary>
    ''' Returns the new MarkupNr after an insert, -1 after a successful edit, 1 when the markup is
    ''' suspended, and 0 on failure or when validation fails.
    ''' </summary>
    Private Function UPDateForm() As Integer
        Dim Result As (Integer, String, String) = (0, "", "")

        SetUSer()

        ' LastRow is the index of the first row with an empty Descricao, normally the trailing
        ' blank row. If no row matches, the row count is used. Subtracting 1 passes the last
        ' filled row. Example: rows 0 and 1 filled, row 2 blank → LastRow 2 → items 0..1 are
        ' saved.
        Dim LastRow As Integer = FGrade.Rows().Cast(Of DataGridViewRow).
                                              Select(Function(r As DataGridViewRow) r).
                                              Where(Function(r As DataGridViewRow) r.Cells("Descricao").FormattedValue = "").
                                              Select(Function(r) r.Index).DefaultIfEmpty(FGrade.Rows.Count).First

        ' A suspended markup is not written at all, yet it is treated as success, so the form is
        ' reset below.
        Select Case True
            Case CType(Controls("Suspenso"), Galdenix.Check).Checked
                Result.Item1 = 1
            Case Not VDDataEntry()
                Return Result.Item1
            Case Controls("MarkupNr").Text = ""
                Result = InsertForm(LastRow - 1)
            Case Else
                ' VB's CInt(True) is -1, so a successful edit gives -1; any non-zero value counts
                ' as success in the If below.
                Dim ResUp As (Boolean, String, String) = EditForm(LastRow - 1)
                Result = (CInt(ResUp.Item1), ResUp.Item2, ResUp.Item3)
        End Select

        If Result.Item3 <> "" Then DGCodes.AGESaveLog(String.Format("{0}-UPDateForm", Name), Result.Item2, Result.Item3)
        If Result.Item2 <> "" Then MessageBox.Show(Result.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Any non-zero result clears the form for the next entry.
        If Result.Item1 Then CancelInput()
        ' Staged rows are discarded after every attempt so that they cannot leak into the next
        ' save.
        dtItens.Rows.Clear()

        Return Result.Item1

    End Function

    ''' <summary>
    ''' Updates only Multiplicador and Arredondar on the header. The parameters are built by
    ''' CtrlsParameters from the listed controls, and the transaction is committed only when a row
    ''' was changed.
    ''' </summary>
    Private Function UpMarkup() As (Integer, String, String)
        Dim Result As (Integer, String, String) = (0, "", "")

        Dim Alias_ As List(Of Control) = New List(Of Control)

        Alias_.Add(Controls("MarkupNr"))
        Alias_.Add(Controls("UserAlt"))
        Alias_.Add(Controls("Atualizado"))

        Alias_.Add(Controls("Multiplicador"))
        Alias_.Add(Controls("Arredondar"))

        Dim Parameters As List(Of SqlParameter) = New List(Of SqlParameter)

        DBSQL.Funcs.CtrlsParameters(Alias_, Parameters, False)

        Dim QryUP As String = "UPDate Markup Set Multiplicador=@Multiplicador,Arredondar=@Arredondar Where MarkupNr=@MarkupNr"

        Using Trans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Try
                Using SqlCom As New SqlCommand With {.CommandText = QryUP,
                                    .Connection = ETL.Global.SQLConnect,
                                    .Transaction = Trans}
                    SqlCom.Parameters.AddRange(Parameters.ToArray)
                    Result.Item1 = SqlCom.ExecuteNonQuery

                    If Result.Item1 = 0 Then
                        Throw New AGEClass.DataException("Não foi possível Editar Markup.")
                    End If
                End Using
                Trans.Commit()

            Catch ex As AGEClass.DataException
                Trans.Rollback()
                Result.Item1 = 0
                Result.Item2 = ex.Message

            Catch ex As Exception
                Trans.Rollback()
                Result.Item1 = 0

                Result.Item3 = ex.Message
                Result.Item2 = "Não foi possível editar Markup."

            End Try
        End Using

        Return Result

    End Function

    ''' <summary>
    ''' Inserts a new header and its items in one transaction. lastRow is the index of the last
    ''' filled grid row.
    ''' </summary>
    Private Function InsertForm(lastRow As Integer) As (Integer, String, String)
        Dim Result As (Integer, String, String) = (0, "", "")

        Dim AliasHandle As List(Of IntPtr) = New List(Of IntPtr)
        Dim Parameters As List(Of SqlParameter) = New List(Of SqlParameter)

        AliasHandle.Add(Controls("Markup").Handle)

        AliasHandle.Add(Controls("Suspenso").Handle)
        AliasHandle.Add(Controls("Arredondar").Handle)
        AliasHandle.Add(Controls("Multiplicador").Handle)

        AliasHandle.Add(Controls("UserCad").Handle)
        AliasHandle.Add(Controls("Cadastrado").Handle)

        DBSQL.Funcs.HandlesParameters(AliasHandle, Parameters)

        Dim QryInsert As String = "Insert Into Markup(Markup,Suspenso,Arredondar,Multiplicador,UserCad,Cadastrado) Values(@Markup,@Suspenso,@Arredondar,@Multiplicador,@UserCad,@Cadastrado) Select SCOPE_IDENTITY() ret"

        ' One batch: if a markup with the same name already exists, it returns the text "Markup já
        ' cadastrado."; otherwise it inserts the header and returns SCOPE_IDENTITY(). The Select
        ' Case below tells the two results apart.
        Dim QryAdd As String = $"if Exists(Select 1 From Markup Where Markup=@Markup){Chr(13)} Select 'Markup já cadastrado.' ret else {QryInsert}"

        Dim RetID As Object

        ' Staged before the transaction while MarkupNr is still empty, so the item rows carry 0
        ' until the new number is known.
        PopdtItens(lastRow)

        Using Trans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Try
                Using SqlCom As New SqlCommand With {.CommandText = QryAdd,
                                                     .Connection = ETL.Global.SQLConnect,
                                                     .Transaction = Trans}

                    SqlCom.Parameters.AddRange(Parameters.ToArray)
                    RetID = SqlCom.ExecuteScalar
                    SqlCom.Parameters.Clear()

                    Select Case True
                        ' SCOPE_IDENTITY comes back as a decimal, hence CDec before CInt. Example:
                        ' 42 gives the message "...número 42", the field shows 42, and every
                        ' staged item row gets 42.
                        Case IsNumeric(RetID)
                            Result.Item2 = $"Markup gravado com o número {RetID}."
                            Result.Item1 = CInt(CDec(RetID))
                            Controls("MarkupNr").Text = Result.Item1
                            ' The item table's column for the markup number is named by the
                            ' MarkupNr control's insert alias, not fixed here.
                            Dim Alias_ As String = OForm.XETag.AliasIns(Controls("MarkupNr"))

                            For Each dr As DataRow In dtItens.Rows
                                dr(Alias_) = Result.Item1
                            Next

                            ' The items are bulk-copied on the same connection and transaction, so
                            ' a failure rolls back the new header as well. Columns are mapped by
                            ' identical names, and the table name is MarkupItem.
                            Using blkAdd As SqlBulkCopy = New SqlBulkCopy(ETL.Global.SQLConnect,
                                                                          SqlBulkCopyOptions.Default,
                                                                          Trans)
                                blkAdd.DestinationTableName = dtItens.TableName
                                For Each objcol As DataColumn In dtItens.Columns
                                    blkAdd.ColumnMappings.Add(objcol.ColumnName, objcol.ColumnName)
                                Next
                                blkAdd.WriteToServer(dtItens)
                            End Using

                        Case RetID Is Nothing
                            Result.Item1 = 0
                            Throw New AGEClass.DataException("Não foi possível gravar Markup(InsertForm).")

                        ' Any non-numeric text, such as the duplicate-name message, is raised as a
                        ' DataException so that the user sees it.
                        Case Else
                            Result.Item1 = 0
                            Throw New AGEClass.DataException(RetID.ToString())

                    End Select

                    Trans.Commit()
                End Using

            Catch ex As AGEClass.DataException
                Trans.Rollback()
                Result.Item1 = 0
                Result.Item2 = ex.Message

            Catch ex As Exception
                Trans.Rollback()
                Result.Item1 = 0
                Result.Item3 = ex.Message
                Result.Item2 = "Não foi possível gravar Markup."

            End Try
        End Using

        ' On failure the number is cleared, so the next save tries an insert again.
        If Result.Item1 = 0 Then Controls("MarkupNr").Text = ""

        Return Result

    End Function

    ''' <summary>
    ''' Updates an existing header and its items. The header UPDATE is built from controls whose
    ''' "insert" attribute matches ".tb-" or ".tb+"/".u+", and item rows are sent as XML and merged.
    ''' </summary>
    Private Function EditForm(lastRow As Integer) As (Boolean, String, String)
        Dim Result As (Integer, String, String) = (0, "", "")

        Dim AliasHandleUpd As List(Of IntPtr) = OForm.Controls.HandlesListControls(Controls.OfType(Of Control), "insert", {".tb-"})
        Dim AliasHandleIns As List(Of IntPtr) = OForm.Controls.HandlesListControls(Controls.OfType(Of Control), "insert", {".tb+", ".u+"})
        Dim Parameters As List(Of SqlParameter) = New List(Of SqlParameter)

        ' Parameters are created from both handle lists before the lists are cleared below.
        DBSQL.Funcs.HandlesParameters(AliasHandleIns.Concat(AliasHandleUpd), Parameters)

        Dim QryUpdate As String = AGEControls.QryUpdate("Markup", AliasHandleIns, AliasHandleUpd)

        AliasHandleUpd.Clear()
        AliasHandleIns.Clear()

        PopdtItens(lastRow)

        ' All staged item rows travel as a single XML parameter named @XmlData.
        Parameters.Add(New SqlParameter("@XmlData", SqlDbType.Xml))
        Parameters(Parameters.Count - 1).Value = InitTables.CreateXmlSql("MarkupItem", dtItens.Rows, dtItens.Columns)

        ' Item rows are matched on MarkupNr plus Item, so the Item numbers assigned in PopdtItens
        ' decide update versus insert.
        Dim SqlMerge As String = "Target.MarkupNr=Source.MarkupNr And Target.Item=Source.Item"
        Dim sqlTxt As String = PopTables.XMLMerge("MarkupItem", dtItens.Columns, SqlMerge)

        ' The header UPDATE and the item MERGE are joined into one batch separated by ";" and a
        ' carriage return, and run by BulkUpdateHeaderDetail.
        Result = PopTables.BulkUpdateHeaderDetail(String.Format("{0};{1}{2};", QryUpdate, Chr(13), sqlTxt), Parameters)

        QryUpdate = ""
        sqlTxt = ""
        Parameters.Clear()

        ' Item1 becomes True for any non-zero count.
        Return (CBool(Result.Item1), Result.Item2, Result.Item3)

    End Function

    ''' <summary>
    ''' Does nothing without a loaded markup or when the user answers No. Otherwise it deletes the
    ''' items and then the header.
    ''' </summary>
    Private Sub DeleteForm()

        Select Case True
            Case Controls("MarkupNr").Text = ""
                ActiveControl.Focus()

            Case MessageBox.Show("Confirma a exclusão do Markup?", Text,
                                   MessageBoxButtons.YesNo,
                                   MessageBoxIcon.Question) = DialogResult.No
                ActiveControl.Focus()

            Case Else

                Dim Result As (String, String) = ("", "")
                ' Items are deleted before the header so that no MarkupItem rows are left for a
                ' removed MarkupNr.
                Dim strSql As String = String.Format(
                        "Delete From MarkupItem Where MarkupNr=@MarkupNr{0} Delete From Markup Where MarkupNr=@MarkupNr",
                         Chr(13))

                Dim sqlParameters As List(Of SqlParameter) = New List(Of SqlParameter)
                sqlParameters.Add(New SqlParameter With {.ParameterName = "@MarkupNr", .Value = CDec(Controls("MarkupNr").Text)})

                Dim AliasValid As ArrayList = New ArrayList

                ' Check query handed to DeleteRow: it yields a message naming the first product
                ' whose ProdutoEmpresa row uses this MarkupNr.
                AliasValid.Add("Select Top 1 Concat('Produto ',PD.Codigo,', utiliza esse Markup') ret From ProdutoEmpresa PE Inner Join Produto PD on PD.ProdutoNr=PE.ProdutoNr Where MarkupNr=@MarkupNr")

                Result = DBSQL.Funcs.DeleteRow(AliasValid, strSql, sqlParameters)

                If Result.Item2 <> "" Then DGCodes.AGESaveLog(String.Format("{0}-DeleteForm", Name), Result.Item2, "")

                ' A non-empty Item1 is shown and the form keeps its data; an empty one means
                ' success and the form is reset.
                If Result.Item1 <> "" Then
                    MessageBox.Show(Result.Item1, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    ActiveControl.Focus()
                Else
                    CancelInput()
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Copies grid rows 0 to lastRow inclusive into dtItens, first writing the header number and
    ''' either creation or alteration stamps into each row.
    ''' </summary>
    Private Sub PopdtItens(lastRow As Integer)

        ' Highest existing Item among rows with an index below lastRow; empty cells count as 0.
        ' Example: rows holding Items 1 and 3 plus a new row at index 2 give MaxItem 3, so the new
        ' row becomes Item 4.
        Dim MaxItem As Integer = FGrade.Rows.Cast(Of DataGridViewRow).
                                          Where(Function(dgr As DataGridViewRow) dgr.Index < lastRow).
                                          Select(Function(dgr As DataGridViewRow) CInt(dgr.Cells("Item").Value)).DefaultIfEmpty(0).Max()

        dtItens.Rows.Clear()

        Dim MarkupNr As Decimal = 0
        ' An empty MarkupNr (a new markup) parses to 0 and is replaced after the insert.
        Decimal.TryParse(Controls("MarkupNr").Text, MarkupNr)

        Dim iRow As Integer
        For iRow = 0 To lastRow

            FGrade.Rows(iRow).Cells("MarkupNr").Value = MarkupNr

            ' A row without an Item has never been saved: it gets the next number and the creation
            ' stamp. Saved rows get the alteration stamp. CDec and CDate throw if SetUSer has not
            ' filled these fields.
            If IsNothing(FGrade.Rows(iRow).Cells("Item").Value) Then
                MaxItem += 1
                FGrade.Rows(iRow).Cells("Item").Value = MaxItem
                FGrade.Rows(iRow).Cells("UserCad").Value = CDec(Controls("UserCad").Text)
                FGrade.Rows(iRow).Cells("Cadastrado").Value = CDate(Controls("Cadastrado").Text)
            Else
                FGrade.Rows(iRow).Cells("UserAlt").Value = CDec(Controls("UserAlt").Text)
                FGrade.Rows(iRow).Cells("Atualizado").Value = CDate(Controls("Atualizado").Text)
            End If

            ' Each staged column is filled from the grid cell of the same name, so every dtItens
            ' column must exist in the grid.
            Dim drItem As DataRow = dtItens.NewRow
            For Each objcol As DataColumn In dtItens.Columns
                drItem(objcol.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows(iRow).Cells(objcol.ColumnName))
            Next

            dtItens.Rows.Add(drItem)
        Next

    End Sub

    ''' <summary>
    ''' Runs when the Exclui checkbox changes. A row that was never saved is simply dropped from the
    ''' grid; for a saved markup, the item is deleted in the database and the header's Multiplicador
    ''' is updated in the same transaction.
    ''' </summary>
    Private Sub RemoveRow(sender As DataGridViewCheckBoxCell, dgr As DataGridViewRow)

        Select Case True
            ' Unchecking, no connection, or an incomplete row leaves everything as it is.
            Case Not sender.Value
                Exit Sub
            Case Not DBSQL.Funcs.CheckConnect()
                Exit Sub
            Case {"Descricao", "Aliquota"}.Any(Function(X As String) dgr.Cells(X).FormattedValue = "")
                Exit Sub

            ' A row with no Item was never stored, so it is removed from the grid without touching
            ' the database.
            Case IsNothing(dgr.Cells("Item").Value)
                GoTo delRow

            Case Controls("MarkupNr").Text <> ""
                ' The trailing blank row is counted, so a count below 3 means only one item
                ' remains. Example: one item plus the blank row is 2 rows, and removal is refused.
                If FGrade.Rows.Count < 3 Then
                    MessageBox.Show("Limite de Remoção de Linhas atingido." & Chr(13) &
                                     "Solicite exclusão do Markup." & Chr(13) &
                                     "Isso irá evitar que o Markup fique 'orfão' de Itens.",
                                    Text,
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)
                    Exit Sub
                End If

                If MessageBox.Show("Confirma a exclusão do Item?", Text,
                                    MessageBoxButtons.YesNo,
                                    MessageBoxIcon.Question,
                                    MessageBoxDefaultButton.Button2) = DialogResult.No Then

                    sender.Value = False
                    FGrade.RefreshEdit()
                    Exit Sub
                End If

                SetUSer()

                Dim Result As (Integer, String, String) = (0, "", "")
                ' Exclui is already checked on this row, so the recomputed Multiplicador leaves it
                ' out; that value is what @Multiplicador sends.
                CalcMultiplicador()
                'Atualiza Markup e Remove item da tabela
                Dim AliasHandleUpd As List(Of IntPtr) = New List(Of IntPtr)
                Dim Parameters As List(Of SqlParameter) = New List(Of SqlParameter)

                AliasHandleUpd.Add(Controls("MarkupNr").Handle)
                AliasHandleUpd.Add(Controls("Multiplicador").Handle)
                AliasHandleUpd.Add(Controls("UserAlt").Handle)
                AliasHandleUpd.Add(Controls("Atualizado").Handle)

                DBSQL.Funcs.HandlesParameters(AliasHandleUpd, Parameters)

                Parameters.Add(New SqlParameter("@Item", dgr.Cells("Item").Value))

                Dim QryUP As String = "UPDate Markup Set Multiplicador=@Multiplicador,UserAlt=@UserAlt,Atualizado=@Atualizado Where MarkupNr=@MarkupNr"

                Dim Qry As String = "Delete From MarkupItem Where MarkupNr=@MarkupNr And Item=@Item"

                Using Trans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                    Using SqlCom As New SqlCommand With {.CommandText = Qry,
                        .Connection = ETL.Global.SQLConnect,
                        .Transaction = Trans}

                        Try
                            SqlCom.Parameters.AddRange(Parameters.ToArray)
                            Result.Item1 = SqlCom.ExecuteNonQuery

                            ' The header is updated only when the item delete removed a row; zero
                            ' rows raises an error and everything rolls back.
                            If Result.Item1 > 0 Then
                                SqlCom.CommandText = QryUP

                                Result.Item1 = SqlCom.ExecuteNonQuery

                                If Result.Item1 = 0 Then
                                    Throw New AGEClass.DataException("Não foi possível Atualizar Markup.")
                                End If
                            Else
                                Throw New AGEClass.DataException("Não foi possível Excluir Item.")
                            End If

                            Trans.Commit()

                        Catch ex As AGEClass.DataException
                            Trans.Rollback()
                            Result.Item1 = 0
                            Result.Item2 = ex.Message

                        Catch ex As Exception
                            Trans.Rollback()
                            Result.Item1 = 0

                            Result.Item3 = ex.Message
                            Result.Item2 = "Não foi possível Atualizar Markup."

                        End Try
                    End Using
                End Using

                If Result.Item2 <> "" Then MessageBox.Show(Result.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                If Result.Item3 <> "" Then DGCodes.AGESaveLog(String.Format("{0}-RemoveRow", Name), Result.Item2, Result.Item3)

                ' On failure the checkbox is cleared and the row's aliquota is counted in
                ' Multiplicador again.
                If Result.Item1 = 0 Then
                    sender.Value = False
                    FGrade.RefreshEdit()
                    CalcMultiplicador()

                    Exit Sub
                End If

        End Select

' Reached by the GoTo for unsaved rows, after a successful database delete, and when MarkupNr is
' empty but the row has an Item. The current column is kept while focus moves to the row now under
' it.
delRow:
        Dim ColInd As Integer = FGrade.CurrentCell.ColumnIndex
        FGrade.EnterLeave = False

        FGrade.Rows.Remove(dgr)

        CalcMultiplicador()

        FGrade.LeaveCell = True
        FGrade.CurrentCell = FGrade(ColInd, FGrade.CurrentRow.Index)
        FGrade.CurrentCell.Selected = True
        FGrade.Focus()

        Exit Sub

    End Sub

    ''' <summary>
    ''' Sums the aliquotas of rows that have a value and are not marked Exclui, and writes 1 +
    ''' total/100 to Multiplicador. It uses EditedFormattedValue so that a value still being typed
    ''' is counted.
    ''' </summary>
    Private Function CalcMultiplicador() As Boolean

        ' The number of decimal places comes from the Multiplicador control's "decimal" tag
        ' attribute.
        Dim CasasDec As Integer = OForm.XETag.Attribute(Controls("Multiplicador"), "decimal")

        Dim TotAliq As String = FGrade.Rows().Cast(Of DataGridViewRow).
                                              Select(Function(row As DataGridViewRow) row).
                                              Where(Function(row As DataGridViewRow) Not _
                                                                                     String.IsNullOrEmpty(row.Cells("Aliquota").EditedFormattedValue.ToString()) And Not _
                                                                                     row.Cells("Exclui").Value).
                                              Sum(Function(row As DataGridViewRow) Convert.ToDouble(row.Cells("Aliquota").EditedFormattedValue)).ToString()

        ' A total above 100 returns False and leaves Multiplicador unchanged.
        If CDbl(TotAliq) > 100 Then Return False

        ' Example: aliquotas of 10 and 25.5 give 35.5, so the field shows 1.355 rounded to the
        ' configured number of places.
        Controls("Multiplicador").Text = FormatNumber(1 + CDbl(TotAliq) / 100, CasasDec)

        Return True

    End Function

    ''' <summary>
    ''' Leaves exactly one blank row, the state that VDDataEntry and the LastRow scans rely on.
    ''' </summary>
    Private Sub CleardtDados()

        FGrade.EnterLeave = False
        FGrade.Rows.Clear()
        FGrade.Rows.Add()

    End Sub

    ''' <summary>
    ''' Loads the items of the markup in MarkupNr using the query named by the grid tag's Get
    ''' element; it stops if no query text is returned.
    ''' </summary>
    Private Sub DataReload()
        Dim myVar As XElement = XElement.Parse(FGrade.Tag).Element("Get")

        Dim Sqlcmd() As String = DBSQL.Funcs.GetQuery(Name, myVar.@query, myVar.@number)
        If Sqlcmd(0) = "" Then Exit Sub

        Dim Parameters As List(Of Control) = New List(Of Control)
        Dim SqlPrms As List(Of SqlParameter) = New List(Of SqlParameter)

        Parameters.Add(Controls("MarkupNr"))

        DBSQL.Funcs.CtrlsParameters(Parameters, SqlPrms, False)

        FGrade.EnterLeave = False

        Dim dt As DataTable = New DataTable
        Using adapt As SqlDataAdapter = New SqlDataAdapter(Sqlcmd(0), ETL.Global.SQLConnect)
            adapt.SelectCommand.Parameters.AddRange(SqlPrms.ToArray)
            adapt.Fill(dt)
        End Using

        With FGrade
            .Rows().Clear()

            Dim Lin As Integer = 0
            With dt
                Dim QtdRows As Integer = FGrade.Rows.Count
                Dim RowsPopulated As Integer = .Rows.Count

                ' Adds only the rows that are missing so that each result row has a grid row.
                If QtdRows < RowsPopulated Then
                    FGrade.Rows.Add(RowsPopulated - QtdRows)
                End If

                Dim drw As DataRow
                Dim dtcol As DataColumn

                ' Values are copied by column name, so every result column must exist in the grid
                ' or the cell lookup throws.
                For Each drw In .Rows
                    For Each dtCol In .Columns

                        FGrade.Rows(Lin).Cells(dtCol.ColumnName).Value = drw.Item(dtCol)

                    Next
                    Lin += 1
                Next

            End With

            ' A blank row is added after the data, and the current cell moves to it at the first
            ' displayed column.
            FGrade.Rows.Add()
            FGrade.EnterLeave = True
            .CurrentCell = FGrade(FGrade.FirstDisplayedCell.ColumnIndex, Lin)

        End With
    End Sub

    Private Function EPMarkup(sender As TextBox) As Boolean

        OForm.ext.LoadMoment(Me, True)

        Return True
    End Function

    ''' <summary>
    ''' Called when a markup number is entered. It switches controls on or off by their "notify" tag
    ''' attribute and then loads the items.
    ''' </summary>
    Private Function PosMarkupNr(sender As TextBox) As Boolean

        Dim relation As String = OForm.XETag.Attribute(sender, "relation")

        ' Controls are enabled first and then disabled, so a control matching both the relation
        ' and the notify values ends up disabled. An empty relation matches every control, because
        ' Contains("") is True.
        Dim ctrlEnb As List(Of Windows.Forms.Control) = Controls.OfType(Of Windows.Forms.Control).Where(Function(C) OForm.XETag.Attribute(C, "notify").Contains(relation)).ToList
        For Each ctrl As Windows.Forms.Control In ctrlEnb
            ctrl.Enabled = True
        Next

        Dim notify As String = OForm.XETag.Attribute(sender, "notify")
        Dim ctrlDis As List(Of Windows.Forms.Control) = Controls.OfType(Of Windows.Forms.Control).Where(Function(C) OForm.XETag.Attribute(C, "notify").Contains(notify)).ToList
        For Each ctrl As Windows.Forms.Control In ctrlDis
            ctrl.Enabled = False
        Next

        DataReload()

        Return True

    End Function


    ''' <summary>
    ''' Builds the grid columns from the "GRMarkup" layout, makes the last visible column fill the
    ''' remaining width, and adds the first blank row.
    ''' </summary>
    Private Sub InitGrade()

        With FGrade

            .EnterLeave = False
            OGrid.Funcs.XERowColumns(FGrade, "GRMarkup", 1, 0)
            Dim colItens As DataGridViewColumn = .VisibleColumns.LastOrDefault
            colItens.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            .Rows.Add()
            .EnterLeave = True

        End With

        ' Columns whose "insert" attribute contains ".it." become the item columns. The table is
        ' named MarkupItem because that name is used as the bulk-copy destination and in the XML
        ' merge.
        Dim colItem = OGrid.Funcs.SelectCols(FGrade, "insert", {".it."})

        dtItens = OGrid.Funcs.ColsCreateTable(colItem, True)
        dtItens.TableName = "MarkupItem"

    End Sub
    ''' <summary>
    ''' Only shows the dkDuplicar panel and refreshes the stamps; the copy itself is made by
    ''' DupMarkup.
    ''' </summary>
    Private Function DupTabela(sender As Galdenix.Button) As Boolean

        With Controls("dkDuplicar")
            .Visible = True
        End With

        SetUSer()

        Return True

    End Function
    ''' <summary>
    ''' The current user number goes into all three user fields, and both timestamps get the current
    ''' time. These values feed the SQL parameters and the stamps written on items.
    ''' </summary>
    Private Sub SetUSer()

        For Each Al As String In {"UsuarioNr", "UserCad", "UserAlt"}
            Controls(Al).Text = ETL.Global.keyUserNr.ToString
        Next

        ' The "dd/MM/yyyy HH:mm:ss.fff" format is later read back with CDate in PopdtItens and
        ' DupMarkup.
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")

    End Sub
    ''' <summary>
    ''' Drops an in-progress cell edit: CancelEdit restores the cell's prior value and EndEdit
    ''' leaves edit mode. It does nothing when there is no current cell or no active edit.
    ''' </summary>
    Private Sub ResetCell(obGrid As MeGrid.Grid)

        With obGrid
            If .CurrentCell IsNot Nothing Then
                If .CurrentCell.IsInEditMode Then
                    .CancelEdit()
                    .EndEdit()
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' True when the header name is empty or the markup is suspended; otherwise True only if the
    ''' row lacks a Descricao or an Aliquota.
    ''' </summary>
    Private Function ReleaseDel(sender As DataGridViewRow) As Boolean

        Dim AvaliarMarkup As Boolean = ReleaseMarkup()

        ' The empty first case falls through to End Select, so the function then returns
        ' AvaliarMarkup, which is True.
        Select Case True
            Case AvaliarMarkup
            Case {"Descricao", "Aliquota"}.Any(Function(X As String) sender.Cells(X).FormattedValue = "")
                Return True
            Case Else
                Return False
        End Select

        Return AvaliarMarkup

    End Function

    ''' <summary>
    ''' True for an unnamed markup; otherwise it follows the Suspenso checkbox.
    ''' </summary>
    Private Function ReleaseMarkup() As Boolean

        Dim Return_ As Boolean

        Select Case True
            Case Controls("Markup").Text = ""
                Return_ = True
            Case Else
                Return_ = CType(Controls("Suspenso"), Galdenix.Check).Checked
        End Select

        Return Return_

    End Function
    ''' <summary>
    ''' Always yields the same value as ReleaseMarkup; the row argument does not change the result.
    ''' </summary>
    Private Function ReleaseDescricao(sender As DataGridViewRow) As Boolean

        Dim Return_ As Boolean = ReleaseMarkup()

        Select Case True
            Case Return_
            Case Else
                Return_ = False

        End Select

        Return Return_

    End Function
    ''' <summary>
    ''' Detaches a TextBox's validation handlers before closing so that a half-typed value does not
    ''' block the close, or cancels a pending grid edit.
    ''' </summary>
    Private Function CheckExitForm() As Control

        If ActiveControl Is Nothing Then Return Nothing

        Select Case True
            Case ActiveControl.GetType() Is GetType(TextBox)
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return ActiveControl

            Case ActiveControl.GetType() Is GetType(DataGridViewTextBoxEditingControl)
                ResetCell(FGrade)
            Case Else
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Exceptions from CheckExitForm are ignored so that the form closes in every case.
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
    ''' Renames the loaded markup to the text in the NewValue field of the form that holds the
    ''' clicked button.
    ''' </summary>
    Private Function EditMarkup(sender As Galdenix.Button) As Boolean

        Dim FormedPendencia As Form = sender.FindForm
        Dim Result As (Integer, String, String) = (0, "", "")

        Dim AliasHandleIns As List(Of SqlParameter) = New List(Of SqlParameter)
        AliasHandleIns.Add(New SqlParameter With {.ParameterName = "@Markup", .Value = FormedPendencia.Controls("NewValue").Text})
        AliasHandleIns.Add(New SqlParameter With {.ParameterName = "@MarkupNr", .Value = CDec(Controls("MarkupNr").Text)})

        Dim Parameters As List(Of SqlParameter) = AliasHandleIns

        Dim QryUpdate As String = "Update Markup Set Markup=@Markup Where MarkupNr=@MarkupNr"

        Using Trans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Try
                Using SqlCom As New SqlCommand With {.CommandText = QryUpdate,
                    .Connection = ETL.Global.SQLConnect,
                    .Transaction = Trans}

                    SqlCom.Parameters.AddRange(Parameters.ToArray)
                    Result.Item1 = SqlCom.ExecuteNonQuery

                    If Result.Item1 = 0 Then
                        Throw New AGEClass.DataException("Não foi possível Editar Markup.")
                    End If

                End Using

                Trans.Commit()
                ' The Markup field is updated only after the commit succeeds.
                Controls("Markup").Text = FormedPendencia.Controls("NewValue").Text

            Catch ex As AGEClass.DataException
                Trans.Rollback()
                Result.Item1 = 0
                Result.Item2 = ex.Message

            Catch ex As Exception
                Trans.Rollback()
                Result.Item1 = 0
                Result.Item3 = ex.Message
                Result.Item2 = "Não foi possível Editar Markup."

            End Try
        End Using

        If Result.Item3 <> "" Then DGCodes.AGESaveLog(String.Format("{0}-EditMarkup", Name), Result.Item2, Result.Item3)
        If Result.Item2 <> "" Then MessageBox.Show(Result.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

        Return Result.Item1 > 0

    End Function

    ''' <summary>
    ''' Saves the current items as a new markup named from NewValue: MarkupNr is cleared so that
    ''' InsertForm creates a new header.
    ''' </summary>
    Private Function DupMarkup(sender As Galdenix.Button) As Boolean

        Dim FormedPendencia As Form = sender.FindForm

        Controls("MarkupNr").Text = ""
        Controls("Markup").Text = FormedPendencia.Controls("NewValue").Text

        SetUSer()

        ' Index of the first row with an empty Descricao. FirstOrDefault gives 0 when there is no
        ' such row.
        Dim LastRow As Integer = FGrade.Rows().Cast(Of DataGridViewRow).
                                          Select(Function(r As DataGridViewRow) r).
                                          Where(Function(r As DataGridViewRow) r.Cells("Descricao").FormattedValue = "").
                                          Select(Function(r) r.Index).FirstOrDefault

        ' Clearing Item makes PopdtItens number the copies from 1. Example: three items and a
        ' blank row at index 3 give Items 1 to 3 on rows 0 to 2; the blank row is stamped but not
        ' saved.
        For iRow As Integer = 0 To LastRow
            FGrade.Rows(iRow).Cells("Item").Value = Nothing
            FGrade.Rows(iRow).Cells("UserCad").Value = CDec(Controls("UserCad").Text)
            FGrade.Rows(iRow).Cells("Cadastrado").Value = CDate(Controls("Cadastrado").Text)
            FGrade.Rows(iRow).Cells("UserAlt").Value = Nothing
            FGrade.Rows(iRow).Cells("Atualizado").Value = Nothing
        Next

        Dim Result As (Integer, String, String) = (0, "", "")
        Result = InsertForm(LastRow - 1)

        If Result.Item3 <> "" Then DGCodes.AGESaveLog(String.Format("{0}-DupMarkup", Name), Result.Item2, Result.Item3)
        If Result.Item2 <> "" Then MessageBox.Show(Result.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' The form is reset and True is returned whether or not the insert succeeded; failures are
        ' reported only through the message and the log.
        CancelInput()

        Return True
    End Function

End Class
