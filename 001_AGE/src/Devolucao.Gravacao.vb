' Saves a return order (Devolucao) and its item lines to the database: the EditForm path updates
' an existing PedidoVenda row and the InsertForm path inserts a new one. Each path builds
' parameterised SQL from tagged form controls, the first grid row and fixed event fields, then
' runs the header statement, the item statements and InsDocRef inside one SqlTransaction. The
' helpers return a tuple (affected rows, user message, exception text), and a first value of 0
' means failure. The callers turn that failure into a rollback, so either the header and all items
' are saved or none of them are.
Imports System.Data.SqlClient
Imports ETL.[Global]
Imports FragsCheck
Imports FragsComps
Imports MeGrid

Partial Public Class Devolucao
    Inherits System.Windows.Forms.Form

#Region "Declarações"

#End Region

#Region "Edição"

    ''' <summary>
    ''' Builds the header UPDATE and fills two lists: Pars gets the SET values and WPars gets the
    ''' WHERE key values, which EditForm concatenates later. The SET list needs no comma trim
    ''' because the fixed VolumeNr term always closes it. Header grid values come only from
    ''' FGrade.Rows(0), and event values come from dtEventos.Rows(0), so both sources need at least
    ''' one row.
    ''' </summary>
    Private Function InitEdit(Pars As List(Of SqlParameter), WPars As List(Of SqlParameter)) As String
        Dim SqlUpd As String = "UPDate PedidoVenda Set "
        Dim SqlWhere As String = " Where "
        Dim Ctrls As IEnumerable(Of Control)
        Dim WCtrls As IEnumerable(Of Control)
        Dim Chave As String


        Ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, ".p+", "u+")
        DBSQL.Funcs.CtrlsParameters(Ctrls, Pars, False)
        WCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "insert", False, ".p-", ":p-")
        DBSQL.Funcs.CtrlsParameters(WCtrls, WPars, False)
        ' Each key control adds one equality term. With keys Serie and PedidoNr this gives " Where
        ' Serie=@Serie And PedidoNr=@PedidoNr And ", and the next line strips the trailing " And
        ' ". At least one key control is expected.
        For Each c As Control In WCtrls
            SqlWhere &= c.Name & "=" & "@" & c.Name
            SqlWhere &= " And "
        Next
        SqlWhere = SqlWhere.Substring(0, SqlWhere.Length - " And ".Length)

        For Each c As Control In Ctrls
            SqlUpd &= OForm.XETag.AliasIns(c) & "=" & "@" & c.Name & ","
        Next

        '#Grade
        For Each col As DataGridViewColumn In OGrid.Funcs.SelectCols(FGrade,
                                                           "insert", "pv.")
            Chave = OGrid.XECol.AliasIns(FGrade.Columns(col.Name))
            Pars.Add(New SqlParameter("@" & col.Name,
                            OGrid.XECol.CellValue(FGrade.Rows(0).Cells(col.Name))))
            SqlUpd &= Chave & "=" & "@" & col.Name & ","
        Next
        '#Eventos
        For Each nome In {"CDPerfil", "GeraFatura", "GeraEstoque", "GeraComissao", "GeraFrete", "DestNatOP", "NatOp"}
            Pars.Add(New SqlParameter("@" & nome, dtEventos.Rows(0)(nome)))
            SqlUpd &= nome & "=" & "@" & nome & ","
        Next
        Dim Tabs As AGETables.PopTables = New AGETables.PopTables()
        Dim Espc As String = Tabs.AgrupaColuna(dtItens, "Especie", "/", 50)
        Dim Marca As String = Tabs.AgrupaColuna(dtItens, "Marca", "/", 60)
        Pars.Add(New SqlParameter("@EspecieAgr", Espc))
        SqlUpd &= "Especie=@EspecieAgr,"
        Pars.Add(New SqlParameter("@MarcaAgr", Marca))
        SqlUpd &= "Marca=@MarcaAgr,"
        ' Volume is written as a literal number rather than a parameter, and it is formatted by
        ' Aplicacao.DBNumber from the quantity of the first grid row.
        SqlUpd &= "Volume=" & Aplicacao.DBNumber(FGrade.Rows(0).Cells(ColQtde).FormattedValue) & ","
        ' VolumeNr is a quoted literal made of "1-" followed by the quantity rounded to zero
        ' decimals, so a quantity of 12 gives '1-12'.
        SqlUpd &= "VolumeNr='1-" & FormatNumber(FGrade.Rows(0).Cells(ColQtde).FormattedValue, 0) & "'"

        Return SqlUpd & SqlWhere

    End Function

    ''' <summary>
    ''' Runs the order update, then UpInsItens, then InsDocRef on one transaction, and commits only
    ''' if all three report rows affected. A DataException keeps its own message for the user. Any
    ''' other exception gets a generic message, and its text goes into the third element.
    ''' </summary>
    Private Function EditForm() As (sucesso As Boolean, errMess As String, errExc As String)
        Dim rst As (Integer, String, String)
        Dim sqlCmd As String

        ' The Serie control is reloaded from dtPedido before InitEdit reads the controls, so the
        ' stored series is the one used in the key parameters.
        Me.Controls("Serie").Text = dtPedido.Rows(0).Item("Serie").ToString

        rst = (0, "", "")
        Dim Pars As List(Of SqlParameter) = New List(Of SqlParameter)
        Dim WPars As List(Of SqlParameter) = New List(Of SqlParameter)
        sqlCmd = InitEdit(Pars, WPars)

        Using Trans = SQLConnect.BeginTransaction
            Try
                Using sqlComm As New SqlCommand() With {
                                    .CommandText = sqlCmd,
                                    .Connection = SQLConnect,
                                    .Transaction = Trans
                                }
                    sqlComm.Parameters.AddRange(Pars.Concat(WPars).ToArray)
                    ' If no row matches the key, zero rows are affected, and this is treated as a
                    ' failed edit.
                    rst.Item1 = sqlComm.ExecuteNonQuery()
                    If rst.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível Editar Pedido.")

                    ' rst is overwritten here, so the returned message comes from the last step
                    ' that ran.
                    rst = UpInsItens(Trans)
                    If rst.Item1 = 0 Then Throw New AGEClass.DataException(rst.Item2)

                    rst = InsDocRef(Trans)
                    If rst.Item1 = 0 Then Throw New AGEClass.DataException(rst.Item2)
                End Using
                Trans.Commit()
            Catch ex As AGEClass.DataException
                Trans.Rollback()
                rst.Item1 = 0
                rst.Item2 = ex.Message
            Catch ex As Exception
                Trans.Rollback()
                rst.Item1 = 0
                rst.Item2 = "Não foi possível Editar Pedido."
                rst.Item3 = ex.Message
            End Try
        End Using
        Return (rst.Item1 > 0, rst.Item2, rst.Item3)
    End Function

    ''' <summary>
    ''' Saves each grid item with one batched statement: "if Exists(...) UPDATE ... else INSERT
    ''' ...". Existing items are updated by Serie, PedidoNr and Item, and missing items are
    ''' inserted. It then deletes stored items whose number is past the last one written, so lines
    ''' removed from the grid also leave the database.
    ''' </summary>
    Private Function UpInsItens(Trans As SqlTransaction) As (Integer, String, String)
        Dim rst As (Integer, String, String) = (0, "", "")
        Dim SqlUp = "UPDate PedidoVItem Set "
        Dim SqlWhere = " Where Serie=@Serie And PedidoNr=@PedidoNr And Item=@Item"
        Dim SqlInsExists = "if Exists(Select 1 From PedidoVItem " & SqlWhere & ") "
        Dim SqlInsert = " else Insert Into PedidoVItem(Serie,PedidoNr,"
        Dim SqlValues = ") Values(@Serie,@PedidoNr,"
        Dim Ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox),
                                               "insert", False, ".p-", ":p-")
        Dim Pars As List(Of SqlParameter) = New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Ctrls, Pars, False)

        Dim cols = OGrid.Funcs.SelectCols(FGrade, "insert", "pi.")

        For Each c As Control In Ctrls
            SqlUp &= OForm.XETag.AliasIns(c) & "=" & "@" & c.Name & ","
        Next
        Dim colName As String
        For Each i As Integer In colsUp
            colName = OGrid.XECol.AliasIns(FGrade.Columns(i))
            SqlUp &= String.Format("{0}=@{1},", colName, FGrade.Columns(i).Name)
            SqlInsert &= String.Format("{0},", colName)
            SqlValues &= String.Format("@{0},", FGrade.Columns(i).Name)
        Next
        ' The UPDATE part ends with the same WHERE clause used by the Exists test, and the INSERT
        ' column and value lists lose their trailing commas.
        SqlUp = SqlUp.TrimEnd(","c) & SqlWhere
        SqlInsert = SqlInsert.Trim(","c)
        SqlValues = SqlValues.Trim(","c) & ")"
        Dim Item As Integer = 1
        ' Row starts one before nRowItens and is incremented before use. The first dtItens row
        ' therefore maps to grid row nRowItens, and each later DataRow maps to the next grid row.
        Dim Row As Integer = nRowItens - 1
        Dim ColQtdName As String = FGrade.Columns(ColQtde).Name.ToString
        Try
            Using sqlComm As New SqlCommand() With {
                                .CommandText = SqlInsExists & SqlUp &
                                               SqlInsert & SqlValues,
                                .Connection = SQLConnect,
                                .Transaction = Trans
                }
                For Each rp As DataRow In dtItens.Rows
                    Row += 1
                    ' Lines with zero quantity are skipped and do not use up an item number. For
                    ' quantities 5, 0 and 3, the items saved are numbered 1 and 2.
                    If FGrade.Rows(Row).Cells(ColQtdName).Value = 0 Then
                        Continue For
                    End If
                    ' Items are renumbered in the grid before the cell values are read. If the
                    ' Item column is among colsUp, the new number is the one that gets written.
                    FGrade.Rows(Row).Cells("Item").Value = Item
                    Dim pars2 As List(Of SqlParameter) = New List(Of SqlParameter)
                    For Each i As Integer In colsUp
                        pars2.Add(New SqlParameter(String.Format("@{0}", FGrade.Columns(i).Name),
                                                   OGrid.XECol.CellValue(FGrade.Rows(Row).Cells(i))))
                    Next
                    ' The same command is reused for every row, so the key parameters are added
                    ' again each time. Clearing the collection after each execute lets those
                    ' SqlParameter objects be attached once more.
                    sqlComm.Parameters.AddRange(Pars.Concat(pars2).ToArray)
                    rst.Item1 = sqlComm.ExecuteNonQuery()
                    If rst.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível gravar Produto: " &
                                                       FGrade.Rows(Row).Cells("Produto").FormattedValue)
                    sqlComm.Parameters.Clear()
                    pars2.Clear()
                    Item += 1
                Next
            End Using
        Catch ex As AGEClass.DataException
            rst.Item1 = 0
            rst.Item2 = IIf(rst.Item2 = "", ex.Message, String.Format("{0}{1}{2}",
                                                                      rst.Item2, vbCr, ex.Message))
        Catch ex As Exception
            rst.Item1 = 0
            rst.Item2 = "Não foi possível gravar Produto: " & FGrade.Rows(Row).Cells("Produto").FormattedValue
            rst.Item3 = ex.Message
        End Try
        ' If every quantity is zero, no statement runs and Item1 stays 0, so the delete is skipped
        ' and the caller treats the save as failed.
        If rst.Item1 > 0 Then
            ' Item is one past the last number written. In the 5, 0, 3 example it is 3, so any
            ' stored items numbered 3 or higher are removed.
            Dim SqlDel = "Delete From PedidoVItem Where Serie=@Serie And PedidoNr=@PedidoNr And Item>=" & Item
            Dim i As Integer
            Try
                Using sqlComm As New SqlCommand() With {
                                   .CommandText = SqlDel,
                                   .Connection = SQLConnect,
                                   .Transaction = Trans
                   }
                    sqlComm.Parameters.AddRange(Pars.ToArray)
                    i = sqlComm.ExecuteNonQuery()

                End Using
            Catch ex As Exception
                ' A delete failure fails the whole save, but only a message naming the item number
                ' is kept, not the exception text.
                rst.Item1 = 0
                rst.Item2 = String.Format("Não foi possível exclir Item {0}",
                                          Item)
            End Try

        End If
        Return rst
    End Function
#End Region

#Region "Inserção"
    ''' <summary>
    ''' Builds an INSERT for Table (PedidoVenda by default) as two pieces, the column list and the
    ''' VALUES list, which the caller joins. PedidoNr is the first column, but its parameter is not
    ''' added here. InsertForm adds it after the counter assigns a number. As with InitEdit, the
    ''' first grid row and the first dtEventos row supply the header values.
    ''' </summary>
    Private Function InitInsert(Pars As List(Of SqlParameter), Optional Table As String = "PedidoVenda") As String()
        Dim SqlIns As String = "Insert Into " & Table & "(PedidoNr,"
        Dim Values As String = ") Values(@PedidoNr,"
        Dim Ctrls As IEnumerable(Of Control)
        Dim Chave As String

        Ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, ".p+", ".p-", "u-")
        DBSQL.Funcs.CtrlsParameters(Ctrls, Pars, False)

        For Each c As Control In Ctrls
            SqlIns &= OForm.XETag.AliasIns(c) & ","
            Values &= "@" & c.Name & ","
        Next

        '#Grade
        For Each col As DataGridViewColumn In OGrid.Funcs.SelectCols(FGrade,
                                                           "insert", "pv.")
            Chave = OGrid.XECol.AliasIns(FGrade.Columns(col.Name))
            Pars.Add(New SqlParameter("@" & col.Name,
                            OGrid.XECol.CellValue(FGrade.Rows(0).Cells(col.Name))))
            SqlIns &= Chave & ","
            Values &= "@" & col.Name & ","
        Next
        '#Eventos
        For Each nome In {"CDPerfil", "GeraFatura", "GeraEstoque", "GeraComissao", "GeraFrete", "DestNatOP", "NatOp"}
            Pars.Add(New SqlParameter("@" & nome, dtEventos.Rows(0)(nome)))
            SqlIns &= nome & ","
            Values &= "@" & nome & ","
        Next
        Dim Tabs As AGETables.PopTables = New AGETables.PopTables()
        Dim Espc As String = Tabs.AgrupaColuna(dtItens, "Especie", "/", 50)
        Dim Marca As String = Tabs.AgrupaColuna(dtItens, "Marca", "/", 60)
        SqlIns &= "Especie,"
        Pars.Add(New SqlParameter("@EspecieAgr", Espc))
        Values &= "@EspecieAgr,"
        SqlIns &= "Marca,"
        Pars.Add(New SqlParameter("@MarcaAgr", Marca))
        Values &= "@MarcaAgr,"
        SqlIns &= "Volume,"
        ' Volume and VolumeNr are written as literals, in the same way as in InitEdit: a quantity
        ' of 12 gives Volume 12 and VolumeNr '1-12'.
        Values &= Aplicacao.DBNumber(FGrade.Rows(0).Cells(ColQtde).FormattedValue) & ","
        SqlIns &= "VolumeNr,"
        Values &= "'1-" & FormatNumber(FGrade.Rows(0).Cells(ColQtde).FormattedValue, 0) & "',"
        ' Only the column list is trimmed here, because its closing parenthesis is the start of
        ' the Values string. The Values list drops its trailing comma and is then closed.
        SqlIns = SqlIns.TrimEnd(","c)
        Values = Values.Trim(","c) & ")"
        Return {SqlIns, Values}

    End Function

    ''' <summary>
    ''' Reserves a new order number through a counter statement, then inserts the header, the items
    ''' and the document reference inside the same transaction. On success the message names the
    ''' series and the new number. On failure the PedidoNr control is cleared, so the form does not
    ''' show a number whose insert was rolled back.
    ''' </summary>
    Private Function InsertForm() As (sucesso As Boolean, errMess As String, errExc As String)
        Dim pars As List(Of SqlParameter) = New List(Of SqlParameter)
        Dim parsIn As List(Of SqlParameter) = New List(Of SqlParameter)
        Dim rst As (Integer, String, String)
        rst = (0, "", "")

        Dim sqlCmd = InitInsert(pars)
        ' The counter statement and its parameters come from DBSQL.Funcs.CreateParamContadores.
        ' The new number is then read from the @Contador parameter after execution.
        Dim sqlCNr = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"},
                                                       New Object() {0, Me.Controls("Serie").Text, "PedidoVenda", 1, 0},
                                                       parsIn)
        Using Trans = SQLConnect.BeginTransaction
            Try
                Using sqlComm As New SqlCommand() With {
                       .CommandText = sqlCNr,
                       .Connection = SQLConnect,
                       .Transaction = Trans
                    }
                    sqlComm.Parameters.AddRange(parsIn.ToArray)
                    sqlComm.ExecuteNonQuery()
                    Me.Controls("PedidoNr").Text = sqlComm.Parameters("@Contador").Value.ToString
                    ' An empty counter result stops the insert before any row is written.
                    If Me.Controls("PedidoNr").Text = "" Then
                        Throw New AGEClass.DataException("Falha na contagem de Pedido de Devolução")
                    End If
                    ' The number is converted with CDec, so a non-numeric counter value would
                    ' raise an exception here and take the generic-error path.
                    pars.Add(New SqlParameter("@PedidoNr",
                                              CDec(Me.Controls("PedidoNr").Text)))
                End Using
                Using sqlComm As New SqlCommand() With {
                                   .CommandText = sqlCmd(0) & sqlCmd(1),
                                   .Connection = SQLConnect,
                                   .Transaction = Trans
                   }
                    sqlComm.Parameters.AddRange(pars.ToArray)
                    rst.Item1 = sqlComm.ExecuteNonQuery()
                    If rst.Item1 = 0 Then
                        Throw New AGEClass.DataException("Não foi possível inserir Pedido de Devolução.")
                    End If
                    rst = InsItens(Trans)
                    If rst.Item1 = 0 Then Throw New AGEClass.DataException(rst.Item2)


                    rst = InsDocRef(Trans)
                    If rst.Item1 = 0 Then Throw New AGEClass.DataException(rst.Item2)
                    rst.Item2 = String.Format("Pedido inserido: Série {0} Número {1}",
                                              Me.Controls("Serie").Text,
                                              Me.Controls("PedidoNr").Text)
                End Using
                Trans.Commit()
            Catch ex As AGEClass.DataException
                Trans.Rollback()
                rst.Item1 = 0
                rst.Item2 = ex.Message
                Me.Controls("PedidoNr").Text = ""
            Catch ex As Exception
                Trans.Rollback()
                rst.Item1 = 0
                rst.Item2 = "Não foi possível inserir Pedido de Devolução"
                ' For unexpected errors, the form name and the method name are put before the
                ' exception text to help locate the failure.
                rst.Item3 = String.Format("{0}-InsertForm{1}{2}", Me.Name, vbCr, ex.Message)
                Me.Controls("PedidoNr").Text = ""
            End Try
        End Using
        Return (rst.Item1 > 0, rst.Item2, rst.Item3)
    End Function

    ''' <summary>
    ''' Inserts one row into Table for each grid line with a non-zero quantity, numbering the rows
    ''' from 1 in grid order. Nothing is deleted here, because the order was just created. Cell
    ''' values are read with DBCellValue, while UpInsItens uses CellValue.
    ''' </summary>
    Private Function InsItens(Trans As SqlTransaction, Optional Table As String = "PedidoVItem") As (Integer, String, String)
        Dim rst As (Integer, String, String) = (0, "", "")
        Dim SqlIns = "Insert Into " & Table & "(Serie,PedidoNr"
        Dim SqlValues = ") Values(@Serie,@PedidoNr"
        Dim Ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox),
                                               "insert", False, ".p-", ":p-")
        Dim Pars As List(Of SqlParameter) = New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Ctrls, Pars, False)
        Dim colName As String
        ' Each column fragment starts with a comma after the fixed Serie and PedidoNr columns, so
        ' no trailing comma has to be trimmed. The closing parenthesis of Values is added when the
        ' command text is formatted.
        For Each i As Integer In colsUp
            colName = OGrid.XECol.AliasIns(FGrade.Columns(i))
            SqlIns &= String.Format(",{0}", colName)
            SqlValues &= String.Format(",@{0}", FGrade.Columns(i).Name)
        Next
        Dim Item = 1
        Dim Row As Integer = nRowItens - 1
        Dim ColQtdName As String = FGrade.Columns(ColQtde).Name.ToString
        Try
            Using sqlComm As New SqlCommand() With {
                                .CommandText = String.Format("{0}{1})",
                                                             SqlIns, SqlValues),
                                .Connection = SQLConnect,
                                .Transaction = Trans
                }
                For Each r As DataRow In dtItens.Rows
                    Row += 1
                    ' Row mapping and skipping follow UpInsItens: dtItens rows map to grid rows
                    ' from nRowItens on, and lines with zero quantity keep their number unused.
                    If FGrade.Rows(Row).Cells(ColQtdName).Value = 0 Then
                        Continue For
                    End If
                    FGrade.Rows(Row).Cells("Item").Value = Item
                    Dim pars2 As List(Of SqlParameter) = New List(Of SqlParameter)
                    For Each i As Integer In colsUp
                        pars2.Add(New SqlParameter(String.Format("@{0}", FGrade.Columns(i).Name),
                                                       OGrid.XECol.DBCellValue(FGrade.Rows(Row).Cells(i))))
                    Next
                    sqlComm.Parameters.AddRange(Pars.Concat(pars2).ToArray)
                    rst.Item1 = sqlComm.ExecuteNonQuery()
                    If rst.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível Inserir Produto: " &
                                                                  FGrade.Rows(Row).Cells("Produto").FormattedValue)
                    ' The parameters are cleared so that the shared key parameters in Pars can be
                    ' attached again on the next row.
                    sqlComm.Parameters.Clear()
                    pars2.Clear()
                    Item += 1
                Next

            End Using
        Catch ex As AGEClass.DataException
            rst.Item1 = 0
            rst.Item2 = IIf(rst.Item2 = "", ex.Message, String.Format("{0}{1}{2}",
                                                                      rst.Item2, vbCr, ex.Message))

        Catch ex As Exception
            rst.Item1 = 0
            rst.Item2 = "Não foi possível Inserir Produto: " & FGrade.Rows(Row).Cells("Produto").FormattedValue
            rst.Item3 = ex.Message
        End Try
        Return rst
    End Function
#End Region

End Class
