''' <summary>
''' Shared helpers for sales-order screens, plus a numbered status enum. One method fills a series
''' control from the Contadores table, and another writes column sums and counts into a grid's first
''' row. GeraReceber builds a Receber row from an order row, takes its number from ContarFinanceiro
''' inside the same transaction, then inserts each title row, committing only when every step
''' affected rows. InsertDocRef and DeleteDocRef build upsert and delete statements for PedidoDocRef
''' from control tags. All database work goes through the shared ETL.Global.SQLConnect, which these
''' methods never open. Most methods return a tuple of result, user message and technical detail.
''' </summary>
Public Enum RCStatus
    Carteira = 1
    Em_Aprovação = 2
    Em_Cotação = 3
    Rejeitada = 4
    Aprovada = 5
End Enum
Public Class Pedidos
    ''' <summary>
    ''' The control's Tag holds XML whose defaultvalue attribute caches the series. Only when that
    ''' attribute is empty does the method read Serie from the Contadores row with PVendaNr 0 for
    ''' the given document. A Nothing Doc is sent as an empty string. It returns False only when the
    ''' query throws, after showing the error.
    ''' </summary>
    Public Shared Function Preserie(sender As Control, Doc As String) As Boolean
        Dim eJx = XElement.Parse(sender.Tag)
        If eJx.@defaultvalue = "" Then
            Dim comm As New SqlClient.SqlCommand
            comm.CommandText = "Select Serie From Contadores Where PVendaNr=0 And Doc=@Doc"
            comm.Parameters.AddWithValue("@Doc", If(Doc, ""))
            comm.Connection = ETL.Global.SQLConnect
            Using cmd = comm
                Try
                    eJx.@defaultvalue = cmd.ExecuteScalar
                Catch ex As Exception
                    MessageBox.Show(ex.Message, sender.FindForm.Text & " - Série", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
                End Try
            End Using
            ' Writing the updated XML back to Tag caches the series, so later calls skip the
            ' query.
            sender.Tag = eJx.ToString
        End If
        ' Only an empty Text is filled, so a series the user already typed is kept.
        sender.Text = IIf(sender.Text = "", eJx.@defaultvalue, sender.Text)
        Return True
    End Function
    ''' <summary>
    ''' Row 0 of the grid acts as the totals row. Columns whose math tag is "1" get the table's sum
    ''' and those tagged "2" get a count. On an empty table Sum yields DBNull, whose empty text
    ''' fails TryParse, so the cell gets 0.
    ''' </summary>
    Public Shared Sub SumRowsCols(obGrade As DataGridView, dt As DataTable)
        For Each C In OGrid.Funcs.SelectCols(obGrade, "math", {"1"})
            Dim somaD As Decimal = 0
            Decimal.TryParse(dt.Compute("Sum([" & C.Name & "])", "").ToString, somaD)
            obGrade.Rows(0).Cells(C.Name).Value = somaD
        Next
        For Each C In OGrid.Funcs.SelectCols(obGrade, "math", {"2"})
            Dim contaD As Decimal = 0
            Decimal.TryParse(dt.Compute("Count([" & C.Name & "])", "").ToString, contaD)
            obGrade.Rows(0).Cells(C.Name).Value = contaD
        Next
    End Sub
    ''' <summary>
    ''' Returns the affected-row count of the last insert on success, or 0 with a stage-specific
    ''' message. Each title row in dtTitulos is changed in place (ReceberNr, accounting fields,
    ''' audit), so the caller sees those values afterwards.
    ''' </summary>
    Public Shared Function GeraReceber(drDoc As DataRow, dtTitulos As DataTable) As (Integer, String, String)
        ' The query with ReceberNr=0 serves only for the Receber schema; any rows are cleared.
        ' AllowDBNull lets columns not copied from the order stay null.
        Dim dtRec = DBSQL.Funcs.DTReturn(New List(Of SqlClient.SqlParameter), "Select * From Receber Where ReceberNr=0", Nothing)
        For Each C As DataColumn In dtRec.Columns
            C.AllowDBNull = True
        Next
        dtRec.Rows.Clear()
        Dim drRec = dtRec.NewRow
        ' Every order column that also exists in Receber is copied by name before the specific
        ' fields below override it.
        For Each C As DataColumn In drDoc.Table.Columns
            If dtRec.Columns.Contains(C.ColumnName) Then
                drRec(C.ColumnName) = drDoc(C.ColumnName)
            End If
        Next
        drRec("Cancelado") = 0
        drRec("PedidoSerie") = drDoc("Serie")
        drRec("ColaboradorNr") = drDoc("PagadorNr")
        drRec("ComprovanteVL") = drDoc("vFinanceiro")
        drRec("Cadastrado") = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        drRec("UserCad") = ETL.Global.keyUserNr
        drRec("Recorrente") = 0
        ' Example: Serie "1", PedidoNr 123, NomeCurto "ABC" gives "PV: 1 123 - ABC". Longer text
        ' is cut to 50 characters.
        Dim referencia = "PV: " & drDoc("Serie") & " " & drDoc("PedidoNr") & " - " & drDoc("NomeCurto")
        If referencia.Length > 50 Then referencia = referencia.Substring(0, 50)
        drRec("Referencia") = referencia
        Dim cColumns As String = ""
        Dim cParams As String = ""
        ' Parameter names are @ plus the column name, matching the parameter list built from the
        ' same columns further down.
        For Each C As DataColumn In dtRec.Columns
            cColumns &= C.ColumnName & ","
            cParams &= "@" & C.ColumnName & ","
        Next
        cColumns = cColumns.TrimEnd(",")
        cParams = cParams.TrimEnd(",")
        Dim sqlRec = "Insert Into Receber (" & cColumns & ") Values(" & cParams & ")"
        Dim cTColumns As String = ""
        Dim cTParams As String = ""
        ' The titles statement uses every dtTitulos column, so that table must also have the
        ' columns written in the loop below, or assigning them throws.
        For Each C As DataColumn In dtTitulos.Columns
            cTColumns &= C.ColumnName & ","
            cTParams &= "@" & C.ColumnName & ","
        Next
        cTColumns = cTColumns.TrimEnd(",")
        cTParams = cTParams.TrimEnd(",")
        Dim sqlTit = "Insert Into RCTitulos (" & cTColumns & ") Values(" & cTParams & ")"
        '''Cmd
        Dim listP As New List(Of SqlClient.SqlParameter)
        For Each C As DataColumn In dtRec.Columns
            ' Values are captured before the receivable number exists, and the @ReceberNr
            ' parameter is overwritten once ContarFinanceiro returns it.
            listP.Add(New SqlClient.SqlParameter("@" & C.ColumnName, drRec(C)))
        Next
        Dim r As (Integer, String, String) = (0, "", "")
        ' Records which stage is running, so the catch reports receivable or title failure.
        Dim objError = "receber"
        '''Begin Trans
        Using Trans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            ' The counter runs in the same transaction, so a rollback also undoes the increment.
            ' If it returns 0, both inserts are skipped, its message is kept and the rollback
            ' below runs.
            r = ContarFinanceiro(Trans, "Receber")
            Dim ReceberNr = r.Item1
            listP.Find(Function(X) X.ParameterName = "@ReceberNr").Value = ReceberNr
            drRec("ReceberNr") = ReceberNr
            Try
                If r.Item1 > 0 Then
                    Dim comm As New SqlClient.SqlCommand
                    comm.CommandText = sqlRec
                    comm.Connection = ETL.Global.SQLConnect
                    comm.Transaction = Trans
                    Using cmd = comm
                        cmd.Parameters.AddRange(listP.ToArray)
                        ' From here Item1 holds affected-row counts, not the receivable number.
                        r.Item1 = cmd.ExecuteNonQuery
                    End Using
                    If r.Item1 > 0 Then
                        objError = "titulos"
                        Dim listT As New List(Of SqlClient.SqlParameter)
                        Dim comm2 As New SqlClient.SqlCommand
                        comm2.CommandText = sqlTit
                        comm2.Connection = ETL.Global.SQLConnect
                        comm2.Transaction = Trans
                        Using cmd = comm2
                            ' One command is reused for each title, with parameters cleared after
                            ' each execute. A title inserting no rows stops the loop with Item1 at
                            ' 0, forcing a rollback. An empty dtTitulos commits the receivable
                            ' alone.
                            For Each dr As DataRow In dtTitulos.Rows
                                dr("ReceberNr") = ReceberNr
                                Dim aCampos() = {"BancoContaNr", "TituloTp", "CTTransacaoNr", "CTJuroMultaNr", "CTDescontoNr", "CTTaxaNr"}
                                For Each ia In aCampos
                                    ' Bank account, title type and accounting numbers come from
                                    ' the order row, which must have these columns.
                                    dr(ia) = drDoc(ia)
                                Next
                                dr("Cadastrado") = drRec("Cadastrado")
                                dr("UserCad") = drRec("UserCad")
                                dr("Abatimento") = 0R
                                dr("OutrosAcrescimos") = 0R
                                For Each C As DataColumn In dtTitulos.Columns
                                    listT.Add(New SqlClient.SqlParameter("@" & C.ColumnName, dr(C)))
                                Next
                                cmd.Parameters.AddRange(listT.ToArray)
                                r.Item1 = cmd.ExecuteNonQuery
                                cmd.Parameters.Clear()
                                listT.Clear()
                                If r.Item1 = 0 Then
                                    r.Item2 = "Não foi possível inserir Titulo(s)"
                                    Exit For
                                End If
                            Next
                        End Using
                    End If
                End If
            Catch ex As Exception
                r.Item1 = 0
                If objError = "receber" Then
                    r.Item2 = "Não foi possível Gerar Contas a Receber"
                Else
                    r.Item2 = "Não foi possível Gerar Título(s) a Receber"
                End If
                r.Item3 = "Pedidos - GeraReceber" & vbCr & ex.Message
            End Try
            ' Commit or rollback depends only on Item1. A failure here replaces any earlier
            ' message with a connection error.
            Try
                If r.Item1 > 0 Then
                    Trans.Commit()
                Else
                    Trans.Rollback()
                End If
            Catch ex As Exception
                r.Item1 = 0
                r.Item2 = "Erro de Conexão com Banco de Dados"
                r.Item3 = ex.Message
            End Try
        End Using
        Return r
    End Function
    Public Shared Function ContarFinanceiro(Trans As SqlClient.SqlTransaction, doc As String) As (Integer, String, String)
        Dim r As (Integer, String, String) = (0, "", "")
        Dim listP As New List(Of SqlClient.SqlParameter)
        Dim strSql = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"}, {0, 0, doc, 1, 0}, listP)
        Try
            Dim comm As New SqlClient.SqlCommand
            comm.CommandText = strSql
            comm.Connection = ETL.Global.SQLConnect
            comm.Transaction = Trans
            Using cmd = comm
                cmd.Parameters.AddRange(listP.ToArray)
                cmd.ExecuteNonQuery()
                Dim o = cmd.Parameters("@Contador").Value
                If o Is Nothing Then
                    r.Item2 = "Falha na contagem de Produto."
                Else
                    r.Item1 = o
                End If
            End Using
        Catch ex As Exception
            r.Item2 = "Não foi possível Contar " & doc
            r.Item3 = "Pedidos - ContarFinanceiro" & vbCr & ex.Message
        End Try
        Return r
    End Function
    ''' <summary>
    ''' Each checked item must be a DataRowView. Column 1 values are formatted and joined with ",",
    ''' and column 0 values with ", ". With fmtLike "'{0}'" and items (10,"A"), (20,"B"), the result
    ''' is ("'A','B'", "'10', '20'"). With nothing checked, both strings are empty.
    ''' </summary>
    Public Shared Function ListCheckQueryLike(sender As CheckedListBox, fmtLike As String) As (String, String)
        Dim ite = From I In sender.CheckedItems Select CType(I, DataRowView)
        Dim oListI = (From I In ite Select String.Format(fmtLike, I.Item(1))).ToList
        Dim vLikeI As String = String.Join(",", oListI)
        Dim oListF = (From I In ite Select String.Format(fmtLike, I.Item(0))).ToList
        Dim vLikeF As String = String.Join(", ", oListF)
        Return (vLikeI, vLikeF)
    End Function
    ''' <summary>
    ''' Chave needs at least six characters, or Substring throws.
    ''' </summary>
    Public Shared Function CompareNFeData(Chave As String, DataCompare As Date) As (Boolean, String)
        Dim r As (Boolean, String) = (False, "")
        ' Characters 2-3 of the key are compared as the two-digit year and 4-5 as the month. For
        ' example, key "xx2403…" against a date in March 2024 gives "03"&"24" on both sides, so the
        ' result is True.
        Dim aaChave = Chave.Substring(2, 2)
        Dim mmChave = Chave.Substring(4, 2)
        ' aaaaChave is the four-digit year, parsed with CDate under the current culture. It is used
        ' only in the message.
        Dim aaaaChave = CDate("01/" & mmChave & "/" & aaChave).ToString("yyyy")
        Dim aaData = DataCompare.ToString("yy")
        Dim mmData = DataCompare.ToString("MM")
        r.Item1 = mmData & aaData = mmChave & aaChave
        ' The message shows the month and four-digit year taken from the key, such as "03/2024".
        If r.Item1 = False Then
            r.Item2 = $"Mês/Ano da Chave deve ser: {mmChave}/{aaaaChave}"
        End If
        Return r
    End Function

    ''' <summary>
    ''' Tag markers in each control's insert attribute choose its role. ".dr-" or ".dc-" controls
    ''' form the match condition, and ".dc+" controls plus ".u+" audit controls are updated on a
    ''' match. Otherwise all Ctrls plus ".u-" audit controls are inserted. Parameters are @ plus the
    ''' control name, covering every control in Ctrls and Audit.
    ''' </summary>
    Public Shared Function InsertDocRef(Ctrls As IEnumerable(Of Control), Audit As IEnumerable(Of Control)) As (Integer, String, String)
        Dim r2 As (Integer, String, String) = (0, "", "")
        Dim listp As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Ctrls.Concat(Audit), listp, False)
        Dim auditIns = Audit.Where(Function(C) OForm.XETag.Attribute(C, "insert").Contains(".u-"))
        Dim oColumns = Ctrls.Concat(auditIns).Select(Function(X) OForm.XETag.AliasIns(X)).ToList
        Dim insInto = String.Format("Insert Into PedidoDocRef ({0}) Values(", String.Join(",", oColumns))
        Dim oParams = Ctrls.Concat(auditIns).Select(Function(X) String.Format("@{0}", X.Name)).ToList
        Dim insValues = String.Format("{0})", String.Join(",", oParams))
        Dim cfgDocs As String() = {".dr-", ".dc-"}
        Dim oWhereDoc = Ctrls.Where(Function(C) cfgDocs.Any(Function(item) OForm.XETag.Attribute(C, "insert").Contains(item))).
            Select(Function(C) String.Format("{0}=@{1}", OForm.XETag.AliasIns(C), C.Name)).ToList
        ' At least one key control is needed, since an empty list leaves a bare Where and the
        ' statement fails into the generic catch.
        Dim sqlWhere = String.Format("Where {0}", String.Join(" And ", oWhereDoc))
        Dim auditUpd = Audit.Where(Function(C) OForm.XETag.Attribute(C, "insert").Contains(".u+"))
        Dim collUpd = Ctrls.Where(Function(C) OForm.XETag.Attribute(C, "insert").Contains(".dc+")).Concat(auditUpd)
        Dim oSets = collUpd.Select(Function(C) String.Format("{0}=@{1}", OForm.XETag.AliasIns(C), C.Name)).ToList
        Dim sqlUpd = String.Format("Update PedidoDocRef Set {0}", String.Join(",", oSets))
        ' Example: "If Exists(Select 1 From PedidoDocRef Where A=@a) Update PedidoDocRef Set B=@b
        ' Where A=@a else Insert Into PedidoDocRef (A,B) Values(@a,@b)".
        Dim strSql = String.Format("If Exists(Select 1 From PedidoDocRef {0}) {1} {2} else {3}{4}", sqlWhere, sqlUpd, sqlWhere, insInto, insValues)
        Using Trans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Try
                Dim cmd As New SqlClient.SqlCommand
                cmd.CommandText = strSql
                cmd.Connection = ETL.Global.SQLConnect
                cmd.Transaction = Trans
                Using comm = cmd
                    comm.Parameters.AddRange(listp.ToArray)
                    r2.Item1 = comm.ExecuteNonQuery
                    ' Zero affected rows from the branch taken counts as failure and is rolled
                    ' back with the user message. Other exceptions also return the SQL text in
                    ' Item3.
                    If r2.Item1 = 0 Then
                        Throw New AGEClass.DataException("Não foi possível gravar Documento")
                    End If
                End Using
                Trans.Commit()
            Catch ex2 As AGEClass.DataException
                Trans.Rollback()
                r2.Item1 = 0
                r2.Item2 = ex2.Message
            Catch ex As Exception
                Trans.Rollback()
                r2.Item1 = 0
                r2.Item2 = "Não foi possível gravar Documento"
                r2.Item3 = String.Format("{0}{1}{2}", ex.Message, vbCr, strSql)
            End Try
        End Using
        Return r2
    End Function
    ''' <summary>
    ''' Every control in Ctrls joins the match condition with And, so all of them must identify the
    ''' row. Deleting zero rows is treated as failure and rolled back.
    ''' </summary>
    Public Shared Function DeleteDocRef(Ctrls As IEnumerable(Of Control)) As (Integer, String, String)
        Dim r2 As (Integer, String, String) = (0, "", "")
        Dim listp As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Ctrls, listp, False)
        Dim oWhereDoc = Ctrls.Select(Function(C) String.Format("{0}=@{1}", OForm.XETag.AliasIns(C), C.Name)).ToList
        Dim sqlWhere = String.Format("Where {0}", String.Join(" And ", oWhereDoc))
        Dim strSql = String.Format("Delete From PedidoDocRef {0}", sqlWhere)
        Using Trans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Try
                Dim cmd As New SqlClient.SqlCommand
                cmd.CommandText = strSql
                cmd.Connection = ETL.Global.SQLConnect
                cmd.Transaction = Trans
                Using comm = cmd
                    comm.Parameters.AddRange(listp.ToArray)
                    r2.Item1 = comm.ExecuteNonQuery
                    If r2.Item1 = 0 Then
                        Throw New AGEClass.DataException("Não foi possível excluir Documento")
                    End If
                End Using
                Trans.Commit()
            Catch ex2 As AGEClass.DataException
                Trans.Rollback()
                r2.Item1 = 0
                r2.Item2 = ex2.Message
            Catch ex As Exception
                Trans.Rollback()
                r2.Item1 = 0
                r2.Item2 = "Não foi possível excluir Documento"
                r2.Item3 = String.Format("{0}{1}{2}", ex.Message, vbCr, strSql)
            End Try
        End Using
        Return r2
    End Function
    Public Shared Function StatusFiscal(GrupoStatus As Control, Status As Control) As Boolean
        ' Status text is formatted as three digits and searched within the group's text; for
        ' example, "5" becomes "005". Non-numeric Status text makes CDec throw.
        Return GrupoStatus.Text.Contains(String.Format("{0:000}", CDec(Status.Text)))
    End Function
    ''' <summary>
    ''' Gathers TextBox and Label controls whose tag matches valor and is ready only when none is
    ''' empty; no matching controls counts as ready. With foco set, it names and focuses the first
    ''' empty one.
    ''' </summary>
    Public Shared Function GetEventoPronto(root As IEnumerable(Of Control), tag As String, valor As String, foco As Boolean) As Boolean
        Dim oCtrls = OForm.XETag.ControlsEntry(root, New List(Of Control), {"TextBox", "Label"}, tag, {valor}, "[")
        Dim pronto = oCtrls.All(Function(X) X.Text <> "")
        If Not pronto Then
            If foco Then
                Dim first = oCtrls.FirstOrDefault(Function(X) X.Text = "")
                MessageBox.Show("Necessário informar.", OForm.XETag.Caption(first), MessageBoxButtons.OK, MessageBoxIcon.None)
                AGEControls.SetFocusFound(first)
            End If
        End If
        Return pronto
    End Function
    ''' <summary>
    ''' A loginVendedor of 0 means no salesperson login, so both fields stay editable. Otherwise
    ''' they are locked and filled from the login. F must contain VendedorNr and Vendedor, plus
    ''' LogVendedor when a login is set.
    ''' </summary>
    Public Shared Sub CheckLoginVendedor(F As Control)
        Dim txVend = F.Controls.Find("VendedorNr", True).FirstOrDefault
        Dim txNome = F.Controls.Find("Vendedor", True).FirstOrDefault
        Dim txLog = F.Controls.Find("LogVendedor", True).FirstOrDefault
        Dim chk As Boolean = AGEDeclares.loginVendedor = 0
        txVend.Enabled = chk
        txNome.Enabled = chk
        If chk = False Then
            txVend.Text = AGEDeclares.loginVendedor
            txNome.Text = AGEDeclares.loginNomeCurto
            txLog.Text = AGEDeclares.loginVendedor
        End If
    End Sub
End Class
