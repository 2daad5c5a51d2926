' Validates a purchase order's header controls and item grid, then writes the order inside one SQL
' transaction. UPDateForm is the entry point: it runs VDDataEntry, then picks InsertSaldo,
' InsertForm or EditForm, and EditForm chains InitEdit for the header and UpInsItens for the
' items. The dialogForms tuple switches between two modes. With a zero handle the form commits and
' may call back its owner by reflection; otherwise commit is left to the UpdateCompleted handler.
' dtItens and FGrade are read side by side, so their row order must stay aligned.
Imports ETL
Imports System.Data.SqlClient
Imports System.Reflection
Imports Newtonsoft.Json

Partial Public Class PedidoCompra
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A zero hnd means the form is standalone. A non-zero hnd makes VDGrid also check red Qtde and
    ''' PrecoVendido cells, and makes UPDateForm raise UpdateCompleted instead of committing.
    ''' ownerHnd and method name the form and method to call back after a standalone save.
    ''' </summary>
    Private dialogForms As (hnd As IntPtr, ownerHnd As String, method As String)
#Region "Validar"
    ''' <summary>
    ''' Grid row N is written to dtItens row N-1, so the grid carries one leading row before the
    ''' items. For example, a cell on grid row 3 updates dtItens row 2. A Nothing cell value is
    ''' stored as DBNull, rows past the table count are ignored, and the result is always True.
    ''' </summary>
    Private Function UPBuffer(sender As DataGridViewCell) As Boolean
        Dim RowIndex As Integer = sender.RowIndex
        If RowIndex <= dtItens.Rows.Count Then
            Dim CellValue = OGrid.XECol.CellValue(sender)
            If CellValue Is Nothing Then
                dtItens.Rows(RowIndex - 1).Item(sender.OwningColumn.Name) = DBNull.Value
            Else
                dtItens.Rows(RowIndex - 1).Item(sender.OwningColumn.Name) = CellValue
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' Only a TextBox as active control is validated. On success its error is cleared; on failure
    ''' its text is restored from the "tag" attribute. No active control or any other type returns
    ''' True.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim Resp As Boolean = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType() Is GetType(TextBox)
                Resp = OForm.Funcs.VDActiveControl(ActiveControl)
                If Resp Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return Resp
    End Function

    ''' <summary>
    ''' Select Case True stops at the first matching case, so each check runs only when all earlier
    ''' ones passed, and each check shows its own message. A lost connection returns at once, before
    ''' SetUSer and PreSerie run.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim Resp As Boolean = DBSQL.Funcs.CheckConnect
        If Not Resp Then Return Resp
        Resp = False
        SetUSer()
        PreSerie(Controls("Serie"))
        Resp = False
        Dim Notices As String = Noticia.GetError(Controls("PedidoNr"))
        Dim IsNotice As Boolean = Notices <> ""

        ' callleave on PedidoNr is emptied while validating, so focus changes caused by message
        ' boxes do not trigger ClearPedido. It is restored below on every path that gets past the
        ' connection check.
        OForm.XETag.SetAttribute(Controls("PedidoNr"), "callleave", "")

        Select Case True
            'Check Acesso
            Case clsAcesso.Gravar <> 1
                MessageBox.Show("Usuário sem permissão de gravação.", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' A failing active control blocks the save without a message here; VDActiveControl has
            ' already restored the control's text.
            Case Not VDActiveControl() 'Está dando erro em Form de ProdutosPVenda
            'pois não posiciona em codigo de Pvenda
            Case IsNotice
                MessageBox.Show(Notices, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
                ShowNoticia(Controls("PedidoNr"), Notices)
                Controls("PedidoNr").Focus()
            Case ExistNullValue()
            Case ExistNoticia(True)
            Case Not GetEventoPronto()
            Case Not VDGrid() 'False = Não Existe Grade Item a Inserir
                Controls("Operacao").Focus() 'não exibe o msg pois em ValidatingGrade já exibe
            Case Else
                Resp = True
        End Select
        OForm.XETag.SetAttribute(Controls("PedidoNr"), "callleave", "ClearPedido")
        Return Resp
    End Function
    ''' <summary>
    ''' Returns True and focuses the first empty TextBox that SelectCtrls picks by the "nullvalue"
    ''' attribute. Controls.OfType sees only direct children, so the nested dkEntrega/BEntrega panel
    ''' is searched separately, and only when the form level has no empty box.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim TextEmpty As TextBox = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox),
                                               "nullvalue", True, {"0"}).
                                               FirstOrDefault(Function(X) X.Text = "")
        Dim ExistEmpty As Boolean = TextEmpty IsNot Nothing
        If Not ExistEmpty Then
            TextEmpty = OForm.Controls.SelectCtrls(Controls("dkEntrega").
                                                   Controls("BEntrega").Controls.OfType(Of TextBox),
                                                   "nullvalue", True, {"0"}).
                                                   FirstOrDefault(Function(X) X.Text = "")
            ExistEmpty = TextEmpty IsNot Nothing
        End If
        If ExistEmpty Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(CType(TextEmpty, Control)),
                               MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(TextEmpty)
        End If
        Return ExistEmpty
    End Function
    ''' <summary>
    ''' The grid row at nRowItens must have a ProdutoNr. At least one dtItens row must carry the
    ''' header's OperacaoNr and UsoNr. Red cells in Codigo, and in dialog mode also in Qtde and then
    ''' PrecoVendido, stop the save; the first one found is shown with its tooltip and selected.
    ''' </summary>
    Private Function VDGrid() As Boolean
        Dim Resp As Boolean
        If FGrade.Rows(nRowItens).Cells("ProdutoNr").FormattedValue = "" Then
            MessageBox.Show("Nenhum produto informado", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If
        'Check if exist Null values in MeGrade
        Resp = False '
        ' CDec throws on empty or non-numeric text. The result is then stored as Integer, so for
        ' example "7" gives 7.
        Dim OperacaoNr As Integer = CDec(Controls("OperacaoNr").Text)
        Dim UsoNr As Integer = CDec(Controls("UsoNr").Text)
        ' And evaluates both comparisons, so OperacaoNr and UsoNr must both be present in each
        ' dtItens row.
        Dim nRegisters = dtItens.AsEnumerable.Count(Function(X) X.Item("OperacaoNr") = OperacaoNr And
                                                          X.Item("UsoNr") = UsoNr)
        With FGrade 'MeGrade 
            Select Case True
                Case nRegisters = 0
                    MessageBox.Show("Grade pendente de Operação/Uso do Pedido", Text,
                                MessageBoxButtons.OK, MessageBoxIcon.None)
                Case Else
                    Dim Cell As DataGridViewCell = DGCodes.DGFindColColor(FGrade, FGrade.Columns("Codigo").Index, Color.Red)

                    If Cell IsNot Nothing Then
                        MessageBox.Show(Cell.ToolTipText & vbCr & "Código. " & Cell.FormattedValue,
                                                Text, MessageBoxButtons.OK,
                                                MessageBoxIcon.None)
                        .CurrentCell = Cell
                    ElseIf dialogForms.hnd = IntPtr.Zero Then
                        Resp = True
                    Else
                        Cell = DGCodes.DGFindColColor(FGrade, FGrade.Columns("Qtde").Index, Color.Red)
                        If Cell IsNot Nothing Then
                            MessageBox.Show(Cell.ToolTipText & vbCr & "Código. " & FGrade.Rows(Cell.RowIndex).Cells("Codigo").FormattedValue,
                                            Text, MessageBoxButtons.OK,
                                            MessageBoxIcon.None)
                            .CurrentCell = Cell
                        Else
                            Cell = DGCodes.DGFindColColor(FGrade, FGrade.Columns("PrecoVendido").Index, Color.Red)
                            If Cell IsNot Nothing Then
                                MessageBox.Show(Cell.ToolTipText & vbCr & "Código. " & FGrade.Rows(Cell.RowIndex).Cells("Codigo").FormattedValue,
                                                Text, MessageBoxButtons.OK,
                                                MessageBoxIcon.None)
                                .CurrentCell = Cell
                            Else
                                Resp = True
                            End If
                        End If
                    End If
            End Select
        End With 'MeGrade 
        Return Resp
    End Function
#End Region
#Region "Update Form"
    ''' <summary>
    ''' LimpaaoGravar clears the input after a successful standalone save. The result is True only
    ''' when the SQL step, or the UpdateCompleted handler, reports success.
    ''' </summary>
    Private Function UPDateForm(Optional LimpaaoGravar As Boolean = False) As Boolean

        Dim Resp As Boolean = VDDataEntry()
        If Not Resp Then Return Resp

        Windows.Forms.Cursor.Current = Cursors.WaitCursor

        Dim SqlResp As (gResp As Boolean, Resp As String) = (False, "")
        ' The balance test reads grid row 0. Qtde 10 with QTPedido 10, or Qtde 0, sets bSaldo, and
        ' insert-balance mode then refuses to save. Qtde 4 with QTPedido 10 goes on to
        ' InsertSaldo.
        Dim bSaldo As Boolean = (CDec(FGrade.Rows(0).Cells("Qtde").FormattedValue) = 0) Or
                                (CDec(FGrade.Rows(0).Cells("Qtde").FormattedValue) = CDec(FGrade.Rows(0).Cells("QTPedido").FormattedValue))
        Select Case True
            Case (clsPerson.ModoInsert = 1) And bSaldo
                MessageBox.Show("Não existe Saldo a Gerar.", Text,
                                       MessageBoxButtons.OK, MessageBoxIcon.None)
                Return False
            Case Else
                '-------------------
                ' Begin Transaction
                '-------------------
                Using Trans = SQLConnect.BeginTransaction
                    ' ModoInsert = 1 takes priority over the other paths. After that, an empty
                    ' PedidoNr means a new order and anything else means an edit.
                    Select Case True
                        Case clsPerson.ModoInsert = 1
                            SqlResp = InsertSaldo(Trans)
                        Case Controls("PedidoNr").Text = "" 'Insert
                            SqlResp = InsertForm(Trans)
                        Case Else
                            SqlResp = EditForm(Trans)
                    End Select
                    Try
                        ' Standalone mode commits or rolls back here. In dialog mode the handler
                        ' gets the still-open transaction: Status > 0 counts as success, and a
                        ' non-empty Ret replaces the message. An uncommitted transaction is rolled
                        ' back when Using disposes it.
                        If dialogForms.hnd = IntPtr.Zero Then
                            If SqlResp.gResp Then
                                Trans.Commit()
                            Else
                                Trans.Rollback()
                            End If
                        Else
                            Dim clsUPDate As (Status As Integer, ChaveOper As String, Ret As String) = (0, "", "")
                            RaiseEvent UpdateCompleted(Handle, Trans, clsUPDate)
                            SqlResp.gResp = clsUPDate.Status > 0
                            If clsUPDate.Ret <> "" Then
                                SqlResp.Resp = clsUPDate.Ret
                            End If
                        End If
                    Catch ex As Exception
                        ' Commit, rollback or handler failures become a generic message plus a log
                        ' entry. The transaction is then disposed without a commit.
                        SqlResp.gResp = False
                        SqlResp.Resp = "Erro de Conexão Banco de Dados."
                        DGCodes.AGESaveLog($"{Name} - UPDateForm", SqlResp.Resp, ex.Message)

                    End Try
                End Using 'End Transaction
        End Select
        Cursor.Current = Cursors.Default
        If SqlResp.Resp <> "" Then
            MessageBox.Show(SqlResp.Resp, Text,
                                   MessageBoxButtons.OK, MessageBoxIcon.None)
        End If

        ' Clearing and the owner callback run only in standalone mode and only after a successful
        ' save.
        If dialogForms.hnd = IntPtr.Zero Then
            If Not SqlResp.gResp Then
                Return False 'Erro Não executou Comando Sql
            End If
            If LimpaaoGravar Then
                ' The argument is True on this path, because it sits inside the zero-handle
                ' branch.
                CancelInput(dialogForms.hnd = IntPtr.Zero)
            End If
            If dialogForms.method <> "" Then 'Retorno do Pedido para Form
                '-------------------------------
                ' Chamada do Form Sender com
                ' Call back
                '-------------------------------
                Try
                    ' The owner form is found from the handle stored as text. Its method is looked
                    ' up by name, non-public, instance and case-insensitive, and invoked with this
                    ' form's Handle. Failures are ignored, and the fields are cleared afterwards
                    ' so the callback fires once.
                    Dim Callform As Form = Control.FromHandle(Convert.ToInt32(dialogForms.ownerHnd))
                    Dim getMethod As MethodInfo = Callform.GetType().GetMethod(dialogForms.method,
                                      BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase Or BindingFlags.InvokeMethod)

                    '-------------------------------------
                    ' Set form do sql para Form inserção
                    '-------------------------------------
                    getMethod?.Invoke(Callform, {Handle})

                Catch ex As Exception

                End Try
                dialogForms.method = ""
                dialogForms.ownerHnd = ""
            End If
        End If

        Return SqlResp.gResp
    End Function
#End Region
#Region "Rules"
    ''' <summary>
    ''' Date rules are checked in order, and the first failure shows a message and focuses its
    ''' control. Emissao is compared with today's date, which converts back to midnight, so an issue
    ''' dated today passes. DTPrimeira is checked only when it is filled in. Text that is not a
    ''' valid date throws on conversion.
    ''' </summary>
    Private Function VDRegras() As Boolean
        Dim Resp As Boolean = False
        Dim xmlTag As XElement = XElement.Parse(Controls("EmitidoEm").Tag)
        Dim Emissao As Date = Controls("EmitidoEm").Text
        Dim Previsao As Date = Controls("PrevisaoEntrega").Text
        Select Case True
            Case Emissao > Now.ToShortDateString
                MessageBox.Show("Emissão deve ser menor ou igual a data de hoje", Text,
                                   MessageBoxButtons.OK, MessageBoxIcon.None)
                Controls("Emitidoem").Focus()

            Case Emissao > Previsao
                MessageBox.Show("Previsão deve ser maior igual Emissão.", Text,
                                   MessageBoxButtons.OK, MessageBoxIcon.None)
                Controls("PrevisaoEntrega").Focus()
            Case Controls("DTPrimeira").Text <> ""
                If Emissao > CDate(Controls("DTPrimeira").Text) Then
                    MessageBox.Show("Data Primeira deve ser maior igual Emissão.", Text,
           MessageBoxButtons.OK, MessageBoxIcon.None)
                    Controls("DTPrimeira").Focus()
                Else
                    Resp = True
                End If
            Case Else
                Resp = True
        End Select

        Return Resp
    End Function
#End Region
#Region "Sql Edit Insert"
    ''' <summary>
    ''' Builds the UPDATE for PedidoCompra. SET values come from controls whose "insert" attribute
    ''' selects "pv+" or "u+"; the SET column uses AliasIns, while the parameter keeps the control
    ''' name. TextBoxes marked "pv-" fill WPars and become the key equalities in the WHERE clause.
    ''' </summary>
    Private Function InitEdit(Pars As List(Of SqlParameter), WPars As List(Of SqlParameter)) As String
        Dim sSql As String = "UPDate PedidoCompra Set "
        Dim Where As String = " Where "

        ' Set campos Edit do Cliente
        Dim ctrlInsert = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False,
                                                        {"pv+", "u+"})
        DBSQL.Funcs.CtrlsParameters(ctrlInsert, Pars, False)
        Dim whereInsert = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox), "insert", False,
                                                        {"pv-"})
        DBSQL.Funcs.CtrlsParameters(whereInsert, WPars, False)
        For Each Ctrl As Control In whereInsert
            Where &= Ctrl.Name & "=@" & Ctrl.Name & " And "
        Next
        Where &= "Not Format(ComprovanteStatus,'000') In(" & AGENFe.CreateInStatus() & ")"

        For Each Ctrl In ctrlInsert
            sSql &= OForm.XETag.AliasIns(Ctrl) & "=@" & Ctrl.Name & ","
        Next

        ' Grid header columns marked "pv." take their values from row 0, the row that sits above
        ' the items.
        Dim Cols As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "insert",
                                                         {"pv."})
        For Each Col In Cols
            Dim nameCol = OGrid.XECol.AliasIns(FGrade.Columns(Col.Name))
            Pars.Add(New SqlParameter("@" & Col.Name, OGrid.XECol.CellValue(FGrade.Rows(0).Cells(Col.Name)))) '05/04/2023
            sSql &= nameCol & "=@" & Col.Name & ","
        Next

        ' These fields are copied from the first dtEventos row, so that table must hold at least
        ' one row.
        Dim sValues() = {"CDPerfil",
                         "GeraFatura",
                         "GeraEstoque", "NatOp"}
        For Each Value As String In sValues
            Pars.Add(New SqlParameter("@" & Value, dtEventos.Rows(0).Item(Value)))
            sSql &= Value & "=@" & Value & ","
        Next

        Dim tplMarcas = EspecieMarcas()
        Dim dg As DataGridViewRow = FGrade.Rows(0)

        Pars.Add(New SqlParameter("@EspecieAgrupada", If(tplMarcas.Especie, "")))
        Pars.Add(New SqlParameter("@MarcaAgrupada", If(tplMarcas.Marca, "")))
        ' Volume 3 in row 0 gives the text "1-3". Each SET piece added earlier ends with a comma,
        ' and this last fixed piece has none, so the list closes correctly before the WHERE
        ' clause.
        Pars.Add(New SqlParameter("@VolumeFaixa", "1-" & dg.Cells("Volume").FormattedValue))
        sSql &= "Especie=@EspecieAgrupada,Marca=@MarcaAgrupada, VolumeNr =@VolumeFaixa"
        dg = Nothing

        Return sSql & Where
    End Function
    '04/11/2021
    Private Function EspecieMarcas() As (Especie As String, Marca As String)
        ' Builds the Especie and Marca strings from the dtItens columns through AgrupaColuna,
        ' passing "/" and 50 or 60 as arguments.
        Dim dtResult As (Especie As String, Marca As String) = ("", "")
        Dim agePop As New AGETables.PopTables
        dtResult.Especie = agePop.AgrupaColuna(dtItens, "Especie", "/", 50)
        dtResult.Marca = agePop.AgrupaColuna(dtItens, "Marca", "/", 60)
        Return dtResult
    End Function


    ''' <summary>
    ''' Serie is reloaded from dtPedido first, because InitEdit reads the parameters from the
    ''' controls. The header update runs first; if it affects 0 rows the items are left untouched.
    ''' Exceptions become a message only, and the caller decides whether to commit or roll back.
    ''' </summary>
    Private Function EditForm(Trans As SqlTransaction) As (gResp As Boolean, Resp As String)
        'Serie não pode ser zero ver InitSerie Insert Mode
        Controls("Serie").Text = dtPedido.Rows(0).Item("Serie").ToString
        Dim dbResp As (Ret As Integer, Msg As String) = (0, "")
        Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Dim Pars As New List(Of SqlParameter),
            WPars As New List(Of SqlParameter)
        Dim sSql As String = InitEdit(Pars, WPars)
        Try
            Using sqlCommand = New SqlCommand With {.CommandText = sSql,
                                                         .Connection = SQLConnect,
                                                         .Transaction = Trans}
                sqlCommand.Parameters.AddRange(Pars.Concat(WPars).ToArray())
                dbResp.Ret = sqlCommand.ExecuteNonQuery()
                If dbResp.Ret = 0 Then
                    dbResp.Msg = "Não foi possível Editar Pedido."
                Else
                    dbResp = UpInsItens(Trans)
                End If
            End Using
        Catch ex As Exception
            dbResp.Ret = 0
            dbResp.Msg = "Não foi possível Editar Pedido." & vbCr & ex.Message
        End Try
        Return (dbResp.Ret > 0, dbResp.Msg)
    End Function

    Private Function UpInsItens(Trans As SqlTransaction) As (Ret As Integer, Msg As String)
        Dim dbResp As (Ret As Integer, Msg As String) = (0, "")
        Dim sSql As String = "UPDate PedidoCItem Set "
        Dim Where As String = " Where Serie=@Serie And PedidoNr=@PedidoNr And Item=@Item"
        Dim InsertSql As String = "if Exists(Select 1 From PedidoCItem " & Where & ") "
        Dim inCols As String = " else Insert Into PedidoCItem(Serie,PedidoNr,"
        Dim invalues As String = ") Values(@Serie,@PedidoNr,"

        Dim WPars As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox), "insert", False,
                                                                 {"pv-"})
        Dim Pars As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(WPars, Pars, False)

        Dim cols As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "insert",
                                                                          {"pi."})

        For Each Ctrl In WPars
            sSql &= OForm.XETag.AliasIns(Ctrl) & "=@" & Ctrl.Name & ","
        Next
        For Each col In cols
            Dim nameCol = OGrid.XECol.AliasIns(col)
            sSql &= nameCol & "=@" & col.Name & ","
            inCols &= nameCol & ","
            invalues &= "@" & col.Name & ","
        Next
        ' Trailing commas are trimmed from the SET list, the insert column list and the values
        ' list before they are joined.
        sSql = sSql.TrimEnd(","c) & Where
        inCols = inCols.Trim(","c)
        invalues = invalues.Trim(","c) & ")"

        Dim ItemNr = 0
        Dim itmItem As Integer = 1
        Dim dbField As String = ""


        ' nRowPC is incremented before each use, so dtItens row k maps to grid row nRowItens + k.
        ' That ties the item loop to the same grid offset used by VDGrid.
        Dim nRowPC As Integer = nRowItens - 1
        Dim ItemColName As String = FGrade.Columns(ColQtde).Name.ToString

        Dim Parameters As New List(Of SqlParameter)
        Try
            Using sqlCommand = New SqlCommand With {.CommandText = InsertSql & sSql & inCols & invalues,
                                                    .Connection = SQLConnect,
                                                    .Transaction = Trans}
                For Each rowItens As DataRow In dtItens.Rows
                    nRowPC = nRowPC + 1
                    dbField = "gravar"
                    'Só grava qtde válida

                    If FGrade.Rows(nRowPC).Cells(ItemColName).Value = 0 Then Continue For
                    FGrade.Rows(nRowPC).Cells("Item").Value = itmItem
                    For Each dcol As DataGridViewColumn In cols
                        Parameters.Add(New SqlParameter("@" & dcol.Name, OGrid.XECol.DBCellValue(FGrade.Rows(nRowPC).Cells(dcol.Name))))
                    Next
                    sqlCommand.Parameters.AddRange(Pars.Concat(Parameters).ToArray)
                    ' Math.Abs counts a -1 result as success; only 0 stops the loop with that
                    ' product's message.
                    dbResp.Ret = Math.Abs(sqlCommand.ExecuteNonQuery())
                    If dbResp.Ret = 0 Then
                        dbResp.Msg = "Não foi possível gravar Produto: " & rowItens("Produto").ToString
                        Exit For
                    Else
                        ' Parameters are cleared after each row, so the next row binds fresh
                        ' values to the same command text.
                        sqlCommand.Parameters.Clear()
                        Parameters.Clear()
                    End If
                    itmItem += 1
                Next

                ' The delete runs only if every row saved. It removes items numbered from itmItem
                ' up, which were left by an earlier save that had more rows; in the example above,
                ' Item 3 and beyond. The number is an integer joined into the SQL text.
                If dbResp.Ret > 0 Then 'Excluiara as "linhas Zeradas" (Linhas Não Gravadas devido)
                    dbField = "excluir"
                    Dim DelItems As String = "Delete From PedidoCItem Where Serie=@Serie And PedidoNr=@PedidoNr And Item>=" & itmItem
                    Using Cmd = New SqlCommand With {.CommandText = DelItems,
                                                    .Connection = SQLConnect,
                                                    .Transaction = Trans}
                        Cmd.Parameters.AddRange(Pars.ToArray)
                        ' The deleted count is not checked, since zero leftover rows is normal.
                        Dim fDel As Integer = Cmd.ExecuteNonQuery
                    End Using
                End If
            End Using
        Catch ex As Exception
            ' dbField shows which phase failed. A save error names the product on the grid row
            ' that was being written.
            dbResp.Ret = 0
            If dbField = "gravar" Then
                dbResp.Msg = "Não foi possível gravar Produto: " & FGrade.Rows(nRowPC).Cells("Produto").FormattedValue & vbCr & ex.Message
            Else
                dbResp.Msg = "Não foi possível excluir Item(s)." & vbCr & ex.Message
            End If
        End Try
        Return dbResp
    End Function

#End Region
End Class
