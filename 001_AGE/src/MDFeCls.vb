' Handles deletion for the MDF-e form: the whole manifest, document rows, loading-municipality and
' route rows, and unit nodes in the TVUnidades tree, keeping the database, the dtDocs table, the
' grids and the tree in step. Database statements run only when the MDFeNr control has text;
' otherwise only in-memory rows and nodes change. Most filters come from WPKMDFe, built from the
' PVendaNr, Serie and MDFeNr controls. Row and node deletions first require CondicaoCarteira,
' while whole-manifest deletion instead requires status Carteira or Rejeitado. UFSCarregamento
' fills the loading grid from dtDocs, and the tree handlers keep TVUnidades expanded.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class MDFe
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True on every path, so callers learn nothing from the result. A level 1 node deletes
    ''' its MDFeUnidCarga rows and then its MDFeUnidTransp row; deeper nodes delete a single
    ''' MDFeUnidCarga row. The node leaves the tree only when the database reports affected rows, so
    ''' with an empty MDFeNr it stays.
    ''' </summary>
    Private Function TVUDeleteNode() As Boolean
        ' The node's Tag must hold an XML element string with ItemDoc, ITTrans and ITCarga
        ' attributes. It is parsed before the guards run, when SelectedNode is Nothing it is left
        ' as Nothing.
        Dim tagXml As XElement = If(TVUnidades.SelectedNode Is Nothing, Nothing, New XElement(XElement.Parse(TVUnidades.SelectedNode.Tag.ToString())))
        Dim sql As String = ""
        Dim affected As Integer = 0
        Dim params As New List(Of SqlParameter)
        ' Cases are tested top to bottom and the first true one wins, so root nodes and failed
        ' CondicaoCarteira return before the confirmation prompt is shown.
        Select Case True
            Case TVUnidades.SelectedNode Is Nothing
                Return True
            Case TVUnidades.SelectedNode.Level = 0
                Return True
            Case Not CondicaoCarteira()
                Return True
            Case MessageBox.Show("Confirma a exclusão da Unidade?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No
                Return True
            Case TVUnidades.SelectedNode.Level = 1
                ' An empty ITTrans leaves sql empty, so no statement runs and the node is kept.
                If tagXml.Attribute("ITTrans").Value <> "" Then
                    ' Both statements share one command, separated by vbCr. Cargo rows for the
                    ' transport unit go first, and ExecuteNonQuery returns the combined row count
                    ' of both.
                    sql = "Delete From MDFeUnidCarga" & WPKMDFe() & " And ItemDoc=@ItemDoc And ItemTransp=@ITTrans" & vbCr & "Delete From MDFeUnidTransp" & WPKMDFe() & " And ItemDoc=@ItemDoc And Item=@ITTrans"
                    params.Add(New SqlParameter("@ItemDoc", tagXml.Attribute("ItemDoc").Value))
                    params.Add(New SqlParameter("@ITTrans", tagXml.Attribute("ITTrans").Value))
                End If
            Case Else
                If tagXml.Attribute("ITCarga").Value <> "" Then
                    sql = "Delete From MDFeUnidCarga" & WPKMDFe() & " And ItemDoc=@ItemDoc And ItemTransp=@ITTrans And Item=@ITCarga"
                    params.Add(New SqlParameter("@ItemDoc", tagXml.Attribute("ItemDoc").Value))
                    params.Add(New SqlParameter("@ITTrans", tagXml.Attribute("ITTrans").Value))
                    params.Add(New SqlParameter("@ITCarga", tagXml.Attribute("ITCarga").Value))
                End If
        End Select
        ' Both conditions are plain strings, so the non-short-circuit And has no side effects
        ' here.
        If Me.Controls("MDFeNr").Text <> "" And sql <> "" Then
            Using cmd As New SqlCommand With {.CommandText = sql, .Connection = ETL.[Global].SQLConnect}
                Try
                    cmd.Parameters.AddRange(params.ToArray())
                    affected = cmd.ExecuteNonQuery()
                Catch ex As Exception
                    ' Resetting to 0 keeps the node in the tree after a failed delete.
                    affected = 0
                    MessageBox.Show("Não foi possível excluir Unidade.", Text, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                End Try
            End Using
        End If
        If affected > 0 Then TVUnidades.SelectedNode.Remove()
        Return True
    End Function

    ''' <summary>
    ''' For a saved manifest every step runs in one transaction, and each step runs only if the
    ''' previous one affected rows. The steps are: delete units and the document, delete the
    ''' unloading municipality if no other document uses it, unlink the sales order, and rewrite the
    ''' MDFe totals. The transaction commits only when the last step reports rows, otherwise it
    ''' rolls back, shows msg and calls CancelInput(True).
    ''' </summary>
    Private Sub DelRowDoc(dgr As DataGridViewRow)
        Select Case True
            Case Not CondicaoCarteira()
                Return
            Case dtDocs.Rows.Count = 0
                Return
        End Select
        With dgr.DataGridView
            Dim affected As Integer = 1
            Dim msg As String = ""
            If Me.Controls("MDFeNr").Text <> "" Then
                Dim sql As String = "Delete From MDFeUnidCarga" & WPKMDFe() & " And ItemDoc=@ItemDoc" & vbCr & "Delete From MDFeUnidTransp" & WPKMDFe() & " And ItemDoc=@ItemDoc" & vbCr & "Delete From MDFeDocs" & WPKMDFe() & " And Item=@ItemDoc"
                Using trans As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction()
                    Using cmd As New SqlCommand With {.CommandText = sql, .Connection = ETL.[Global].SQLConnect, .Transaction = trans}
                        Try
                            cmd.Parameters.AddWithValue("@ItemDoc", dgr.Cells("ItemDoc").Value)
                            ' The count covers all three statements, so a document with no units
                            ' still yields 1 from its MDFeDocs row.
                            affected = cmd.ExecuteNonQuery()
                            If affected = 0 Then msg = "Não foi possível excluir Comprovante."
                        Catch ex As Exception
                            msg = "Comprovante" & vbCr & ex.Message
                            affected = 0
                        End Try
                    End Using
                    If affected > 0 Then
                        ' The row being deleted is still in dtDocs here, so a count of 1 means it
                        ' is the last document for that municipality. Example: two documents
                        ' unloading in the same municipality give 2, and the municipality row is
                        ' kept.
                        Dim count As Integer = dtDocs.Select("cMunDescarga='" & dgr.Cells("cMunDescarga").FormattedValue & "'").Count()
                        ' When the count is not 1, affected keeps the positive value from the
                        ' document delete, so the order update still runs.
                        If count = 1 Then
                            sql = "delete from mdfemundescarga " & WPKMDFe() & " And cMunDescarga=@cMunDescarga"
                            Using cmd As New SqlCommand With {.CommandText = sql, .Connection = ETL.[Global].SQLConnect, .Transaction = trans}
                                Try
                                    cmd.Parameters.AddWithValue("@cMunDescarga", If(CStr(dgr.Cells("cMunDescarga").FormattedValue), ""))
                                    affected = cmd.ExecuteNonQuery()
                                    If affected = 0 Then msg = "Não foi possível excluir Município Descarga."
                                Catch ex As Exception
                                    msg = "Município Descarga" & vbCr & ex.Message
                                    affected = 0
                                End Try
                            End Using
                        End If
                        If affected > 0 Then
                            ' The order is matched on the form's PVendaNr and on the row's Serie
                            ' and PedidoNr cells, and Entregue becomes NULL.
                            Dim sqlPedido As String = "UPDate PedidoVenda Set SerieMDFe=Null,MDFeNr=Null,Entregue=NULL Where PVendaNr=" & Aplicacao.DBNumber(Me.Controls("PVendaNr").Text) & " And Serie=@Serie And PedidoNr=" & Aplicacao.DBNumber(dgr.Cells("PedidoNr").FormattedValue)
                            Using cmd As New SqlCommand With {.CommandText = sqlPedido, .Connection = ETL.[Global].SQLConnect, .Transaction = trans}
                                Try
                                    cmd.Parameters.AddWithValue("@Serie", If(CStr(dgr.Cells("Serie").FormattedValue), ""))
                                    affected = cmd.ExecuteNonQuery()
                                    If affected = 0 Then msg = "Não foi possível atualizar Pedido."
                                Catch ex As Exception
                                    msg = "Atualizar Pedido" & vbCr & ex.Message
                                    affected = 0
                                End Try
                            End Using
                            ' The row is removed and calcTotais is run before the totals update so
                            ' that the total controls already reflect the removal when their
                            ' values are read into parameters.
                            If affected > 0 Then
                                Dim dr As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
                                Dim itemDoc As String = dr("ItemDoc").ToString()
                                dtDocs.Rows.Remove(dr)
                                calcTotais()
                                ' Find with searchAllChildren False looks only at top-level nodes,
                                ' whose keys are expected to be the document's ItemDoc.
                                Dim node As TreeNode = TVUnidades.Nodes.Find(itemDoc, False).FirstOrDefault()
                                If node IsNot Nothing Then node.Remove()
                                Dim keyParams As New List(Of SqlParameter)
                                Dim whereSql As String = KeyWhere(keyParams)
                                ' The totals statement gets @qDocs, @qCarga and @vCarga only from
                                ' the parameters built from these selected controls.
                                Dim ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control)(), "notify", False, New String() {".tt."})
                                Dim totParams As New List(Of SqlParameter)
                                DBSQL.Funcs.CtrlsParameters(ctrls, totParams, False)
                                Dim sqlTotais As String = "UPDate MDFe Set qDocs=@qDocs,qCarga=@qCarga,vCarga=@vCarga" & whereSql
                                Using cmd As New SqlCommand With {.CommandText = sqlTotais, .Connection = ETL.[Global].SQLConnect, .Transaction = trans}
                                    Try
                                        cmd.Parameters.AddRange(keyParams.Concat(totParams).ToArray())
                                        affected = cmd.ExecuteNonQuery()
                                        If affected = 0 Then msg = "Não foi possível atualizar MDFe Totais."
                                    Catch ex As Exception
                                        msg = "MDFe Totais" & vbCr & ex.Message
                                        affected = 0
                                    End Try
                                End Using
                            End If
                        End If
                    End If
                    ' A failure in the totals step comes after dtDocs, the totals and the tree
                    ' have already been changed in memory; CancelInput(True) follows the rollback.
                    If affected > 0 Then
                        trans.Commit()
                    Else
                        trans.Rollback()
                        If msg <> "" Then MessageBox.Show(msg, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                        CancelInput(True)
                    End If
                End Using
            Else
                ' Unsaved manifest: the tree node, the dtDocs row and the totals change only in
                ' memory.
                Dim rw As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
                Dim tn As TreeNode = TVUnidades.Nodes.Find(CStr(rw("ItemDoc")), False).FirstOrDefault()
                If tn IsNot Nothing Then tn.Remove()
                dtDocs.Rows.Remove(rw)
                calcTotais()
                If dtDocs.Rows.Count > 0 Then FGrade.Focus()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns True when there is no active control or it is not exactly a TextBox, because the
    ''' GetType comparison excludes subclasses. A rejected TextBox gets its text reset to the value
    ''' in its "tag" attribute, and an accepted one has its error marker cleared.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim ok As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType() Is GetType(TextBox)
                ok = OForm.Funcs.VDActiveControl(CType(Me.ActiveControl, TextBox))
                If ok Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
                End If
        End Select
        Return ok
    End Function

    ''' <summary>
    ''' Returns the total rows affected by the delete batch, or 0 when blocked, cancelled or failed.
    ''' The result tuple carries the count, the message shown to the user and technical detail that
    ''' is written to the log only when present.
    ''' </summary>
    Private Function DeleteForm() As Integer
        Dim result As (Integer, String, String)
        Dim keyCtrls As List(Of Control)
        Dim params As List(Of SqlParameter)
        Dim sb As StringBuilder
        Select Case True
            Case clsAcesso.Excluir = 0
                Return 0
            Case Not DBSQL.Funcs.CheckConnect()
                Return 0
            Case Not VDActiveControl()
                Return 0
            Case Me.Controls("MDFeNr").Text = ""
                Return 0
            ' The Status text must be numeric, because it passes through CDec and CInt before the
            ' enum cast. Any status other than Carteira or Rejeitado blocks the deletion and shows
            ' StatusD.
            Case Not {AGEMDFe.Retorno.Carteira, AGEMDFe.Retorno.Rejeitado}.Contains(CType(CInt(CDec(Me.Controls("dkNFe").Controls("Status").Text)), AGEMDFe.Retorno))
                MessageBox.Show(String.Format("MDF-e com status {0}.{1}{2}Exclusão bloqueada!", Me.Controls("dkNFe").Controls("StatusD").Text, vbCr, vbCr), "Exclusão MDF-e", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return 0
            Case Else
                result = (0, "", "")
                If MessageBox.Show("Deseja realmente excluir o MDF-e?", "Exclusão MDF-e", MessageBoxButtons.YesNo) = DialogResult.No Then
                    Me.Controls("MDFeNr").Focus()
                    Return result.Item1
                End If
                ' The batch refers to @PVendaNr, @Serie and @MDFeNr, which come only from these
                ' three controls.
                keyCtrls = New List(Of Control) From {Me.Controls("PVendaNr"), Me.Controls("Serie"), Me.Controls("MDFeNr")}
                params = New List(Of SqlParameter)
                DBSQL.Funcs.CtrlsParameters(keyCtrls, params, False)
                sb = New StringBuilder(1024)
                With sb
                    ' Every child table is cleared before the MDFe header row, and the whole batch
                    ' runs as one command inside a single transaction.
                    .AppendLine("Delete From MDFeCIOT Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFeCondutor Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFeContratante Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFeDocs Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFeEventos Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFeLacres Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFeMunCarrega Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFeMunDescarga Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFePercurso Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFeReboque Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFeSeguro Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFeUnidCarga Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFeUnidTransp Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFeValePedagio Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    .AppendLine("Delete From MDFe Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr;")
                    ' Sales orders are matched by PVendaNr, SerieMDFe and MDFeNr. This
                    ' clears Entregue to 0, whereas deleting a single document sets it to NULL.
                    .AppendLine("Update PedidoVenda set MDFeNr=NULL,SerieMDFe=NULL,Entregue=0 where PVendaNr=@PVendaNr and SerieMDFe=@Serie and MDFeNr=@MDFeNr;")
                End With
                Try
                    ' The outer Try catches failures opening the transaction and reports them as a
                    ' connection problem, logging the detail.
                    Using trans As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction()
                        Try
                            Using cmd As New SqlCommand With {.CommandText = sb.ToString(), .Connection = ETL.[Global].SQLConnect, .Transaction = trans}
                                cmd.Parameters.AddRange(params.ToArray())
                                ' Zero means nothing was deleted or updated in any table. The
                                ' DataException routes that case to a rollback with its own
                                ' message and no log entry.
                                result.Item1 = cmd.ExecuteNonQuery()
                                If result.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível excluir MDF-e")
                            End Using
                            trans.Commit()
                            result.Item2 = "MDFe excluído"
                        Catch dataEx As AGEClass.DataException
                            trans.Rollback()
                            result.Item1 = 0
                            result.Item2 = dataEx.Message
                        Catch ex As Exception
                            trans.Rollback()
                            result.Item1 = 0
                            result.Item2 = "Não foi possível excluir MDF-e"
                            result.Item3 = ex.Message
                        End Try
                    End Using
                Catch connEx As Exception
                    result.Item1 = 0
                    result.Item2 = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
                    result.Item3 = String.Format("{0}-DelteForm{1}{2}", Me.Name, vbCr, connEx.Message)
                End Try
                ' The message is also shown on success, with the text "MDFe excluído".
                If result.Item2 <> "" Then MessageBox.Show(result.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                If result.Item3 <> "" Then DGCodes.AGESaveLog(String.Format("{0}-DeleteForm", Me.Name), result.Item2, result.Item3)
                ' Success resets the form through CancelInput(True), and any other outcome returns
                ' focus to MDFeNr.
                If result.Item1 > 0 Then
                    CancelInput(True)
                Else
                    Me.Controls("MDFeNr").Focus()
                End If
                Return result.Item1
        End Select
    End Function

    ''' <summary>
    ''' A row with an empty Item is ignored. The connection check runs even when the manifest is
    ''' unsaved. An empty first element from DeleteRow means success.
    ''' </summary>
    Private Sub DelRowCarregamento(dgr As DataGridViewRow)
        Select Case True
            Case Not CondicaoCarteira()
                Return
            Case dgr.Cells("Item").FormattedValue = ""
                Return
            Case Not DBSQL.Funcs.CheckConnect()
                Return
        End Select
        With dgr.DataGridView
            If Me.Controls("MDFeNr").Text <> "" Then
                Dim sql = "Delete From MDFeMunCarrega " & WPKMDFe() & " And Item=@Item"
                Dim rows As New ArrayList
                Dim res As (String, String) = ("", "")
                res = DBSQL.Funcs.DeleteRow(rows, CStr(sql), New List(Of SqlParameter) From {New SqlParameter("@Item", dgr.Cells("Item").Value)})
                If res.Item1 = "" Then
                    ' A blank row is added after each removal, so the grid keeps the same number
                    ' of rows.
                    .Rows.Remove(dgr)
                    .Rows.Add()
                Else
                    ' The error is prefixed with the row's municipality so the user can see which
                    ' row failed.
                    res.Item1 = "Município.: " & dgr.Cells("MUNIBGEC").FormattedValue & vbCr & res.Item1
                    MessageBox.Show(res.Item1, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                End If
            Else
                .Rows.Remove(dgr)
                .Rows.Add()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Mirrors DelRowCarregamento for the route grid, keyed by the ITDescarrega cell and reporting
    ''' errors under the row's UF.
    ''' </summary>
    Private Sub DelRowPercurso(dgr As DataGridViewRow)
        Select Case True
            Case Not CondicaoCarteira()
                Return
            Case dgr.Cells("ITDescarrega").FormattedValue = ""
                Return
            Case Not DBSQL.Funcs.CheckConnect()
                Return
        End Select
        With dgr.DataGridView
            If Me.Controls("MDFeNr").Text <> "" Then
                Dim sql = "Delete From MDFePercurso " & WPKMDFe() & " And Item=@Item"
                Dim rows As New ArrayList
                Dim res As (String, String) = ("", "")
                res = DBSQL.Funcs.DeleteRow(rows, CStr(sql), New List(Of SqlParameter) From {New SqlParameter("@Item", dgr.Cells("ITDescarrega").Value)})
                If res.Item1 = "" Then
                    .Rows.Remove(dgr)
                    .Rows.Add()
                Else
                    res.Item1 = "UF.: " & dgr.Cells("UFPer").FormattedValue & vbCr & res.Item1
                    MessageBox.Show(res.Item1, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                End If
            Else
                .Rows.Remove(dgr)
                .Rows.Add()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns a filter with a leading space, which callers extend with " And ...". Numbers go
    ''' through DBNumber, and Serie is quoted with single quotes doubled, so a series O'1 becomes
    ''' 'O''1'.
    ''' </summary>
    Private Function WPKMDFe() As String
        Return " Where PVendaNr=" & OForm.Funcs.DBNumber(Me.Controls("PVendaNr")) & " And Serie='" & Me.Controls("Serie").Text.Replace("'", "''") & "' And MDFeNr=" & OForm.Funcs.DBNumber(Me.Controls("MDFeNr"))
    End Function

    Private Sub UFSCarregamento()
        Dim fg As MeGrid.Grid = CType(Me.Controls("dkCarregamento").Controls("fgCarregamento"), MeGrid.Grid)
        With fg
            Dim idx As Integer = 0
            For Each dr As DataRow In dtDocs.Rows
                ' String.Concat turns Nothing or DBNull into an empty string, so the comparison
                ' works on empty cells. Rows written earlier in this loop are counted too, so
                ' documents in municipalities A, A, B fill row 0 with A and row 1 with B, Item 2.
                Dim n As Integer = (From r In fg.Rows Select CType(r, DataGridViewRow)).Where(Function(row) String.Concat(row.Cells("MunIBGEC").Value) = String.Concat(dr("MunIbgec"))).Count()
                If n = 0 Then
                    ' Rows are written by index, so the grid must already hold at least as many
                    ' rows as distinct new municipalities.
                    .Rows(idx).Cells("UFC").Value = dr("UFC")
                    .Rows(idx).Cells("Municipioc").Value = dr("Municipioc")
                    .Rows(idx).Cells("MunIBGEC").Value = dr("MunIbgec")
                    .Rows(idx).Cells("Item").Value = idx + 1
                    idx += 1
                End If
            Next
            OForm.Controls.ClearControls(Me.Controls("dkCarregamento").Controls.OfType(Of Control)())
        End With
    End Sub

    Private Sub TVUBeforeCollapse(sender As Object, e As TreeViewCancelEventArgs)
        ' Cancelling every collapse keeps all nodes of TVUnidades expanded.
        e.Cancel = True
    End Sub

    Private Sub TVUFocus(sender As Object, e As EventArgs)
        If TVUnidades.Nodes.Count > 0 Then
            Dim node As TreeNode = TVUnidades.SelectedNode
            ' Replays the before-select handling for the current selection, which may be Nothing,
            ' with action Unknown.
            TVUBeforeSelect(sender, New TreeViewCancelEventArgs(node, False, TreeViewAction.Unknown))
        Else
            ' An empty tree disables the units panel and resets its header text.
            Me.Controls("dkUnidades").Enabled = False
            Me.Controls("dkUnidades").Controls("HUnidades").Text = "Unidades"
        End If
    End Sub

End Class
