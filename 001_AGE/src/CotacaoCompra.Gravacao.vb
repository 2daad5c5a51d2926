' Saves a purchase order from this form inside one SQL transaction, as an insert or an update of
' the PedidoCompra header and its PedidoCItem items. UPDateForm runs VDDataEntry, opens the
' transaction on the shared ETL.Global.SQLConnect and calls InsertForm when CotacaoNr is empty,
' otherwise EditForm. Each builds parameterized SQL from controls and grid columns picked by tag
' filters, writes the header, then writes the items. When dialogForms.Hwnd is set, commit is left
' to the UpdateCompleted handler. After a successful save, a calling form found through HwndCall
' is notified by reflection.
Imports System.Data.SqlClient
Imports System.Drawing.Text
Imports AGE.Funcs
Imports ETL.Global
Imports MeGrid

Partial Public Class CotacaoCompra
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Hwnd left as Nothing means no dialog is linked: VDGrid then skips the quantity and price
    ''' checks, and UPDateForm commits or rolls back by itself instead of passing the transaction to
    ''' UpdateCompleted.
    ''' </summary>
    Private dialogForms As (Hwnd As IntPtr, Table As String, Chave As String)

    ''' <summary>
    ''' Stops at the first failing check, shows its message and, for cell checks, moves
    ''' FGrade.CurrentCell to that cell. The checks run in this order: product present, at least one
    ''' item with the header's operation and use, then flagged Codigo cells, and with a linked
    ''' dialog, flagged Qtde and PrecoVendido cells.
    ''' </summary>
    Private Function VDGrid() As Boolean
        If FGrade.Rows(nRowItens).Cells("ProdutoNr").FormattedValue = "" Then
            MessageBox.Show("Nenhum produto informado", Me.Text, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.None)
            Return False
        End If
        'Verificando Operacao e Uso
        Dim Operacao As Integer = CInt(CDec(Me.Controls("OperacaoNr").Text))
        Dim Uso As Integer = CInt(CDec(Me.Controls("UsoNr").Text))
        ' Counts item rows whose OperacaoNr and UsoNr both equal the header values; zero means no
        ' item carries the header pair.
        Dim qt As Integer = dtItens.AsEnumerable.Where(Function(dr) CInt(dr("OperacaoNr")) = Operacao AndAlso CInt(dr("UsoNr")) = Uso).Count
        If qt = 0 Then
            MessageBox.Show("Grade pendente de Operação/Uso do Pedido", Me.Text, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.None)
            Return False
        End If
        'Verificando Codigos de produtos
        Dim cellError As DataGridViewCell = DGCodes.DGFindColColor(FGrade, FGrade.Columns("Codigo").Index, Color.Red)
        If cellError IsNot Nothing Then
            MessageBox.Show(cellError.ToolTipText + Chr(13) + "Código. " & cellError.FormattedValue, Me.Text, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.None)
            FGrade.CurrentCell = cellError
            Return False
        End If
        'Verificando Grade Quantidade
        If dialogForms.Hwnd = Nothing Then
            Return True
        End If
        cellError = DGCodes.DGFindColColor(FGrade, FGrade.Columns("Qtde").Index, Color.Red)
        If cellError IsNot Nothing Then
            ' The message shows the row's Codigo rather than the flagged quantity, so the user can
            ' find the product.
            MessageBox.Show(cellError.ToolTipText + Chr(13) + "Código. " & FGrade.Rows(cellError.RowIndex).Cells("Codigo").FormattedValue, Me.Text, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.None)
            FGrade.CurrentCell = cellError
            Return False
        End If
        'Verificando Grade Preco
        cellError = DGCodes.DGFindColColor(FGrade, FGrade.Columns("PrecoVendido").Index, Color.Red)
        If cellError IsNot Nothing Then
            MessageBox.Show(cellError.ToolTipText + Chr(13) + "Código. " & FGrade.Rows(cellError.RowIndex).Cells("Codigo").FormattedValue, Me.Text, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.None)
            FGrade.CurrentCell = cellError
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns True only when the save succeeded. LimpaaoGravar clears the input only when the form
    ''' is not serving a caller; with a caller, a successful notification always clears it.
    ''' </summary>
    Private Function UPDateForm(Optional ByVal LimpaaoGravar As Boolean = False) As Boolean
        If Not VDDataEntry() Then
            Return False
        End If
        Cursor.Current = Cursors.WaitCursor

        Dim rs As (Cell As Boolean, Msg As String) = (False, "")
        Dim vlCodigos = CDec(FGrade.Rows(0).Cells("Qtde").FormattedValue) = 0 Or CDec(FGrade.Rows(0).Cells("Qtde").FormattedValue) = CDec(FGrade.Rows(0).Cells("QTPedido").FormattedValue)
        Dim IsNew = True
        ' Disposing the Using block rolls back any transaction that has not been committed, so in
        ' the dialog branch the UpdateCompleted handler must commit during the event for the data
        ' to stay.
        Using Trans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
            ' InsertForm and EditForm catch their own errors and report them through the tuple, so
            ' this call sits outside the Try.
            rs = If(Me.Controls("CotacaoNr").Text = "", InsertForm(Trans), EditForm(Trans))
            Try
                If dialogForms.Hwnd = Nothing Then
                    If rs.Cell Then
                        Trans.Commit()
                    Else
                        Trans.Rollback()
                    End If
                Else
                    Dim Vl As (Qtde As Integer, Msg As String, Chave As String) = (0, "", "")
                    ' The result is read from Vl after the event. A positive Qtde marks success
                    ' and replaces the insert or edit result, and a non-empty Msg replaces the
                    ' message.
                    RaiseEvent UpdateCompleted(Me.Handle, Trans, Vl)
                    rs.Cell = Vl.Qtde > 0
                    If Vl.Msg <> "" Then rs.Msg = Vl.Msg
                End If
            Catch ex As Exception
                ' Reached when commit, rollback or the event handler throws; the generic message
                ' is shown and the exception text goes to the log.
                rs.Cell = False
                rs.Msg = "Erro de Conexão Banco de Dados."
                DGCodes.AGESaveLog($"{Me.Name} - UPDateForm", rs.Msg, ex.Message)
            End Try
        End Using
        Cursor.Current = Cursors.Default

        If rs.Msg <> "" Then MessageBox.Show(rs.Msg, Me.Text, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.None)
        If rs.Cell = False Then Return False

        ' HwndCall equal to this form's own handle means no other form is waiting for the result.
        If HwndCall = Me.Handle Then
            If LimpaaoGravar Then CancelInput()
            Return rs.Cell
        End If
        Dim CallForm As Form = CType(Control.FromHandle(HwndCall), Form)
        ' Confirms the caller is still open before calling into it.
        Dim ExistsForm As Integer = Application.OpenForms.Cast(Of Form).Where(Function(ff) ff Is CallForm).Count
        If ExistsForm > 0 Then
            Try
                ' Looks up a non-public instance method named Response, ignoring case. If the
                ' caller has none, GetMethod yields Nothing and Invoke throws, so the Catch shows
                ' the error, rs.Cell becomes False and the function ends below with HwndCall
                ' cleared.
                Dim Response As Reflection.MethodInfo = CallForm.GetType().GetMethod("Response", Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod)
                Response.Invoke(CallForm, New Object() {Me.Handle})
                CancelInput()
                ' Pointing HwndCall back at this form makes later saves behave as standalone.
                HwndCall = Me.Handle
                Return rs.Cell
            Catch ef As Exception
                MessageBox.Show(ef.Message, Me.Text, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.None)
                rs.Cell = False
                Exit Try
            End Try
        End If
        ' Reached when the caller has closed or the notification failed; the link to the caller is
        ' dropped.
        HwndCall = Nothing
        Return rs.Cell

    End Function
    ''' <summary>
    ''' Checks the order of the dates: issue no later than today, and the delivery forecast and the
    ''' optional first date no earlier than issue.
    ''' </summary>
    Private Function VDRegras() As Boolean
        VDRegras = False
        Dim Serie As XElement = XElement.Parse(Controls("EmitidoEm").Tag)
        ' The control texts are converted to Date implicitly, so an unparsable text throws here.
        Dim Emitido As Date = Controls("EmitidoEm").Text
        Dim Previsao As Date = Controls("PrevisaoEntrega").Text
        ' ToShortDateString is converted back to today's date at midnight, so an issue date of
        ' today passes and tomorrow's fails.
        If Emitido > Now.ToShortDateString Then
            MessageBox.Show("Emissão deve ser menor ou igual a data de hoje", Me.Text, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.None)
            ' The ControlCollection string indexer ignores case, so this finds the same EmitidoEm
            ' control.
            Controls("Emitidoem").Focus()
            Return False
        End If
        If Emitido > Previsao Then
            MessageBox.Show("Previsão deve ser maior igual Emissão.", Me.Text, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.None)
            Controls("PrevisaoEntrega").Focus()
            Return False
        End If
        ' Parsed as (Text = "") = False, which means the check runs only when DTPrimeira is
        ' filled.
        If Controls("DTPrimeira").Text = "" = False Then
            If Emitido > Controls("DTPrimeira").Text Then
                MessageBox.Show("Data Primeira deve ser maior igual Emissão.", Me.Text, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.None)
                Controls("DTPrimeira").Focus()
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns the text of an UPDATE PedidoCompra statement and fills Pars with the SET values and
    ''' WPars with the WHERE keys. The caller concatenates both lists on one command. Parameter
    ''' names come from control and column names, and the SQL column names come from AliasIns.
    ''' </summary>
    Private Function InitEdit(Pars As List(Of SqlParameter), WPars As List(Of SqlParameter)) As String
        Dim UpDate As String = "UPDate PedidoCompra Set "
        Dim Whe As String = " Where "
        Dim CampUp As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control)(), "insert", False, {"pv+", "u+"})
        DBSQL.Funcs.CtrlsParameters(CampUp, Pars, False)

        Dim CampWhe As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox)(), "insert", False, {"pv-"})
        DBSQL.Funcs.CtrlsParameters(CampWhe, WPars, False)
        For Each cm In CampWhe
            ' Each key ends with " And " so that the status condition appended next closes the
            ' clause.
            Whe += cm.Name + "=@" + cm.Name + " And "
        Next
        ' The status is formatted to three digits (5 becomes '005') and matched against the
        ' CreateInStatus list. An order in a listed status matches no row, so EditForm reports
        ' zero rows.
        Whe += "Not Format(ComprovanteStatus,'000') In(" & AGENFe.CreateInStatus() & ")"

        For Each cm In CampUp
            UpDate += (OForm.XETag.AliasIns(cm) + "=@" + cm.Name + ",")
        Next

        Dim DGItens As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "insert", {"pv."})

        For Each cl In DGItens
            Dim ColMg As String = OGrid.XECol.AliasIns(FGrade.Columns(cl.Name))
            ' Header-level grid values are read only from row 0.
            Pars.Add(New SqlParameter("@" + cl.Name, OGrid.XECol.CellValue(FGrade.Rows(0).Cells(cl.Name))))
            UpDate += (ColMg + "=@" + cl.Name + ",")
        Next
        ' Tabela Eventos
        For Each Campo In {"CDPerfil", "GeraFatura", "GeraEstoque", "NatOp"}
            ' Event fields come from the first row of dtEventos, which must hold at least one row.
            Pars.Add(New SqlParameter("@" + Campo, dtEventos.Rows(0)(Campo)))
            UpDate += Campo + "=@" + Campo + ","
        Next

        Dim EspecieMarcaVol = EspecieMarcas()
        With FGrade.Rows(0)
            Pars.Add(New SqlParameter("@Especie", EspecieMarcaVol.Item1))
            Pars.Add(New SqlParameter("@Marca", EspecieMarcaVol.Item2))
            ' The volume text is "1-" followed by row 0's Volume, for example Volume 3 gives
            ' "1-3".
            Pars.Add(New SqlParameter("@VolumeNr", $"1-{ .Cells("Volume").FormattedValue() }"))
            ' The final SET entry has no trailing comma, so the statement stays valid when Whe is
            ' appended.
            UpDate &= "Especie=@Especie,Marca=@Marca, VolumeNr =@VolumeNr"
        End With
        Return UpDate + Whe
    End Function
    Private Function EspecieMarcas() As (Especie As String, Marca As String)
        Dim ret As (Especie As String, Marca As String) = ("", "")
        Dim qry = New AGE.AGETables.PopTables
        ' Joins the item values of each column with "/", passing 50 for Especie and 60 for Marca
        ' to AgrupaColuna.
        ret.Especie = qry.AgrupaColuna(dtItens, "Especie", "/", 50)
        ret.Marca = qry.AgrupaColuna(dtItens, "Marca", "/", 60)
        Return ret
    End Function
    Private Function EditForm(ByVal Trans As SqlClient.SqlTransaction) As (Cell As Boolean, Msg As String)
        ' Serie is restored from the loaded order before InitEdit reads the controls.
        Me.Controls("Serie").Text = dtPedido.Rows(0)("Serie").ToString
        Dim ln As (Cell As Integer, Msg As String) = (0, "")
        Cursor.Current = Cursors.WaitCursor
        Dim UpPars As New List(Of SqlParameter)
        Dim WherePars As New List(Of SqlParameter)

        Dim SQLEditPV As String = InitEdit(UpPars, WherePars)
        Try
            Using cmd = New SqlCommand With {.CommandText = SQLEditPV, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                cmd.Parameters.AddRange(UpPars.Concat(WherePars).ToArray)
                ln.Cell = cmd.ExecuteNonQuery
                If ln.Cell = 0 Then
                    ln.Msg = "Não foi possível Editar Pedido."
                Else
                    ' After a header update, the item result replaces ln, so the edit succeeds
                    ' only if the items are written.
                    ln = UpInsItens(Trans)
                End If
            End Using
        Catch ex As Exception
            ln.Cell = 0
            ln.Msg = "Não foi possível Editar Pedido." & Chr(13) & ex.Message
        End Try
        Return (ln.Cell > 0, ln.Msg)
    End Function
    ''' <summary>
    ''' Builds one batch, "if Exists(...) Update ... else Insert ...", and runs it once per grid
    ''' item with a nonzero quantity, renumbering Item from 1. Stored items at or above the next
    ''' number are then deleted. For example, with 5 stored items and 3 nonzero rows, items 1 to 3
    ''' are upserted and items 4 and 5 are deleted.
    ''' </summary>
    Private Function UpInsItens(Trans As SqlTransaction) As (Qtde As Integer, Msg As String)
        Dim ln As (Qtde As Integer, Msg As String) = (0, "")
        Dim UpDate As String = "UPDate PedidoCItem Set "
        Dim Whe As String = " Where Serie=@Serie And PedidoNr=@PedidoNr And Item=@Item"
        Dim SQLexists As String = "if Exists(Select 1 From PedidoCItem " + Whe + ") "
        Dim Inserir As String = " else Insert Into PedidoCItem(Serie,PedidoNr,"
        Dim Values As String = ") Values(@Serie,@PedidoNr,"

        Dim CampWhe As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox)(), "insert", False, {"pv-"})
        Dim PVGlobal As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(CampWhe, PVGlobal, False)

        Dim DGItens As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "insert", {"pi."})

        For Each cm In CampWhe
            ' The update also rewrites the header key columns taken from the TextBoxes in CampWhe.
            UpDate += (OForm.XETag.AliasIns(cm) + "=@" + cm.Name + ",")
        Next
        For Each cl In DGItens
            Dim ColMg As String = OGrid.XECol.AliasIns(cl)
            UpDate += (ColMg + "=@" + cl.Name + ",")
            Inserir += (ColMg + ",")
            Values += ("@" + cl.Name + ",")
        Next
        UpDate = UpDate.TrimEnd(","c) + Whe
        ' Removes the trailing comma left by the column loop.
        Inserir = Inserir.Trim(","c)
        Values = Values.Trim(","c) + ")"

        Dim CountIn As Integer = 0
        Dim Item As Integer = 1
        Dim tp As String = ""
        ' nrow is incremented before use, so dtItens row k maps to grid row nRowItens + k, and the
        ' grid must list items in dtItens order.
        Dim nrow = nRowItens - 1
        Dim InsertedItem = FGrade.Columns(ColQtde).Name.ToString
        Dim Pars As New List(Of SqlParameter)
        Try
            Using cmd = New SqlCommand With {.CommandText = SQLexists + UpDate + Inserir + Values, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                For Each dri As DataRow In dtItens.Rows
                    nrow += 1
                    tp = "gravar"
                    ' Rows whose quantity is 0 are skipped and get no number, so the final delete
                    ' removes their stored copies.
                    If FGrade.Rows(nrow).Cells(InsertedItem).Value = 0 Then
                        Continue For
                    End If
                    ' The new number is written into the grid before parameters are read, so @Item
                    ' carries it.
                    FGrade.Rows(nrow).Cells("Item").Value = Item
                    For Each cl In DGItens
                        Pars.Add(New SqlParameter("@" + cl.Name, OGrid.XECol.DBCellValue(FGrade.Rows(nrow).Cells(cl.Name))))
                    Next
                    cmd.Parameters.AddRange(PVGlobal.Concat(Pars).ToArray)
                    ' Abs turns a -1 result into 1, so only a count of exactly 0 is treated as
                    ' failure.
                    ln.Qtde = Math.Abs(cmd.ExecuteNonQuery)
                    If ln.Qtde = 0 Then
                        ln.Msg = "Não foi possível gravar Produto: " & dri("Produto").ToString
                        Exit For
                    Else
                        ' The same command is reused for each row, so its parameters are cleared
                        ' before the next row adds its own.
                        cmd.Parameters.Clear()
                        Pars.Clear()
                        Item += 1
                    End If
                Next
                ' If every row was skipped, Qtde stays 0: no delete runs, and EditForm returns
                ' failure with an empty message.
                If ln.Qtde > 0 Then
                    tp = "excluir"
                    ' Item is an integer counter, so it is concatenated straight into the SQL
                    ' text.
                    Dim suddel = "Delete From PedidoCItem Where Serie=@Serie And PedidoNr=@PedidoNr And Item>=" & Item
                    Using cmdDel = New SqlCommand With {.CommandText = suddel, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                        cmdDel.Parameters.AddRange(PVGlobal.ToArray)
                        Dim ds_rows As Integer = cmdDel.ExecuteNonQuery()
                    End Using
                End If
            End Using
        Catch ex As Exception
            ln.Qtde = 0
            ' tp tells whether the exception came from writing an item or from deleting the
            ' leftovers.
            If tp = "gravar" Then
                ln.Msg = "Não foi possível gravar Produto: " & FGrade.Rows(nrow).Cells("Produto").FormattedValue & Chr(13) & ex.Message
            Else
                ln.Msg = "Não foi possível excluir Item(s)." & Chr(13) & ex.Message
            End If
        End Try
        Return ln
    End Function
    Private Function InitInsert(Pars As List(Of SqlParameter), Optional ByVal Table As String = "PedidoCompra") As String()
        Dim Insert As String = "Insert Into " + Table + "("
        Dim Values As String = ") Values("
        Dim CampInsert As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control)(), "insert", False, {"pv+", "pv-", "u-"})
        DBSQL.Funcs.CtrlsParameters(CampInsert, Pars, False)
        For Each cp In CampInsert
            Insert += (OForm.XETag.AliasIns(cp) + ",")
            Values += ("@" + cp.Name + ",")
        Next
        Dim DGItens As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "insert", {"pv."})

        For Each cl In DGItens
            Dim ColMg As String = OGrid.XECol.AliasIns(FGrade.Columns(cl.Name))
            Pars.Add(New SqlParameter("@" + cl.Name, OGrid.XECol.DBCellValue(FGrade.Rows(0).Cells(cl.Name))))
            Insert += (ColMg + ",")
            Values += ("@" + cl.Name + ",")
        Next
        ' Tabela Eventos
        For Each Campo In {"CDPerfil", "GeraFatura", "GeraEstoque", "DestNatOP", "NatOp"}
            Pars.Add(New SqlParameter("@" + Campo, dtEventos.Rows(0)(Campo)))
            Insert += Campo + ","
            Values += "@" + Campo + ","
        Next

        Dim EspecieMarcaVol = EspecieMarcas()
        Insert &= "Especie,Marca,VolumeNr"
        ' Only Values gets the closing parenthesis, because Insert is closed by the ")" that
        ' starts Values.
        Values &= "@Especie,@Marca,@VolumeNr)"
        With FGrade.Rows(0)
            Pars.Add(New SqlParameter("@Especie", EspecieMarcaVol.Item1))
            Pars.Add(New SqlParameter("@Marca", EspecieMarcaVol.Item2))
            Pars.Add(New SqlParameter("@VolumeNr", $"1-{ .Cells("Volume").FormattedValue() }"))
        End With
        Return {Insert, Values}
    End Function
    ''' <summary>
    ''' Sets Serie from its default value, takes the next order number from the counter and writes
    ''' it into PedidoNr so that InitInsert reads it as a parameter, then inserts the header and the
    ''' items.
    ''' </summary>
    Private Function InsertForm(ByVal Trans As SqlClient.SqlTransaction) As (Cell As Boolean, Msg As String)
        Dim ln As (Cell As Integer, Msg As String) = (0, "")
        Dim ParsCt As New List(Of SqlParameter)
        Me.Controls("Serie").Text = OForm.XETag.Attribute(Me.Controls("Serie"), "defaultvalue")
        ' The counter SQL fills ParsCt, and the new number is read back from @Contador after the
        ' command runs.
        Dim SQLCount As String = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"},
                                                                   New Object() {0, Controls("Serie").Text, "PedidoCompra", 1, 0}, ParsCt)
        Try
            Using cmd = New SqlCommand With {.CommandText = SQLCount, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                cmd.Parameters.AddRange(ParsCt.ToArray)
                cmd.ExecuteNonQuery()
                Me.Controls("PedidoNr").Text = cmd.Parameters("@Contador").Value.ToString
                If Me.Controls("PedidoNr").Text = "" Then
                    ln.Msg = "Falha na contagem de Pedido de Compra."
                End If
            End Using
        Catch ex As Exception
            ln.Msg = "Não foi possível Contar Pedido de Compra." & Chr(13) & ex.Message
        End Try
        ' A counter failure returns before any insert is tried.
        If ln.Msg <> "" Then
            Return ln
        End If
        Dim PVParam As New List(Of SqlParameter)
        Dim SQLPedido As String() = Me.InitInsert(PVParam, "PedidoCompra")
        Try
            Using cmd = New SqlCommand With {.CommandText = SQLPedido(0) + SQLPedido(1), .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                cmd.Parameters.AddRange(PVParam.ToArray)
                ln.Cell = cmd.ExecuteNonQuery
                If ln.Cell = 0 Then
                    ln.Msg = "Não foi possível Inserir Pedido."
                Else
                    ' The item result replaces ln, so the header insert counts as successful only
                    ' if the items are saved as well.
                    ln = InsItens(Trans, "PedidoCItem")
                    If ln.Cell > 0 Then ln.Msg = "Pedido gerado com o número: " & Me.Controls("PedidoNr").Text
                End If
            End Using
        Catch ex As Exception
            ln.Cell = 0
            ln.Msg = "Não foi possível Inserir Pedido." & Chr(13) & ex.Message
        End Try
        If ln.Cell = 0 Then
            ' Clearing PedidoNr on failure stops a retry from reusing a number whose transaction
            ' is rolled back.
            Me.Controls("PedidoNr").Text = ""
        End If
        Return (ln.Cell > 0, ln.Msg)
    End Function

End Class
