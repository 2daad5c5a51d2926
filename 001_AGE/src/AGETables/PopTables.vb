' Provides shared helpers for WinForms screens that work with ADO.NET DataTables and SQL Server.
' Some helpers aggregate DataTable rows in memory: they stamp column values, join distinct values,
' and sum or count rows per distinct value with equality filters and optional ordering. GetTable
' fills a DataTable from a query looked up through a control's XML Tag. The write helpers run one
' command inside a transaction on the shared Global.ETL.Global.SQLConnect and report results as
' (number, user message, log message) tuples instead of throwing. CreateTableSchema stores
' NumericPrecision/NumericScale on its columns, GetSqlType reads them for decimal columns, and
' XMLMerge uses GetSqlType to type each column it reads from @XmlData.
Imports System.Data.SqlClient
Imports System.Windows.Forms

Namespace AGETables
''' <summary>
''' Has no fields, so nothing is kept between calls. RowsColsArray and AgrupaColuna are instance
''' methods and need an object; every other member is Shared.
''' </summary>
Public Class PopTables

    ''' <summary>
    ''' args is a flat array of alternating column/value pairs applied to every row. For example,
    ''' {"Status","A","Qtd",0} sets Status="A" and Qtd=0 on each row. Returns the exception message
    ''' on failure, or the untouched initial string on success.
    ''' </summary>
    Public Function RowsColsArray(dt As DataTable, args As Array) As String
        Dim mens As String = ""
        ' len is the last index, and the Step 2 loop visits only even indices, so an odd-length
        ' args makes args(i + 1) go out of range on the final name; that exception is caught
        ' below.
        Dim len As Integer = args.Length - 1

        Try
            For Each row As DataRow In dt.Rows
                For i As Integer = 0 To len Step 2
                    row(args(i)) = args(i + 1)
                Next
            Next
        Catch ex As Exception
            ' The message goes back to the caller instead of propagating, so callers must check
            ' the returned string.
            mens = ex.Message
            ' RejectChanges undoes every pending change in the table since the last AcceptChanges,
            ' including changes made before this call, not only the assignments from this loop.
            dt.RejectChanges()
        End Try
        Return mens

    End Function
    ''' <summary>
    ''' Joins the distinct non-empty text forms of ColName with Separador and cuts the result at
    ''' maxLen characters. For example, values "A", "", "B", "A" with ", " and maxLen 3 join to "A,
    ''' B" (4 chars) and return "A, ". The cut can split a value, and a negative maxLen makes
    ''' Substring throw.
    ''' </summary>
    Public Function AgrupaColuna(dt As DataTable, ColName As String, Separador As String, maxLen As Integer) As String

        ' Convert.ToString turns DBNull into an empty string, so null cells are dropped by the
        ' same filter as blanks.
        Dim uniqueValues As List(Of String) = dt.Rows.Cast(Of DataRow)().Select(Function(row) row).Where(Function(row) Convert.ToString(row(ColName)) <> "").Select(Function(row) Convert.ToString(row(ColName))).Distinct().ToList()
        Dim Result As String = String.Join(Separador, uniqueValues)
        If Result.Length > maxLen Then
            Return Result.Substring(0, maxLen)
        Else
            Return Result
        End If

    End Function
    ''' <summary>
    ''' Passing Nothing for the conditions makes the overload below group the whole table.
    ''' </summary>
    Public Shared Function SomaColunaDistinta(dt As DataTable, colDistinta As String, colSum As String) As List(Of (String, Decimal))

        Return SomaColunaDistinta(dt, colDistinta, colSum, Nothing)
    End Function
    ''' <summary>
    ''' Groups rows by the text form of colDistinta and sums colSum per group, keeping only rows
    ''' where every (column, value) condition holds. For example, rows (A,10), (B,5), (A,7) yield
    ''' ("A",17) and ("B",5). Conditions compare with Object.Equals on boxed cell values, so the
    ''' value's type must match the column's: an Integer 5 does not equal a Long 5. A DBNull in
    ''' colSum makes Convert.ToDecimal throw.
    ''' </summary>
    Public Shared Function SomaColunaDistinta(dt As DataTable, colDistinta As String, colSum As String, whereConditions As List(Of (String, Object))) As List(Of (String, Decimal))
        ' Obtém os valores distintos de colDistinta
        Dim distinctValues As List(Of String) = New List(Of String)
        ' An empty condition list is treated the same as Nothing.
        If whereConditions IsNot Nothing AndAlso whereConditions.Count > 0 Then
            distinctValues = dt.Rows.Cast(Of DataRow)().Select(Function(row) row).Where(Function(row) whereConditions.All(Function(cond) row.Item(cond.Item1).Equals(cond.Item2))).Select(Function(row) Convert.ToString(row.Item(colDistinta))).Distinct().ToList()
        Else
            distinctValues = dt.Rows.Cast(Of DataRow)().Select(Function(row) row).Select(Function(row) Convert.ToString(row.Item(colDistinta))).Distinct().ToList()
        End If

        ' Filtra os valores distintos e calcula a somatória
        Dim somaGrupos As List(Of (String, Decimal)) = New List(Of (String, Decimal))()
        ' Each group rescans the whole table and re-applies the conditions, so the cost grows with
        ' rows times groups.
        For Each value As String In distinctValues
            ' Filtra os dados com base no valor distinto atual E nas condições de WHERE
            Dim somaGrupo As Decimal = dt.Rows.Cast(Of DataRow)().Select(Function(row) row).Where(Function(row) Convert.ToString(row.Item(colDistinta)) = value AndAlso (whereConditions Is Nothing OrElse whereConditions.All(Function(cond) row.Item(cond.Item1).Equals(cond.Item2)))).Sum(Function(row) Convert.ToDecimal(row.Item(colSum)))
            ' Adiciona a soma do grupo como um elemento do array
            somaGrupos.Add((value, somaGrupo))
        Next

        ' Groups come back in the order the distinct values were produced, without sorting.
        Return somaGrupos
    End Function
    ''' <summary>
    ''' For each (group column, sum column) pair, emits the group column name with a list of (raw
    ''' value, sum). Unlike SomaColunaDistinta, it groups on the raw cell object instead of its
    ''' text, so DBNull cells form their own group. Order has the form "Field" or "Field.Dir", for
    ''' example "Soma.DESC"; Order must not be Nothing, because Split is called on it.
    ''' </summary>
    Public Shared Function SomaGrupoColunasDistintas(dt As DataTable, colDistintas As List(Of (String, String)), whereConditions As List(Of (String, Object)), Order As String) As List(Of (Object, List(Of (Object, Decimal))))

        ' Cria a lista de resultados
        Dim result As New List(Of (Object, List(Of (Object, Decimal))))

        ' Loop através de cada par de colunas de soma
        For Each sumPair In colDistintas
            ' Obtém os valores distintos de sumPair.Item1 E aplica as condições de WHERE
            Dim somaGrupos As New List(Of (Object, Decimal))
            Dim uniqueValues = New List(Of Object)

            ' The conditions filter both the group list and each group's sum, so a value seen only
            ' in excluded rows never gets a group.
            If whereConditions IsNot Nothing AndAlso whereConditions.Count > 0 Then
                uniqueValues = dt.Rows.Cast(Of DataRow)().Select(Function(row) row).Where(Function(row) whereConditions.All(Function(cond) row(cond.Item1).Equals(cond.Item2))).Select(Function(row) row.Item(sumPair.Item1)).Distinct().ToList()
                For Each value In uniqueValues
                    ' Grouping uses Object.Equals, so the same number stored as different boxed
                    ' types in one column lands in different groups.
                    Dim somaGrupo = dt.Rows.Cast(Of DataRow)().Select(Function(row) row).Where(Function(row) row.Item(sumPair.Item1).Equals(value) AndAlso whereConditions.All(Function(cond) row(cond.Item1).Equals(cond.Item2))).Sum(Function(row) Convert.ToDecimal(row.Item(sumPair.Item2)))
                    somaGrupos.Add((value, somaGrupo))
                Next
            Else
                ' Without conditions, every row of the table takes part.
                uniqueValues = dt.Rows.Cast(Of DataRow)().Select(Function(row) row).Select(Function(row) row.Item(sumPair.Item1)).Distinct().ToList()
                For Each value In uniqueValues
                    Dim somaGrupo = dt.Rows.Cast(Of DataRow)().Select(Function(row) row).Where(Function(row) row.Item(sumPair.Item1).Equals(value)).Sum(Function(row) Convert.ToDecimal(row.Item(sumPair.Item2)))
                    somaGrupos.Add((value, somaGrupo))
                Next
            End If

            ' Adiciona os resultados à lista de resultados
            result.Add((sumPair.Item1, somaGrupos))
        Next

        ' Ordena a lista de resultados com base na string Order
        Dim OrderSplit = Order.Split("."c)
        ' Only the first two dot-separated parts are read. A missing direction defaults to "ASC",
        ' and any direction other than "DESC" sorts ascending. A field that is neither "Soma" nor
        ' "Agrupa", including an empty string, leaves the result unsorted.
        Dim OrderField = OrderSplit(0)
        Dim OrderDir = If(OrderSplit.Length > 1, OrderSplit(1).ToUpper(), "ASC")
        ' "Soma" first sorts each inner list by total, then sorts the outer list by the first
        ' total of each list; after the inner sort, that first total is the largest (DESC) or
        ' smallest (ASC).
        If OrderField.Equals("Soma", StringComparison.OrdinalIgnoreCase) Then
            If OrderDir = "DESC" Then
                ' For example, pairs with sums [5, 9] and [7] become [9, 5] and [7] and are
                ' ordered 9 before 7. An empty inner list gives FirstOrDefault a default tuple, so
                ' it sorts with a total of 0.
                result = result.Select(Function(x) (x.Item1, x.Item2.OrderByDescending(Function(g) g.Item2).ToList())).OrderByDescending(Function(x) x.Item2.FirstOrDefault.Item2).ToList()
            Else
                result = result.Select(Function(x) (x.Item1, x.Item2.OrderBy(Function(g) g.Item2).ToList())).OrderBy(Function(x) x.Item2.FirstOrDefault.Item2).ToList()
            End If
        ElseIf OrderField.Equals("Agrupa", StringComparison.OrdinalIgnoreCase) Then
            If OrderDir = "DESC" Then
                ' "Agrupa" sorts inner lists by group value and the outer list by group column
                ' name. Group values in one list must be mutually comparable, or the default
                ' comparer throws while sorting.
                result = result.Select(Function(x) (x.Item1, x.Item2.OrderByDescending(Function(g) g.Item1).ToList())).OrderByDescending(Function(x) x.Item1).ToList()
            Else
                result = result.Select(Function(x) (x.Item1, x.Item2.OrderBy(Function(g) g.Item1).ToList())).OrderBy(Function(x) x.Item1).ToList()
            End If

        End If
        Return result
    End Function
    ''' <summary>
    ''' Mirrors SomaGrupoColunasDistintas in inputs, grouping and ordering, but each group holds its
    ''' row count instead of a sum. The count is stored as Decimal so the result has the same shape,
    ''' and "Soma" ordering sorts by count.
    ''' </summary>
    Public Shared Function ContaGrupoColunasDistintas(dt As DataTable, colDistintas As List(Of (String, String)), whereConditions As List(Of (String, Object)), Order As String) As List(Of (Object, List(Of (Object, Decimal))))

        ' Cria a lista de resultados
        Dim result As New List(Of (Object, List(Of (Object, Decimal))))

        ' Loop através de cada par de colunas de soma
        For Each sumPair In colDistintas
            ' Obtém os valores distintos de sumPair.Item1 E aplica as condições de WHERE
            Dim countGrupos As New List(Of (Object, Decimal))
            Dim uniqueValues = New List(Of Object)

            If whereConditions IsNot Nothing AndAlso whereConditions.Count > 0 Then
                uniqueValues = dt.Rows.Cast(Of DataRow)().Select(Function(row) row).Where(Function(row) whereConditions.All(Function(cond) row(cond.Item1).Equals(cond.Item2))).Select(Function(row) row.Item(sumPair.Item1)).Distinct().ToList()
                For Each value In uniqueValues
                    ' Count runs over the same filtered rows that produced the distinct values, so
                    ' each listed group has a count of at least 1.
                    Dim countGrupo As Decimal = dt.Rows.Cast(Of DataRow)().Select(Function(row) row).Where(Function(row) row.Item(sumPair.Item1).Equals(value) AndAlso whereConditions.All(Function(cond) row(cond.Item1).Equals(cond.Item2))).Count
                    countGrupos.Add((value, countGrupo))
                Next
            Else
                uniqueValues = dt.Rows.Cast(Of DataRow)().Select(Function(row) row).Select(Function(row) row.Item(sumPair.Item1)).Distinct().ToList()
                For Each value In uniqueValues
                    Dim countGrupo As Decimal = dt.Rows.Cast(Of DataRow)().Select(Function(row) row).Where(Function(row) row.Item(sumPair.Item1).Equals(value)).Count
                    countGrupos.Add((value, countGrupo))
                Next
            End If

            ' Adiciona os resultados à lista de resultados
            result.Add((sumPair.Item1, countGrupos))
        Next

        ' Ordena a lista de resultados com base na string Order
        Dim OrderSplit = Order.Split("."c)
        Dim OrderField = OrderSplit(0)
        Dim OrderDir = If(OrderSplit.Length > 1, OrderSplit(1).ToUpper(), "ASC")
        If OrderField.Equals("Soma", StringComparison.OrdinalIgnoreCase) Then
            If OrderDir = "DESC" Then
                result = result.Select(Function(x) (x.Item1, x.Item2.OrderByDescending(Function(g) g.Item2).ToList())).OrderByDescending(Function(x) x.Item2.FirstOrDefault.Item2).ToList()
            Else
                result = result.Select(Function(x) (x.Item1, x.Item2.OrderBy(Function(g) g.Item2).ToList())).OrderBy(Function(x) x.Item2.FirstOrDefault.Item2).ToList()
            End If
        ElseIf OrderField.Equals("Agrupa", StringComparison.OrdinalIgnoreCase) Then
            If OrderDir = "DESC" Then
                result = result.Select(Function(x) (x.Item1, x.Item2.OrderByDescending(Function(g) g.Item1).ToList())).OrderByDescending(Function(x) x.Item1).ToList()
            Else
                result = result.Select(Function(x) (x.Item1, x.Item2.OrderBy(Function(g) g.Item1).ToList())).OrderBy(Function(x) x.Item1).ToList()
            End If

        End If
        Return result
    End Function
    ''' <summary>
    ''' hwForm must be the handle of a Form, or DirectCast throws. The sender's Tag must be XML text
    ''' with a child element named eGet (default "Get") carrying query and number attributes. That
    ''' element is missing makes the XElement copy throw.
    ''' </summary>
    Public Shared Sub GetTable(hwForm As IntPtr, sender As Control, dt As DataTable, ListDatarow As List(Of DataRow), Optional eGet As String = "Get")
        Dim form As Form = DirectCast(Control.FromHandle(hwForm), Form)

        ' Clearing rows keeps the columns, so Fill appends into the existing schema. If no query
        ' is found below, the table is left empty instead of holding stale rows.
        dt.Rows.Clear()
        Dim xget As XElement = New XElement(XElement.Parse(sender.Tag).Element(eGet))
        ' qr(0) holds the SQL text, and qr(1) holds a mode passed on to the parameter builder and
        ' checked for "Form".
        Dim qr() As String = DBSQL.Funcs.GetQuery(form.Name.ToString, xget.@query, xget.@number)
        ' An empty query ends the call quietly with the table already cleared.
        If qr(0) = "" Then
            Exit Sub
        End If
        Dim lParam As List(Of System.Data.SqlClient.SqlParameter) = AGEControls.StringDataRowParameters(form, qr(1), ListDatarow)
        ' In "Form" mode, the :Form: placeholder is replaced by the form name in single quotes as
        ' literal SQL text instead of a parameter.
        If qr(1) = "Form" Then
            qr(0) = qr(0).Replace(":Form:", $"'{form.Name.ToString}'")
        End If

        ' SqlDataAdapter.Fill opens the shared connection if it is closed and returns it to its
        ' prior state afterwards.
        Using da = New SqlClient.SqlDataAdapter(qr(0), Global.ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.AddRange(lParam.ToArray)
            da.Fill(dt)
        End Using
    End Sub
    ''' <summary>
    ''' Runs Query on the shared connection inside its own transaction. The scalar must be a numeric
    ''' new id; it is written into Identity.Text and the transaction commits. A non-numeric scalar
    ''' is treated as a message: it is rolled back, shown to the user as msgError, and Identity is
    ''' cleared. Other errors give a generic message built from OForm.XETag.Caption plus a log text.
    ''' </summary>
    Public Shared Function InsertIdentityForm(Query As String, Pars As List(Of System.Data.SqlClient.SqlParameter), Identity As Control) As (Integer, String, String)
        Dim IdNew As Integer = 0
        Dim msgError As String = ""
        Dim msgLog As String = ""
        Try
            ' BeginTransaction needs the connection already open. Failing here, or in a Rollback
            ' inside the inner handlers, lands in the outer Catch with the connection message.
            Using Tr As SqlClient.SqlTransaction = Global.ETL.Global.SQLConnect.BeginTransaction
                Try

                    Using cmd As New SqlClient.SqlCommand With {
                        .CommandText = Query,
                        .Connection = Global.ETL.Global.SQLConnect,
                        .Transaction = Tr
                        }

                        cmd.Parameters.AddRange(Pars.ToArray)
                        ' Only the first column of the first row is read.
                        Dim newId = cmd.ExecuteScalar()
                        ' A SqlParameter can belong to only one parameter collection, so detaching
                        ' them lets the caller reuse Pars on another command.
                        cmd.Parameters.Clear()
                        Select Case True
                            ' CDec before CInt accepts numeric text and Decimal scalars; for
                            ' example, "42.0" becomes 42. Note that CInt rounds halves to even.
                            Case IsNumeric(newId)
                                IdNew = CInt(CDec(newId))
                                Identity.Text = IdNew
                            Case Else
                                ' When the query returns no rows, newId is Nothing, so ToString
                                ' throws here and the general handler reports the generic message
                                ' instead.
                                Throw New AGEClass.DataException(newId.ToString)
                        End Select
                    End Using
                    ' Commit happens only after the id is written to the control. On rollback, the
                    ' inner handlers clear the control again.
                    Tr.Commit()
                Catch ex As AGEClass.DataException
                    Tr.Rollback()
                    IdNew = 0
                    msgError = ex.Message
                    Identity.Text = ""
                Catch ex As Exception
                    Tr.Rollback()
                    IdNew = 0
                    msgError = $"Não foi possível gravar {OForm.XETag.Caption(Identity)}"
                    msgLog = $"{Identity.FindForm.Name}-InsertIdentityForm{vbCr}{ex.Message}"
                    Identity.Text = ""
                End Try
            End Using
        Catch ex As Exception
            ' Identity.Text is not cleared on this path.
            IdNew = 0
            msgError = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
            msgLog = $"{Identity.FindForm.Name}-InsertIdentityForm{vbCr}{ex.Message}"
        End Try
        Return (IdNew, msgError, msgLog)
    End Function
    ''' <summary>
    ''' Works like InsertIdentityForm but never writes to Identity. The control only supplies the
    ''' caption and form name for messages, and the returned number is whatever numeric scalar the
    ''' query yields.
    ''' </summary>
    Public Shared Function UpdateIdentity(Query As String, Pars As List(Of System.Data.SqlClient.SqlParameter), Identity As Control) As (Integer, String, String)
        Dim IdNew As Integer = 0
        Dim msgError As String = ""
        Dim msgLog As String = ""
        Try
            Using Tr As SqlClient.SqlTransaction = Global.ETL.Global.SQLConnect.BeginTransaction
                Try

                    Using cmd As New SqlClient.SqlCommand With {
                        .CommandText = Query,
                        .Connection = Global.ETL.Global.SQLConnect,
                        .Transaction = Tr
                        }

                        cmd.Parameters.AddRange(Pars.ToArray)
                        Dim newId = cmd.ExecuteScalar()
                        cmd.Parameters.Clear()
                        Select Case True
                            Case IsNumeric(newId)
                                IdNew = CInt(CDec(newId))
                            Case Else
                                Throw New AGEClass.DataException(newId.ToString)
                        End Select

                    End Using
                    Tr.Commit()

                Catch ex As AGEClass.DataException
                    Tr.Rollback()
                    IdNew = 0
                    msgError = ex.Message
                Catch ex As Exception
                    Tr.Rollback()
                    IdNew = 0
                    msgError = $"Não foi possível gravar {OForm.XETag.Caption(Identity)}"
                    msgLog = $"{Identity.FindForm.Name}-AGETable.UpdateForm{vbCr}{ex.Message}"
                End Try
            End Using
        Catch ex As Exception
            IdNew = 0
            msgError = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
            msgLog = $"{Identity.FindForm.Name}-AGETable.UpdateForm{vbCr}{ex.Message}"
        End Try
        Return (IdNew, msgError, msgLog)
    End Function
    ''' <summary>
    ''' Runs Query with ExecuteNonQuery in a transaction and reports rows affected instead of
    ''' throwing.
    ''' </summary>
    Public Shared Function UpdateTableSql(Query As String, Pars As List(Of System.Data.SqlClient.SqlParameter)) As (RowsAffected As Integer, msgError As String, msgLog As String)
        Dim RowsAffected As Integer = 0
        Dim msgError As String = ""
        Dim msgLog As String = ""
        Try
            Using Tr As SqlClient.SqlTransaction = Global.ETL.Global.SQLConnect.BeginTransaction
                Try

                    Using cmd As New SqlClient.SqlCommand With {
                        .CommandText = Query,
                        .Connection = Global.ETL.Global.SQLConnect,
                        .Transaction = Tr
                        }

                        cmd.Parameters.AddRange(Pars.ToArray)
                        RowsAffected = cmd.ExecuteNonQuery
                        cmd.Parameters.Clear()
                        ' Zero affected rows counts as a failure and rolls back. A batch running
                        ' under SET NOCOUNT ON, as XMLMerge emits, reports -1 instead, which is
                        ' not 0, so it commits.
                        If RowsAffected = 0 Then
                            Throw New AGEClass.DataException("Não foi possível efetuar gravação")
                        End If

                    End Using
                    Tr.Commit()

                Catch ex As AGEClass.DataException
                    Tr.Rollback()
                    RowsAffected = 0
                    msgError = ex.Message
                Catch ex As Exception
                    Tr.Rollback()
                    RowsAffected = 0
                    msgError = "Não foi possível efetuar gravação"
                    msgLog = $"AGETable.UpdateTableSql - {ex.Message}{vbCr}{Query}"
                End Try
            End Using
        Catch ex As Exception
            RowsAffected = 0
            msgError = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
            msgLog = $"AGETable.UpdateTableSql{vbCr}{ex.Message}"
        End Try
        Return (RowsAffected, msgError, msgLog)
    End Function
    ''' <summary>
    ''' Inserts a header whose scalar result is the new id, then bulk-copies dtDetail in the same
    ''' transaction, so a failure in either step rolls back both. An empty dtDetail commits the
    ''' header alone.
    ''' </summary>
    Public Shared Function BulkInsertCountHeaderDetail(Query As String, Pars As List(Of System.Data.SqlClient.SqlParameter), Identity As Control, dtDetail As DataTable) As (Integer, String, String)
        Dim IdNew As Integer = 0
        Dim msgError As String = ""
        Dim msgLog As String = ""
        Try
            Using Tr As SqlClient.SqlTransaction = Global.ETL.Global.SQLConnect.BeginTransaction
                Try

                    Using cmd As New SqlClient.SqlCommand With {
                        .CommandText = Query,
                        .Connection = Global.ETL.Global.SQLConnect,
                        .Transaction = Tr
                        }

                        cmd.Parameters.AddRange(Pars.ToArray)
                        Dim newId = cmd.ExecuteScalar()
                        cmd.Parameters.Clear()
                        Select Case True
                            Case IsNumeric(newId)
                                IdNew = CInt(CDec(newId))
                                Identity.Text = IdNew
                                ' Names the detail column that receives the header id.
                                Dim AliasIns = OForm.XETag.AliasIns(Identity)
                                For Each row As DataRow In dtDetail.Rows
                                    ' The id is stamped into the in-memory rows before the copy
                                    ' and stays there even if the transaction rolls back.
                                    row(AliasIns) = IdNew
                                Next
                                ' Executar o BULK INSERT no Banco de Dados
                                Using bulkCopy As New SqlClient.SqlBulkCopy(Global.ETL.Global.SQLConnect, SqlClient.SqlBulkCopyOptions.Default, Tr)
                                    ' dtDetail.TableName must be the destination table name;
                                    ' CreateTableSchema returns a table named this way.
                                    bulkCopy.DestinationTableName = dtDetail.TableName
                                    ' Mapear as colunas do DataTable
                                    For Each column As DataColumn In dtDetail.Columns
                                        ' Columns map by identical name, so every DataTable column
                                        ' must exist in the destination.
                                        bulkCopy.ColumnMappings.Add(column.ColumnName, column.ColumnName)
                                    Next
                                    ' The bulk copy enlists in Tr, so Commit and Rollback below
                                    ' also cover these rows.
                                    bulkCopy.WriteToServer(dtDetail)
                                End Using

                            Case Else
                                Throw New AGEClass.DataException(newId.ToString)
                        End Select

                    End Using
                    Tr.Commit()
                Catch ex As AGEClass.DataException
                    Tr.Rollback()
                    IdNew = 0
                    msgError = ex.Message
                    Identity.Text = ""
                Catch ex As Exception
                    Tr.Rollback()
                    IdNew = 0
                    msgError = $"Não foi possível gravar {OForm.XETag.Caption(Identity)}"
                    msgLog = $"{Identity.FindForm.Name}-BulkInsertCountHeaderDetail{vbCr}{ex.Message}"
                    Identity.Text = ""
                End Try
            End Using
        Catch ex As Exception
            IdNew = 0
            msgError = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
            msgLog = $"{Identity.FindForm.Name}-BulkInsertCountHeaderDetail{vbCr}{ex.Message}"
        End Try
        Return (IdNew, msgError, msgLog)
    End Function
    ''' <summary>
    ''' Runs exactly like UpdateTableSql, including the zero-rows rule; only the log text differs.
    ''' </summary>
    Public Shared Function BulkUpdateHeaderDetail(Query As String, Pars As List(Of System.Data.SqlClient.SqlParameter)) As (RowsAffected As Integer, msgError As String, msgLog As String)
        Dim RowsAffected As Integer = 0
        Dim msgError As String = ""
        Dim msgLog As String = ""
        Try
            Using Tr As SqlClient.SqlTransaction = Global.ETL.Global.SQLConnect.BeginTransaction
                Try

                    Using cmd As New SqlClient.SqlCommand With {
                        .CommandText = Query,
                        .Connection = Global.ETL.Global.SQLConnect,
                        .Transaction = Tr
                        }

                        cmd.Parameters.AddRange(Pars.ToArray)
                        RowsAffected = cmd.ExecuteNonQuery
                        cmd.Parameters.Clear()
                        If RowsAffected = 0 Then
                            Throw New AGEClass.DataException("Não foi possível efetuar gravação")
                        End If

                    End Using
                    Tr.Commit()

                Catch ex As AGEClass.DataException
                    Tr.Rollback()
                    RowsAffected = 0
                    msgError = ex.Message
                Catch ex As Exception
                    Tr.Rollback()
                    RowsAffected = 0
                    msgError = "Não foi possível efetuar gravação"
                    msgLog = $"BulkUpdateHeaderDetail(){vbCr}{ex.Message}"
                End Try
            End Using
        Catch ex As Exception
            RowsAffected = 0
            msgError = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
            msgLog = $"BulkUpdateHeaderDetail(){vbCr}{ex.Message}"
        End Try
        Return (RowsAffected, msgError, msgLog)
    End Function
    Public Shared Function XMLMerge(table As String, columns As DataColumnCollection, relation As String) As String

        Dim whereColl As New Text.StringBuilder(1024)
        Dim updateSet As New Text.StringBuilder(1024)
        Dim insertCols As New Text.StringBuilder(1024)
        Dim insertValues As New Text.StringBuilder(1024)

        ' One pass keeps all four lists in the same column order, so insert names and Source
        ' values line up by position.
        For Each column As DataColumn In columns

            whereColl.AppendLine($"x.value('@{column.ColumnName}','{GetSqlType(column)}') As {column.ColumnName},")
            insertCols.Append($"{column.ColumnName},")
            insertValues.Append($"Source.{column.ColumnName},")
            updateSet.Append($"Target.{column.ColumnName}=Source.{column.ColumnName},")

        Next
        ' Each AppendLine ended with a comma plus the line break, so those characters are removed
        ' to drop the last comma and line break. An empty column collection makes these lengths
        ' negative and throws.
        whereColl.Length -= 1 + Environment.NewLine.Length
        ' These three builders used Append, so only the single trailing comma is removed.
        insertCols.Length -= 1
        insertValues.Length -= 1
        updateSet.Length -= 1

        Dim sql As New Text.StringBuilder(1024)
        With sql
            .AppendLine("SET NOCOUNT ON;")
            .AppendLine($"MERGE INTO {table} As Target")
            ' For an Int32 Id and a String Nome with MaxLength 50, this selects
            ' x.value('@Id','INT') As Id and x.value('@Nome','NVARCHAR(50)') As Nome.
            .AppendLine($"Using (Select {whereColl}")
            ' The XML root element name must equal the table argument, because it is part of the
            ' nodes() path.
            .AppendLine($"FROM @XmlData.nodes('/{table}/row') AS T(x)) As Source")
            .AppendLine($"On {relation}")
            .AppendLine($"WHEN MATCHED THEN")
            ' Key columns are also reassigned here, to the same matched values.
            .AppendLine($"Update Set {updateSet}")
            .AppendLine($"WHEN Not MATCHED THEN")
            .AppendLine($"Insert({insertCols}) Values({insertValues});")
            .AppendLine("SET NOCOUNT OFF;")
        End With
        Return sql.ToString
    End Function
    ''' <summary>
    ''' Builds a MERGE for one grid row, driven by parameters. cols lists the grid column indexes to
    ''' write. wCols adds key grid columns, and wCtrls adds key form controls, for the match.
    ''' Parameters are named @ plus the grid column or control name, and the caller must supply
    ''' them. Database column names come from the AliasIns helpers.
    ''' </summary>
    Public Shared Function GridControlsSqlMerge(grid As DataGridView, table As String, cols As List(Of Integer), wCols As List(Of Integer), wCtrls As IEnumerable(Of Control)) As String

        Dim sql As New Text.StringBuilder
        With sql
            .AppendLine($"MERGE INTO {table} AS Target")

            .AppendLine("USING (SELECT")
            ' The source row is made of parameters only, one per written column, aliased to its
            ' database column.
            .AppendLine(String.Join(",", cols.Select(Function(i) $"@{grid.Columns(i).Name} AS {OGrid.XECol.AliasIns(grid.Columns(i))}")))
            .AppendLine(") AS Source")

            Dim whereConditions As New List(Of String)
            ' wCtrls is enumerated three times, so its order must stay stable for names and values
            ' to line up.
            whereConditions.AddRange(wCtrls.Select(Function(c) $"{OForm.XETag.AliasIns(c)} = @{c.Name}"))
            whereConditions.AddRange(wCols.Select(Function(i) $"{OGrid.XECol.AliasIns(grid.Columns(i))} = @{grid.Columns(i).Name}"))
            ' Every key condition is joined with AND, so a row matches only when all control and
            ' key-column values are equal.
            .AppendLine($"ON {String.Join(" AND ", whereConditions)}")

            .AppendLine("WHEN MATCHED THEN")
            .AppendLine("UPDATE SET")
            ' Only the cols columns are updated; key columns listed in wCols alone are neither
            ' updated nor inserted.
            .AppendLine(String.Join(",", cols.Select(Function(i) $"Target.{OGrid.XECol.AliasIns(grid.Columns(i))} = Source.{OGrid.XECol.AliasIns(grid.Columns(i))}")))

            .AppendLine("WHEN NOT MATCHED THEN")
            .AppendLine("INSERT (")
            ' The insert lists start with the control columns.
            .AppendLine(String.Join(",", wCtrls.Select(Function(c) $"{OForm.XETag.AliasIns(c)}")))
            ' The cols part starts with a comma, so wCtrls needs at least one control to form a
            ' valid column list.
            .AppendLine($",{String.Join(",", cols.Select(Function(i) $"{OGrid.XECol.AliasIns(grid.Columns(i))}"))}")
            .AppendLine(") VALUES (")
            .AppendLine(String.Join(",", wCtrls.Select(Function(c) $"@{c.Name}")))
            .AppendLine($",{String.Join(",", cols.Select(Function(i) $"@{grid.Columns(i).Name}"))}")
            .AppendLine(");")
        End With
        Return sql.ToString

    End Function
    ''' <summary>
    ''' Maps a DataColumn's .NET type to the T-SQL type text that XMLMerge uses in x.value. Any type
    ''' missing from the map, such as Guid, throws ArgumentException.
    ''' </summary>
    Public Shared Function GetSqlType(dataColumn As DataColumn) As String
        Dim typeMap As New Dictionary(Of Type, String) From {
        {GetType(String), "NVARCHAR"},
        {GetType(Short), "SMALLINT"},
        {GetType(Integer), "INT"},
        {GetType(Long), "BIGINT"},
        {GetType(Boolean), "BIT"},
        {GetType(DateTime), "DATETIME"},
        {GetType(Decimal), "DECIMAL"},
        {GetType(Double), "FLOAT"},
        {GetType(Byte), "TINYINT"},
        {GetType(Byte()), "VARBINARY(MAX)"}
    }

        Dim dataType As Type = dataColumn.DataType
        If typeMap.ContainsKey(dataType) Then
            If dataType Is GetType(Decimal) Then
                ' Get the precision and scale from the ExtendedProperties if available
                Dim precision As Integer = If(dataColumn.ExtendedProperties.ContainsKey("Precision"), CInt(dataColumn.ExtendedProperties("Precision")), If(dataColumn.ExtendedProperties.ContainsKey("NumericPrecision"), CInt(dataColumn.ExtendedProperties("NumericPrecision")), 18))
                Dim scale As Integer = If(dataColumn.ExtendedProperties.ContainsKey("Scale"), CInt(dataColumn.ExtendedProperties("Scale")), If(dataColumn.ExtendedProperties.ContainsKey("NumericScale"), CInt(dataColumn.ExtendedProperties("NumericScale")), 0))
                Return $"{typeMap(dataType)}({precision}, {scale})"
            ElseIf dataType Is GetType(String) Then
                ' Get the maximum length from the MaxLength property if available
                Dim maxLength As Integer = dataColumn.MaxLength
                ' A MaxLength of 1 to 4000 is used as is; anything else becomes MAX. For example,
                ' the default -1, or the 2147483647 reported for nvarchar(max), gives
                ' NVARCHAR(MAX).
                Return $"{typeMap(dataType)}({If(maxLength > 0 AndAlso maxLength <= 4000, maxLength.ToString(), "MAX")})"
            Else
                Return typeMap(dataType)
            End If
        Else
            Throw New ArgumentException($"Tipo de dados {dataType.Name} não suportado.")
        End If
    End Function
    ''' <summary>
    ''' Returns an empty DataTable named tableName whose columns copy the database table's names,
    ''' types, nullability, string lengths and auto-increment flags. The shared connection must
    ''' already be open, since ExecuteReader does not open it.
    ''' </summary>
    Public Shared Function CreateTableSchema(tableName As String) As DataTable
        Dim tableCriada As New DataTable(tableName)
        ' The always-false WHERE returns no rows but still carries the full column schema.
        Using cmd As New SqlCommand($"SELECT * FROM {tableName} WHERE 1 = 0", Global.ETL.Global.SQLConnect)
            Using reader As SqlDataReader = cmd.ExecuteReader()
                ' GetSchemaTable yields one row per result column, in result order.
                Dim schemaTable As DataTable = reader.GetSchemaTable()

                For Each row As DataRow In schemaTable.Rows
                    Dim columnName As String = row("ColumnName").ToString()
                    Dim columnType As Type = CType(row("DataType"), Type)
                    Dim newColumn As New DataColumn(columnName, columnType)

                    ' row.Table is the schema table itself; a flag is copied only when that schema
                    ' column exists and holds a value.
                    If row.Table.Columns.Contains("AllowDBNull") AndAlso Not IsDBNull(row("AllowDBNull")) Then
                        newColumn.AllowDBNull = CBool(row("AllowDBNull"))
                    End If

                    ' The type name "String" matches only System.String.
                    If columnType.Name = "String" Then
                        newColumn.MaxLength = CInt(row("ColumnSize"))
                    End If

                    If row.Table.Columns.Contains("IsAutoIncrement") AndAlso Not IsDBNull(row("IsAutoIncrement")) Then
                        newColumn.AutoIncrement = CBool(row("IsAutoIncrement"))
                    End If
                    For Each columnSchema As DataColumn In row.Table.Columns
                        ' Multiple conditions check using Enumerable.Contains
                        If New String() {"NumericPrecision", "NumericScale"}.Contains(columnSchema.ColumnName) Then
                            ' Every column gets both the NumericPrecision and the NumericScale
                            ' entries, whatever its type. GetSqlType reads them back only for
                            ' Decimal columns.
                            newColumn.ExtendedProperties.Add(columnSchema.ColumnName, row(columnSchema.ColumnName))
                        End If
                    Next
                    ' Columns are added in reader order, so the table's column order matches the
                    ' database result.
                    tableCriada.Columns.Add(newColumn)
                Next
            End Using
        End Using
        Return tableCriada
    End Function

End Class
End Namespace
