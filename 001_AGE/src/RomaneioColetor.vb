' Runs a count screen for one romaneio opened from an owner form. On load it copies the series,
' number and order from the owner's header and asks the owner for a location. It then lists the
' SepCarga rows already counted for that location. Each scanned code is looked up through the
' owner's FindCodigo and fills the Dialog fields. Once a quantity is known, the item is inserted
' into SepCarga and appended to the bound dtDados without re-querying. dtDados is shared by
' loading, appending, deleting and clearing, so InitGrid's Fill must run before PopGrid adds rows
' by column name.
Imports ETL
Imports AGEClass
Imports MeGrid
Imports System.Runtime.CompilerServices
Imports System.Data.SqlClient

Public Class RomaneioColetor
    ''' <summary>
    ''' ErrorProvider shared by ShowNoticia, ClearNoticia and CancelInput; it is cleared and
    ''' released when the form closes.
    ''' </summary>
    Private Noticia As New ErrorProvider
    ''' <summary>
    ''' Gets its columns from the first Fill in InitGrid; PopGrid and RemoveRow work on that same
    ''' table instead of reloading it.
    ''' </summary>
    Dim dtDados As New DataTable()
    Dim dgDados As Grid
    ''' <summary>
    ''' Set from the header's ItemContagem plus one in PosCodigo; InsertRow increments it again but
    ''' does not write it back.
    ''' </summary>
    Dim itemContagem As Integer

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' Adds the WS_EX_COMPOSITED extended style so the form and its children paint
            ' double-buffered, which cuts flicker while the grid refreshes.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean

        Select Case True
            ' This range test works because F1 to F11 are consecutive Keys values, and any
            ' modifier pushes the value outside it: Alt+F4 is 115 + 262144, so it falls to the
            ' next case. Every key from F1 to F11 is consumed here, even those TeclasAcao does
            ' nothing with.
            Case (keyData >= Keys.F1 And keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True

            Case (keyData = (Keys.F4 Or Keys.Alt))
                MeClose(DirectCast(Me.Controls.Item("MeClose"), Galdenix.Button))
                Return True

        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(ByVal Tecla As System.Windows.Forms.Keys)

        Select Case Tecla
            Case Keys.F1
                ' Opens a support search for the form caption, with spaces turned into "+" for the
                ' query string.
                Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                ' Only acts while a debugger is attached.
                If Debugger.IsAttached Then
                    Dim prog As New Programador
                    prog.Controls.Item("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select

    End Sub

    Private Sub Linha_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
    End Sub

    Private Sub RomaneioColetor_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' If the selector check fails, the form closes before the grid lookup, so dgDados is never
        ' used uninitialised.
        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name) Then
            Me.Close()
            Return
        End If
        ' Searches child containers too, because the grid is nested rather than directly on the
        ' form.
        dgDados = DirectCast(Me.Controls.Find("dgdados", True).FirstOrDefault, Grid)
        ' Cancelling every DataError keeps bad cell values from raising the grid's default error
        ' dialog.
        AddHandler DirectCast(dgDados, DataGridView).DataError, AddressOf DG_DataError

        ' Needs a non-null Owner. Only an owner named "romaneios", in any letter case, gets the
        ' header prefill; any other owner leaves these fields empty.
        Select Case Me.Owner.Name.ToString.ToLower
            Case "romaneios"
                Me.Controls("Header").Controls("Caption").Text &= String.Format(" - Romaneio {0} - {1}", Me.Owner.Controls("Header").Controls("RomaneioSerie").Text, Me.Owner.Controls("Header").Controls("Romaneio").Text)
                Me.Controls("PVendaNr").Text = Me.Owner.Controls("Header").Controls("PVendaNr").Text
                Me.Controls("Serie").Text = Me.Owner.Controls("Header").Controls("RomaneioSerie").Text
                Me.Controls("Romaneio").Text = Me.Owner.Controls("Header").Controls("Romaneio").Text
                SetUSer()

                ' Late-bound call to the owner's GetLocais, which must return an (Integer, String)
                ' tuple. An empty name leaves the location for the user to enter.
                Dim local = DirectCast(Me.Owner.GetType().GetMethod("GetLocais", ETL.[Global].BindInvoke).Invoke(Me.Owner, New Object() {}), (Integer, String))
                If local.Item2 <> "" Then
                    With Me.Controls("Header")
                        .Controls("LocalNr").Text = local.Item1
                        .Controls("Local").Text = local.Item2
                        OForm.Funcs.ReadTable(.Controls("LocalNr"))
                    End With

                End If
        End Select
    End Sub

    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub

    Private Sub PopGrid()
        ' Builds one new grid row from the ".g." relation controls; each control name must match a
        ' dtDados column.
        Dim ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control)(), "relation", False, {".g."})
        Dim dtRow As DataRow = dtDados.NewRow

        For Each ctrl In ctrls
            ' Empty text is stored as DBNull rather than an empty value, so typed columns do not
            ' fail conversion.
            If ctrl.Text <> "" Then
                dtRow(ctrl.Name) = OForm.XETag.DbValue(ctrl)
            Else
                dtRow(ctrl.Name) = DBNull.Value
            End If
        Next
        dtDados.Rows.Add(dtRow)
    End Sub

    Private Function ShowBrowse(sender As Control) As Boolean
        ' The browse layout is XML kept in the Tag of the GridStyle label.
        Dim gridstyle = XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag)
        Using Browse = New ETLBrowse() With {.ShowInTaskbar = False}
            Browse.ShowBrowse(sender, gridstyle, Nothing)
        End Using
        Dim xeTag As XElement = XElement.Parse(sender.Tag.ToString)
        ' Whether a choice was made is read back from the sender's Tag after the browse window
        ' closes.
        Return xeTag.Element("Browse").Attribute("choice").Value = "true"
    End Function

    Private Function PosLocal(sender As Control) As Boolean
        With Me.Controls("Header")
            ' Locks the location once chosen, so the grid and every later insert use the same
            ' LocalNr.
            .Controls("LocalNr").Enabled = False
            .Controls("Local").Enabled = False
        End With
        InitGrid()
        Return True
    End Function

    Private Function PosCodigo(sender As TextBox) As Boolean
        Dim row As DataRow

        '--- A serie e numero do romaneio já estão corretos pois foram lançados nos campos certos (Serie, Romaneio).
        '--- Agora só adiocionar em: ItemContagem e Qtde
        Dim MethodInvoke = Owner.GetType().GetMethod("FindCodigo", ETL.[Global].BindInvoke)
        ' Scan format is code;lot;qty. "A1" gives {"A1","",1,0}, "A1;L7" gives
        ' {"A1","L7",Nothing,0}, and "A1;L7;5" gives {"A1","L7","5",1}. Any extra fields are
        ' dropped by the ReDim.
        Dim fields = sender.Text.Split(";")
        If fields.Length = 1 Then
            ' A bare code means no lot, quantity 1, and no immediate insert.
            ReDim Preserve fields(3)
            fields(1) = ""
            fields(2) = 1
            fields(3) = 0
        Else
            ' A third field carries the quantity; its presence sets the flag that triggers the
            ' insert right away.
            Dim temQtde = fields.Length > 2
            ReDim Preserve fields(3)
            fields(3) = If(temQtde, 1, 0)
        End If
        ' The header count goes up before the lookup, so it also advances when the code is not
        ' found. A header "3" becomes 4.
        itemContagem = Convert.ToInt32(CDec(Me.Controls("Header").Controls("ItemContagem").Text) + 1)
        Me.Controls("Header").Controls("ItemContagem").Text = itemContagem
        ' FindCodigo receives (LocalNr, code, lot) and returns the matching DataRow or Nothing.
        row = DirectCast(MethodInvoke.Invoke(Owner, {CInt(Me.Controls("Header").Controls("LocalNr").Text), fields(0), fields(1)}), DataRow)
        If row IsNot Nothing Then
            dgDados.EnterLeave = False
            Dim rowCount = dgDados.RowCount
            With Me.Controls("Dialog")
                .Controls("Item").Text = itemContagem
                .Controls("Codigo").Text = fields(0)
                .Controls("Produto").Text = row("Produto")
                .Controls("ProdutoNr").Text = row("ProdutoNr")
                .Controls("nLote").Text = row("nLote").ToString
                .Controls("Qtde").Text = fields(2)
            End With
            ' fields holds strings, so "1" = 1 relies on VB's implicit numeric comparison. It
            ' returns True only when a product was found and no quantity came with the scan.
            If fields(3) = 1 Then
                InsertRow(sender)
                Return False
            Else
                Return True
            End If

        Else
            ShowNoticia(sender, $"{sender.Text}, não localizado.")
            Return False
        End If
    End Function

    Private Function PosQtde(sender As TextBox) As Boolean
        ' Inserts only after a successful code lookup has filled ProdutoNr.
        If Me.Controls("Dialog").Controls("ProdutoNr").Text = "" Then Return False
        InsertRow(sender)
        Return True
    End Function

    Private Sub SetUSer()
        ' Both user fields receive the logged-in user number; it runs before each insert so
        ' Cadastrado carries that insert's time.
        Dim user = {"UserCad", "UsuarioNr"}
        For Each item In user
            Me.Controls(item).Text = ETL.[Global].keyUserNr
        Next
        ' Millisecond precision separates inserts made within the same second.
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    Private Sub ShowNoticia(sender, msg)
        ' The ",3,2" suffix supplies defaults. An empty "error" attribute becomes "3,2" after
        ' TrimStart, giving alignment 3 and padding 2; an attribute "1,5" gives alignment 1 and
        ' padding 5.
        Dim xeatt As String = OForm.XETag.Attribute(sender, "error") & ",3,2"
        Dim Erro() As String = xeatt.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(Erro(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(Erro(1)))

        Noticia.SetError(DirectCast(sender, Control), msg)
    End Sub

    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function

    Private Sub InsertRow(sender As TextBox)
        itemContagem += 1
        SetUSer()

        ' Handles of form and Dialog controls whose "insert" attribute contains ".tb" are turned
        ' into SQL parameters. Only @LocalNr is added here, so every other parameter must come
        ' from those controls.
        Dim ctrls As List(Of IntPtr) = (From T In Me.Controls.OfType(Of Control)() Where OForm.XETag.Attribute(T, "insert").Contains(".tb")).Select(Function(T) T.Handle).ToList
        Dim pars = (From tx In Me.Controls("Dialog").Controls.OfType(Of TextBox)() Where OForm.XETag.Attribute(tx, "insert").Contains(".tb")).Select(Function(tx) tx.Handle).ToList
        Dim Params As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.HandlesParameters(ctrls.Concat(pars), Params)
        Params.Add(New SqlClient.SqlParameter("@LocalNr", CInt(Me.Controls("Header").Controls("localNr").Text)))

        Dim strSQL As New Text.StringBuilder(1024)
        Dim rowsAfetadas As Integer = 0

        With strSQL
            .AppendLine("Insert Into SepCarga(PVendaNr,Serie,Romaneio,LocalNr,Item,ProdutoNr,nLote,Qtde,Cadastrado,UserCad)")
            .AppendLine(" Values(@PVendaNr,@Serie,@Romaneio,@LocalNr,@Item,@ProdutoNr,@nLote,@Qtde,@Cadastrado,@UserCad)")
        End With

        Try
            Using sqlComm As New SqlClient.SqlCommand With {
                    .CommandText = strSQL.ToString(),
                    .Connection = ETL.[Global].SQLConnect
                }
                sqlComm.Parameters.AddRange(Params.ToArray)
                rowsAfetadas = sqlComm.ExecuteNonQuery
                ' A zero-row insert becomes a DataException, whose message is shown as is below.
                If rowsAfetadas = 0 Then Throw New AGEClass.DataException(String.Format("Não foi possível contar {0}", sender.Text))
                ' Detaches the parameter objects before the command is disposed.
                sqlComm.Parameters.Clear()
            End Using
            ' On success the error mark is cleared and the new row is appended locally. PopGrid
            ' reads control texts, so it comes before the Dialog is cleared.
            ClearNoticia(sender)
            PopGrid()
        Catch ex As AGEClass.DataException
            Me.ShowNoticia(sender, ex.Message)
        Catch ex As Exception
            Me.ShowNoticia(sender, String.Format("Não foi possível contar {0}", sender.Text))
            DGCodes.AGESaveLog(Me.Name & "-" & "PosCodigo", $"Codigo {sender.Text}", ex.Message)
        End Try

        ' The Dialog is emptied whether the insert succeeded or failed.
        OForm.Controls.ClearControls(Me.Controls("Dialog").Controls.OfType(Of Control)())

        strSQL.Clear()
        ctrls.Clear()
        pars.Clear()
        Params.Clear()
    End Sub

    Private Sub RemoveRow(dgr As DataGridViewRow)
        If Not DBSQL.Funcs.CheckConnect() Then Return
        ' The 100-row limit is checked before the confirmation prompt, so an oversized selection
        ' is refused outright.
        If dgDados.SelectedRows.Count > 100 Then
            MessageBox.Show("Limite máximo de exclusão é de 100 linhas", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        Else
            If MessageBox.Show("Confirma exclusão do(s) item(ns) separado(s)?", Me.Text, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                Exit Sub
            End If
        End If

        ' Rows are matched by Serie, Romaneio and Item only; LocalNr is not part of the key.
        Dim sqlD = "DELETE from SepCarga where Serie=@Serie and Romaneio=@Romaneio and Item=@Item"
        ' The dgr parameter is reused as the loop variable, so the row passed in is not what
        ' decides the deletion.
        For Each dgr In dgDados.SelectedRows
            Dim Params As New List(Of SqlParameter) From {
                            New SqlParameter("@Serie", Me.Owner.Controls("Header").Controls("RomaneioSerie").Text),
                            New SqlParameter("@Romaneio", Aplicacao.DBNumber(Me.Owner.Controls("Header").Controls("Romaneio").Text)),
                            New SqlParameter("@Item", CInt(dgr.Cells("Item").Value))
                            }

            Dim r As ArrayList = New ArrayList
            Dim x = DBSQL.Funcs.DeleteRow(r, sqlD, Params)
            ' Both tuple strings empty means success, and the bound DataRow is removed from
            ' dtDados so the grid updates without reloading.
            If x.Item1 & x.Item2 = "" Then
                Dim rowDv As DataRowView = DirectCast(dgr.DataBoundItem, DataRowView)
                Dim row As DataRow = DirectCast(rowDv.Row, DataRow)
                dtDados.Rows.Remove(row)
            ElseIf x.Item2 <> "" Then
                DGCodes.AGESaveLog("Linha - RemoveRow", x.Item2, "")
            End If
            ' A non-empty Item1 shows its message and stops the loop; rows after it stay selected
            ' and undeleted.
            If x.Item1 <> "" Then
                MessageBox.Show(x.Item1, Me.Text, MessageBoxButtons.OK)
                Me.ActiveControl.Focus()
                Exit For
            End If
            r.Clear()
        Next

    End Sub
    Private Sub CancelInput()
        dgDados.EnterLeave = False
        ' Clearing the rows keeps the columns, so a later InitGrid or PopGrid reuses them.
        dtDados.Rows.Clear()

        ' The control returned by CheckExitForm gets its Validating and Validated handlers
        ' attached again after the reload.
        Dim ctrlSaida = AGEControls.CheckExitForm(Me.ActiveControl)
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If ctrlSaida IsNot Nothing Then
            RestoreTextValidating(DirectCast(ctrlSaida, TextBox))
        End If
        ' Focus returns to LocalNr, the first step of a new count.
        Me.Controls("Header").Controls("LocalNr").Focus()
    End Sub

    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub

    Private Function ClearGrid(sender As Control) As Boolean
        ' Clears related fields, then empties the grid rows while keeping the table's columns.
        OForm.Funcs.ClearRelation(sender)
        dgDados.EnterLeave = False
        dtDados.Rows.Clear()
        Return True
    End Function


    Private Sub InitGrid()
        dgDados.EnterLeave = False
        ' Rows are cleared before Fill so a reload does not duplicate the existing rows.
        dtDados.Rows.Clear()

        With Me.Controls("Dialog")

            ' Loads the items already counted for the owner's series and romaneio at this
            ' location, ordered by Item.
            Dim strSQL As String = "select PD.Codigo,PD.Produto,SC.nLote,SC.Qtde,SC.ProdutoNr,SC.Item 
from SepCarga SC Inner Join Produto PD on PD.ProdutoNr=SC.ProdutoNr
Where SC.Serie=@Serie and SC.Romaneio=@Romaneio 
and SC.LocalNr=@LocalNr order by Item"

            Using dpAdapter As New SqlClient.SqlDataAdapter(strSQL, ETL.[Global].SQLConnect)
                dpAdapter.SelectCommand.Parameters.AddWithValue("@Serie", Me.Owner.Controls("Header").Controls("RomaneioSerie").Text)
                dpAdapter.SelectCommand.Parameters.AddWithValue("@Romaneio", Aplicacao.DBNumber(Me.Owner.Controls("Header").Controls("Romaneio").Text))
                dpAdapter.SelectCommand.Parameters.AddWithValue("@LocalNr", Aplicacao.DBNumber(Me.Controls("Header").Controls("LocalNr").Text))
                dpAdapter.Fill(dtDados)
            End Using
            dgDados.DataSource = dtDados
            dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
            dgDados.ReadOnly = False

            ' Each Dialog TextBox, in tab order, styles the grid column of the same name. Every
            ' textbox name must exist in the query's columns, and each needs a numeric "colw"
            ' attribute.
            For Each Txt In (From X In .Controls.OfType(Of TextBox)() Order By X.TabIndex)
                dgDados.Columns(Txt.Name).Visible = Txt.Visible
                dgDados.Columns(Txt.Name).SortMode = DataGridViewColumnSortMode.Automatic
                dgDados.Columns(Txt.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(Txt, "format")
                dgDados.Columns(Txt.Name).HeaderCell.Style.Alignment = GridHelper.TextColAlign(Txt.TextAlign)
                dgDados.Columns(Txt.Name).DefaultCellStyle.Alignment = GridHelper.TextColAlign(Txt.TextAlign)
                ' Column width is the textbox width plus colw: an 80-pixel textbox with colw "20"
                ' gives a 100-pixel column.
                dgDados.Columns(Txt.Name).Width = Txt.Width + CInt(OForm.XETag.Attribute(Txt, "colw"))
            Next

            '--- Redimensiona as colunas para o preenchimento do grid, se necessário
            Dim FlColau = dgDados.VisibleColumns.Last()
            ' The last visible column fills the remaining width.
            FlColau.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        End With

    End Sub

#Region "Buttons Kill"

    Private Function MeClear(sender As Galdenix.Button) As Boolean
        CancelInput()
        Return True
    End Function

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        ' Runs the active control's exit checks before closing the form.
        AGEControls.CheckExitForm(Me.ActiveControl)
        Me.Close()
        Return True
    End Function

#End Region

#Region "FormClosed"

    Private Sub RomaneioColetor_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Releases the form's query registration, then drops the error provider, the background
        ' image and the table.
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Noticia = Nothing
        Me.BackgroundImage = Nothing
        dtDados.Clear()
        dtDados.Dispose()

    End Sub

#End Region

End Class
