' Manages the order rows of a load sheet (romaneio): removing an order, moving it up or down,
' saving footer edits, switching panels, loading the product view and filtering the order grid.
' Database changes run on SQLConnect inside a transaction. The in-memory dtPedidos row is changed
' only after the commit, and CalcFreteCusto then recomputes totals. Failures go into a (reg,
' msgErr, msgLog) tuple: msgErr is shown to the user and msgLog goes to DGCodes.AGESaveLog.
' ShowControl reads window handles from button tags, which is the form SetHandleButtons converts
' the control names into, so SetHandleButtons must run first.
Imports System.Data.SqlClient
Imports MeGrid.Grid
Imports ETL
Imports ETL.Models
Imports Galdenix
Imports AGE.AGEClass
Imports LandeDor

Partial Public Class Romaneios
    Inherits Form

    ''' <summary>
    ''' Grid bound to the order rows; the move, edit and filter methods all act on its current row
    ''' or cell.
    ''' </summary>
    Dim FGrade As MeGrid.Grid

    ''' <summary>
    ''' Removes the order bound to the given grid row, after checking that the cargo is not
    ''' released, that the order is not the only one left, and that the user confirms.
    ''' </summary>
    Private Sub RemoveRowPedido(dgr As DataGridViewRow)
        ' Does nothing until dtPedidos has been built with its PedidoNr column.
        If Not dtPedidos.Columns.Contains("PedidoNr") Then Return

        If Status.Liberado Then
            MessageBox.Show($"Romaneio com Liberação de Carga{vbCr}Remoção de Pedido Bloqueada", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' A romaneio must keep at least one order, so removing the last one is refused and the
        ' user is told to delete the romaneio instead.
        If dtPedidos.Rows.Count = 1 Then
            MessageBox.Show($"Romaneio possuí somente 1 Pedido{vbCr}Necessário excluir o Romaneio", "Remover Pedido de Romaneio", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If MessageBox.Show($"Confirma remoção do Pedido?", "Remover Pedido de Romaneio", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then Return

        Dim dr As DataRow = DirectCast(dgr.DataBoundItem, DataRowView).Row

        Dim res As (reg As Integer, msgErr As String, msgLog As String) = (0, "", "")

        ' Only a mounted romaneio has the link stored in PedidoVenda, so only then is the database
        ' cleared; otherwise the row is dropped from memory alone.
        If Status.Montado Then
            Dim lsPar As New List(Of SqlParameter) From {
                New SqlParameter("@Serie", dr("Serie")),
                New SqlParameter("@PedidoNr", dr("PedidoNr"))
            }

            Dim updt As String = "UpDate PedidoVenda Set SerieRomaneio=Null, Romaneio=Null Where Serie=@Serie And PedidoNr=@PedidoNr"

            Using sqlTR As SqlTransaction = SQLConnect.BeginTransaction()
                Try
                    Using cmd As New SqlCommand With {.CommandText = updt, .Connection = SQLConnect, .Transaction = sqlTR}
                        With cmd
                            .Parameters.AddRange(lsPar.ToArray)

                            res.reg = .ExecuteNonQuery
                            ' Zero affected rows counts as a failure, so the DataException catch
                            ' rolls back and its message is shown.
                            If res.reg = 0 Then Throw New AGEClass.DataException("Não foi possível remover Pedido")
                        End With
                    End Using

                    sqlTR.Commit()

                    ' The row leaves dtPedidos only after the commit, so the grid never loses an
                    ' order that the database still links.
                    dtPedidos.Rows.Remove(dr)
                Catch exData As AGEClass.DataException
                    sqlTR.Rollback()
                    res.reg = 0
                    res.msgErr = exData.Message
                Catch ex As Exception
                    sqlTR.Rollback()
                    res.reg = 0
                    res.msgErr = "Não foi possível remover Pedido"
                    res.msgLog = ex.Message
                End Try
            End Using

            If res.msgErr <> "" Then
                MessageBox.Show(res.msgErr, "Remover Pedido de Romaneio", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            If res.msgLog <> "" Then
                ' The log entry keeps the exception text together with the UPDATE statement that
                ' failed.
                DGCodes.AGESaveLog($"{Me.Name}-RemoveRowPedido", res.msgLog, updt)
            End If
        Else
            dtPedidos.Rows.Remove(dr)
            ' Setting reg to 1 lets the in-memory removal reach the totals recalculation below.
            res.reg = 1
        End If

        ' Totals and the freight footer are recomputed only when a row was actually removed.
        If res.reg > 0 Then
            Call CalcFreteCusto()
        End If
    End Sub

    ''' <summary>
    ''' Moves the current order one position up by swapping the contents of the two DataRows, not
    ''' the rows themselves. A spare row from NewRow, which is never added to the table, holds the
    ''' upper row's values during the swap. Each row then gets its own nRow back, so nRow stays tied
    ''' to the position while the data moves: with nRow 3 above nRow 4, moving the lower order up
    ''' leaves its data in the row whose nRow is 3.
    ''' </summary>
    Private Function MoveUPPedido(sender As Galdenix.Button) As Boolean
        ' The first row cannot move up, so the call ends as a success with no change.
        If FGrade.CurrentRow.Index = 0 Then Return True

        Dim dr As DataRow = DirectCast(FGrade.CurrentRow.DataBoundItem, DataRowView).Row
        Dim drUP As DataRow = DirectCast(FGrade.Rows(FGrade.CurrentRow.Index - 1).DataBoundItem, DataRowView).Row

        Dim rowidr As Integer = dr("nRow")
        Dim rowidUP As Integer = drUP("nRow")

        Dim dtr As DataRow = dr.Table.NewRow
        For Each col As DataColumn In dtr.Table.Columns
            dtr(col.Ordinal) = drUP(col.Ordinal)
        Next

        For Each col As DataColumn In drUP.Table.Columns
            drUP(col.Ordinal) = dr(col.Ordinal)
        Next

        For Each col As DataColumn In dr.Table.Columns
            dr(col.Ordinal) = dtr(col.Ordinal)
        Next

        ' The swap also exchanged nRow, so both rows get their saved positional number back.
        drUP("nRow") = rowidUP
        dr("nRow") = rowidr

        ' Accepting the changes keeps the swap from showing as pending edits on either row.
        dr.AcceptChanges()
        drUP.AcceptChanges()

        FGrade.CurrentRow.Selected = False
        FGrade.Rows(FGrade.CurrentRow.Index - 1).Selected = True

        ' CurrentRow still points at the original index here, so Index - 1 is the row that now
        ' holds the moved data.
        FGrade.CurrentCell = FGrade.Item(FGrade.CurrentCell.ColumnIndex, FGrade.CurrentRow.Index - 1)

        Return True
    End Function

    ''' <summary>
    ''' Mirror of MoveUPPedido, swapping the current row's contents with the row below.
    ''' </summary>
    Private Function MoveDownPedido(sender As Galdenix.Button) As Boolean
        ' The last visible row cannot move down; GetLastRow with no state filter gives its index.
        If FGrade.CurrentRow.Index = FGrade.Rows.GetLastRow(DataGridViewElementStates.None) Then Return True

        Dim dr As DataRow = DirectCast(FGrade.CurrentRow.DataBoundItem, DataRowView).Row
        Dim drDOWN As DataRow = DirectCast(FGrade.Rows(FGrade.CurrentRow.Index + 1).DataBoundItem, DataRowView).Row

        Dim rowidr As Integer = dr("nRow")
        Dim rowidDOWN As Integer = drDOWN("nRow")

        Dim dtr As DataRow = dr.Table.NewRow
        For Each col As DataColumn In dtr.Table.Columns
            dtr(col.Ordinal) = drDOWN(col.Ordinal)
        Next

        For Each col As DataColumn In drDOWN.Table.Columns
            drDOWN(col.Ordinal) = dr(col.Ordinal)
        Next

        For Each col As DataColumn In dr.Table.Columns
            dr(col.Ordinal) = dtr(col.Ordinal)
        Next

        drDOWN("nRow") = rowidDOWN
        dr("nRow") = rowidr

        dr.AcceptChanges()
        drDOWN.AcceptChanges()

        FGrade.CurrentRow.Selected = False
        FGrade.Rows(FGrade.CurrentRow.Index + 1).Selected = True

        FGrade.CurrentCell = FGrade.Item(FGrade.CurrentCell.ColumnIndex, FGrade.CurrentRow.Index + 1)

        Return True
    End Function

    ''' <summary>
    ''' Validates the footer controls, then saves them to PedidoVenda and updates the romaneio with
    ''' UPRomaneio in one transaction. On success the same values are copied into the grid row and
    ''' totals are recomputed.
    ''' </summary>
    Private Function EditRow(sender As Galdenix.Button) As Boolean
        ' Editable columns whose nullvalue attribute is "0" are required, so their footer controls
        ' may not be empty.
        Dim ColsNotNull = From X In ColsEdit Where OGrid.XECol.Attribute(X, "nullvalue") = "0"
        Dim curFocus As String = sender.GoFocus

        SetUSer()

        With Me.Controls("Result").Controls("ResPedidos").Controls("FooPedidos")
            For Each fld As DataGridViewColumn In ColsNotNull
                If .Controls(fld.Name).Text = "" Then
                    MessageBox.Show($"Necessário informar {OForm.XETag.Caption(.Controls(fld.Name))}", "Validação de Dados", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    ' Focus goes to the first empty required control, and the method returns
                    ' without saving.
                    sender.GoFocus = CStr(.Controls(fld.Name).Handle)
                    Return True
                End If
            Next

            ' The SET list is built from the footer controls matched by "PED" plus the Dialog
            ' controls matched by ".u+", one column=@parameter pair each.
            Dim ctrls = OForm.Controls.SelectCtrls(.Controls.OfType(Of Control), "insert", False, "PED")
            With Me.Controls("Dialog")
                ctrls = ctrls.Concat(OForm.Controls.SelectCtrls(.Controls.OfType(Of Control), "insert", False, ".u+"))
            End With
            Dim upts = (From X In ctrls Select $"{X.Name}=@{X.Name}").ToList
            Dim updt As String = $"UpDate PedidoVenda Set {String.Join(",", upts)} Where Serie=@Serie And PedidoNr=@PedidoNr"

            Dim lsPar As New List(Of SqlParameter)
            DBSQL.Funcs.CtrlsParameters(ctrls, lsPar, False)
            ' Serie is taken from the cell's formatted text, while PedidoNr uses the raw cell
            ' value.
            lsPar.Add(New SqlParameter("@Serie", FGrade.CurrentRow.Cells("Serie").FormattedValue))
            lsPar.Add(New SqlParameter("@PedidoNr", FGrade.CurrentRow.Cells("PedidoNr").Value))

            Dim res As (reg As Integer, msgErr As String, msgLog As String) = (0, "", "")

            Using sqlTR As SqlTransaction = SQLConnect.BeginTransaction()
                Try
                    Using cmd As New SqlCommand With {.CommandText = updt, .Connection = SQLConnect, .Transaction = sqlTR}
                        With cmd
                            .Parameters.AddRange(lsPar.ToArray)

                            res.reg = .ExecuteNonQuery
                            If res.reg = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Pedido")
                        End With
                    End Using

                    ' UPRomaneio replaces the whole tuple; a reg of 0 from it rolls back the order
                    ' update as well.
                    res = UPRomaneio(sqlTR)

                    If res.reg = 0 Then Throw New AGEClass.OutException(res.msgErr)

                    sqlTR.Commit()
                Catch exOut As AGEClass.OutException
                    sqlTR.Rollback()
                Catch exData As AGEClass.DataException
                    sqlTR.Rollback()
                    res.reg = 0
                    res.msgErr = exData.Message
                Catch ex As Exception
                    sqlTR.Rollback()
                    res.reg = 0
                    res.msgErr = "Não foi possível atualizar Pedido"
                    res.msgLog = ex.Message
                End Try
            End Using

            ' The grid row is changed only after a committed save, so it never shows values the
            ' database rejected.
            If res.reg > 0 Then
                Dim dr As DataRow = DirectCast(FGrade.CurrentRow.DataBoundItem, DataRowView).Row

                For Each fld As DataGridViewColumn In ColsEdit
                    dr(fld.Name) = OForm.XETag.DbValue(.Controls(fld.Name))
                Next

                Call CalcFreteCusto()
            End If

            If res.msgErr <> "" Then
                MessageBox.Show(res.msgErr, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If

            If res.msgLog <> "" Then
                DGCodes.AGESaveLog($"{Me.Name}-EditRow", res.msgErr, res.msgLog)
            End If
        End With

        ' Focus goes back to where it was before the save, after both success and failure.
        sender.GoFocus = curFocus

        Return True
    End Function

    ''' <summary>
    ''' Rewrites the active and deactive tag attributes of the Botoeira buttons. Each control name
    ''' becomes the window handle of the control with that name found anywhere under Result.
    ''' Deactive holds a comma-separated list, so each name is converted and the handles are joined
    ''' again without a trailing comma.
    ''' </summary>
    Private Sub SetHandleButtons()
        Dim ctrls = Me.Controls("Result").Controls("Botoeira").Controls.OfType(Of Control).Where(Function(B) OForm.XETag.Attribute(B, "active") <> "")

        For Each bt As Control In ctrls
            OForm.XETag.SetAttribute(bt, "active", CStr(Me.Controls("Result").Controls.Find(OForm.XETag.Attribute(bt, "active"), True).FirstOrDefault.Handle))
        Next

        Dim deactctrls = Me.Controls("Result").Controls("Botoeira").Controls.OfType(Of Control).Where(Function(B) OForm.XETag.Attribute(B, "deactive") <> "")

        For Each bt As Control In deactctrls
            Dim fld = OForm.XETag.Attribute(bt, "deactive").Split(",")
            Dim setfld As String = ""

            For Each F In fld
                setfld &= Me.Controls("Result").Controls.Find(F, True).FirstOrDefault.Handle.ToString & ","
            Next

            OForm.XETag.SetAttribute(bt, "deactive", setfld.TrimEnd(","))
        Next
    End Sub

    ''' <summary>
    ''' Shows the panel whose handle is in the button's active attribute and hides every panel
    ''' listed in deactive. This happens only if that panel is hidden. The button is still recorded
    ''' as the current view and passed to SetbrVisoes in every case.
    ''' </summary>
    Private Function ShowControl(sender As Galdenix.Button) As Boolean
        ' The tag text is parsed into a new XElement, so reading it leaves the button's tag
        ' unchanged.
        Dim XV As XElement = New XElement(XElement.Parse(sender.Tag))

        Dim actives = CLng(XV.@active)

        If Control.FromHandle(actives).Visible = False Then
            Control.FromHandle(actives).Visible = True

            Dim deact = XV.@deactive.Split(",")

            For Each da In deact
                Control.FromHandle(CLng(da)).Visible = False
            Next
        End If

        Me.curVisao = sender

        SetbrVisoes(sender)

        Return True
    End Function

    Private Function ShowProdutos(sender As Galdenix.Button) As Boolean
        ' The ICMS flag passed to RomaneioProdutos is true whenever the header grid has any row
        ' selected.
        Dim ICMS As Boolean = dgHeader.SelectedRows.Count > 0

        Dim rowSelect As Integer = FGrade.SelectedRows(0).Index
        HDGProduto.EnterLeave = False : FGProduto.EnterLeave = False

        ShowControl(sender)

        ' Products are loaded once; later calls only switch panels and keep the rows already
        ' loaded.
        If dtProdutos.Rows.Count > 0 Then
            Return True
        End If

        ' On first use the products table is built with the key LocalNr, Codigo and nLote. The
        ' header grid copies the product grid's columns in display order and gets a single row to
        ' hold the column sums.
        If dtProdutos.Columns.Count = 0 Then
            dtProdutos = DBSQL.Funcs.SQLCreateTable("grroprodutos")
            dtProdutos.PrimaryKey = New DataColumn() {dtProdutos.Columns("LocalNr"), dtProdutos.Columns("Codigo"), dtProdutos.Columns("nLote")}

            FGProduto.DataSource = dtProdutos

            OGrid.Funcs.XERowColumns(FGProduto, "grroprodutos", 0, 0)

            For Each col As DataGridViewColumn In FGProduto.Columns.OfType(Of DataGridViewColumn).OrderBy(Function(X) X.DisplayIndex)
                HDGProduto.Columns.Add(col.Clone())
                HDGProduto.Columns(col.Name).SortMode = DataGridViewColumnSortMode.NotSortable
            Next

            FGProduto.Columns("Codigo").Frozen = True
            HDGProduto.Columns("Codigo").Frozen = True

            HDGProduto.Rows.Add()
        End If

        Me.Cursor = Cursors.WaitCursor

        RomaneioProdutos(sender, ICMS)

        AjusteHDGProduto()

        OGrid.Funcs.SumRowsCols(HDGProduto, dtProdutos, 0)
        Me.DG_LostFocus(HDGProduto, EventArgs.Empty)

        ' Products whose separated count differs from the planned quantity are marked in red. The
        ' table index is used as the grid row index, which relies on both having the same order.
        Dim drRes As List(Of DataRow) = (From dr As DataRow In dtProdutos.Rows
                                         Where CDec(dr("Qtde")) <> CDec(dr("Contagem"))).ToList
        For Each dr As DataRow In drRes
            Dim rowNr As Integer = dtProdutos.Rows.IndexOf(dr)
            FGProduto.Rows.Item(rowNr).Cells("Contagem").Style.ForeColor = Color.Red
            FGProduto.Rows.Item(rowNr).Cells("Contagem").ToolTipText = "Separação diferente da quantidade planejada para embarque."
        Next

        Me.Cursor = Cursors.Default

        Return True
    End Function

    ''' <summary>
    ''' Filters dtPedidos by the current cell's column, using the operator text shown in lbOperador
    ''' and the cell's value. Numeric columns compare both sides after conversion to System.Decimal,
    ''' with the value first passed through Aplicacao.DBNumber. Other columns compare against a
    ''' quoted literal with single quotes doubled, so D'Agua becomes 'D''Agua'.
    ''' </summary>
    Private Sub Filtro()
        With Me.FGrade
            Dim filtro As String

            Select Case .Columns(.CurrentCell.ColumnIndex).ValueType
                Case GetType(Decimal), GetType(Double), GetType(Integer)
                    filtro = $"Convert({ .CurrentCell.OwningColumn.Name},System.Decimal){Me.Controls("lbOperador").Text}Convert({Aplicacao.DBNumber(.CurrentCell.FormattedValue)},System.Decimal)"

                Case Else
                    filtro = $"{ .CurrentCell.OwningColumn.Name}{Me.Controls("lbOperador").Text}'{Replace(CStr(.CurrentCell.FormattedValue), "'", "''")}'"
            End Select

            dtPedidos.DefaultView.RowFilter = filtro

            ' The header grid's totals are recomputed after the filter changes.
            OGrid.Funcs.SumRowsCols(Me.dgHeader, dtPedidos, 0)
        End With
    End Sub

End Class
