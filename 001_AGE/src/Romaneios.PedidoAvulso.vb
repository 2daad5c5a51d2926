' Attaches a single PedidoVenda order to the Romaneio shown on the form, updates the Romaneio
' header, deletes a Romaneio, seeds its series and lists its products. UPPedidoAvulso does its
' work in one transaction on the shared ETL.Global.SQLConnect connection. It checks and updates
' the order, appends it to dtPedidos, re-totals dgHeader and then calls UPRomaneio. UPRomaneio
' reads PesoBruto from that totals row, so the re-total has to come first. Column lists are built
' from controls whose XML Tag "insert" attribute holds markers such as ".ro+", ".ro-", ".pv+" or
' ".u+", and each control becomes a parameter named after it. Results move as a (Source, Msg, Log)
' tuple: Source is a row count, Msg is shown to the user and Log goes to DGCodes.AGESaveLog.
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Xml.Linq

Partial Public Class Romaneios
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when both the order update and the Romaneio update changed rows and the
    ''' transaction was committed. Either way, any message is shown here before returning.
    ''' </summary>
    Private Function UPPedidoAvulso(sender As Galdenix.Button) As Boolean
        Dim dlg = sender.FindForm
        Dim dRet As (Source As Integer, Msg As String, Log As String) = (0, "", "")
        SetUSer()
        ' nRow holds the order's position in the Romaneio, and the new order goes one past the
        ' highest. For example, nRow values 1, 2 and 3 give maxrow 3, so the order gets
        ' RomaneioItem=4 and nRow=4.
        Dim maxrow = dtPedidos.AsEnumerable.Max(Function(r) Double.Parse(CStr(r.Item("nRow"))))
        ' Only panels whose insert tag contains ".ro." are searched. Inside them, a control is
        ' kept if its tag has ".ro-", ".pv+" or ".u+", and those controls become extra SET columns
        ' on PedidoVenda.
        Dim FPV = From P As Panel In Controls.OfType(Of Panel) Where OForm.XETag.Attribute(P, "insert").Contains(".ro.") Select P
        Dim ctrls As IEnumerable(Of Control) = Enumerable.Empty(Of Control)
        For Each FPro In FPV
            ctrls = Enumerable.Concat(ctrls, From C As Control In FPro.Controls.OfType(Of Control)() Where {".ro-", ".pv+", ".u+"}.Any(Function(s) OForm.XETag.Attribute(C, "insert").Contains(s)))
        Next
        Dim Parameters As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ctrls, Parameters, False)
        Dim hds = Controls("Header")
        Parameters.AddRange({New SqlParameter("@RomaneioSerie", hds.Controls("RomaneioSerie").Text),
                                 New SqlParameter("@Romaneio", CDec(hds.Controls("Romaneio").Text))})
        hds = Nothing
        ' Each kept control becomes "alias=@ControlName", so the parameter names made by
        ' CtrlsParameters must match the control names.
        Dim HFlds = (From X As Control In ctrls Select $"{OForm.XETag.AliasIns(X)}=@{X.Name}").ToList
        ' RomaneioItem is placed in the SQL text as a number, not as a parameter. Serie and
        ' PedidoNr are read from the dialog that holds the button that was clicked.
        Dim sUp = $"UpDate PedidoVenda Set Romaneio=@Romaneio,SerieRomaneio=@RomaneioSerie,RomaneioItem={maxrow + 1},{vbCrLf}{String.Join(",", HFlds)} Where Serie=@Serie And PedidoNr=@PedidoNr"
        Dim dia = dlg.Controls("Dialog")
        Parameters.Add(New SqlParameter("@Serie", dia.Controls("Serie").Text))
        Parameters.Add(New SqlParameter("@PedidoNr", CDec(dia.Controls("PedidoNr").Text)))
        dia = Nothing

        Dim sqlQuery = DBSQL.Funcs.GetQuery(Name, "Romaneio", "Pedidos")
        If sqlQuery(0) = "" Then
            Return False
        End If
        ' The stored query has a :WhereX: placeholder, which is narrowed here to the one order.
        ' The select that follows returns the row to be appended to dtPedidos.
        sqlQuery(0) = sqlQuery(0).Replace(":WhereX:", "PV.Serie=@Serie And PV.PedidoNr=@PedidoNr")
        Dim auTable As New DataTable
        ' The select, the order update and the Romaneio update all share this transaction, so any
        ' failure rolls back all three together.
        Using Trans = ETL.Global.SQLConnect.BeginTransaction
            Dim inx As Integer
            Try
                Using dtAd = New SqlDataAdapter(sqlQuery(0), ETL.Global.SQLConnect)
                    dtAd.SelectCommand.Transaction = Trans
                    dtAd.SelectCommand.Parameters.AddRange(Parameters.ToArray)
                    dtAd.Fill(auTable)
                    dtAd.SelectCommand.Parameters.Clear()
                End Using
                ' An empty result means the order can't be found by the stored query, and the
                ' order is not updated.
                If auTable.Rows.Count = 0 Then
                    Throw New AGEClass.DataException("Pedido não disponível para Romaneio.")
                End If
                Dim cmd As New SqlCommand With {
                    .CommandText = sUp,
                    .Connection = ETL.Global.SQLConnect,
                    .Transaction = Trans
                }
                Using cmd
                    cmd.Parameters.AddRange(Parameters.ToArray)
                    dRet.Source = cmd.ExecuteNonQuery
                    If dRet.Source = 0 Then Throw New AGEClass.DataException("Não foi possível adicionar Pedido")
                End Using
                ' The fetched row takes the same item number written to RomaneioItem, so the grid
                ' and the database agree.
                auTable.Rows(0).Item("nRow") = maxrow + 1
                dtPedidos.Rows.Add(auTable.Rows(0).ItemArray)
                inx = dtPedidos.Rows.Count - 1
                ' The totals row has to be recomputed before UPRomaneio, because UPRomaneio reads
                ' PesoBruto from it.
                OGrid.Funcs.SumRowsCols(dgHeader, dtPedidos, clsPesquisa.rowtotal - 1)
                dRet = UPRomaneio(Trans)
                ' If the header update fails, the appended row is taken out again and the totals
                ' are restored. OutException then carries UPRomaneio's own Msg and Log through to
                ' the rollback.
                If dRet.Source = 0 Then
                    dtPedidos.Rows.Remove(dtPedidos.Rows(inx))
                    OGrid.Funcs.SumRowsCols(dgHeader, dtPedidos, clsPesquisa.rowtotal - 1)
                    Throw New AGEClass.OutException(dRet.Msg)
                End If
                Trans.Commit()
                dRet.Msg = "Pedido inserido com sucesso."
            Catch ex As AGEClass.OutException
                Trans.Rollback()
            Catch ex As AGEClass.DataException
                Trans.Rollback()
                dRet.Source = 0
                dRet.Msg = ex.Message
            Catch ex As Exception
                Trans.Rollback()
                dRet.Source = 0
                dRet.Msg = "Não foi possível adicionar Pedido ao Romaneio."
                dRet.Log = ex.Message
            End Try
        End Using
        ' Only unexpected errors fill Log. A DataException gives only a user message.
        If dRet.Log <> "" Then DGCodes.AGESaveLog($"{Name}-UPPedidoAvulso", dRet.Msg, dRet.Log)
        If dRet.Msg <> "" Then MessageBox.Show(dRet.Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If dRet.Source > 0 Then
            OGrid.Funcs.SumRowsCols(dgHeader, dtPedidos, clsPesquisa.rowtotal - 1)
        End If
        Return dRet.Source > 0
    End Function
    ''' <summary>
    ''' Runs inside the caller's transaction and neither commits nor rolls back. It reports through
    ''' the tuple, and the caller decides what to do.
    ''' </summary>
    Private Function UPRomaneio(Trans As SqlTransaction) As (Source As Integer, Msg As String, Log As String)
        Dim dRet As (Source As Integer, Msg As String, Log As String) = (0, "", "")
        ' SET columns come from Header and PFooter controls marked ".ro+", plus Dialog controls
        ' marked ".u+".
        Dim HFlds = OForm.Controls.SelectCtrls(Enumerable.Concat(Controls("Header").Controls.OfType(Of Control)(),
                                          Controls("PFooter").Controls.OfType(Of Control)()), "insert", False, {".ro+"})
        Dim dlg = Controls("Dialog")
        Dim FldsDialog = OForm.Controls.SelectCtrls(dlg.Controls.OfType(Of Control), "insert", False, {".u+"})
        HFlds = Enumerable.Concat(HFlds, FldsDialog)
        dlg = Nothing
        Dim Parameters As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(HFlds, Parameters, False)
        Dim hds = Controls("Header")
        Parameters.Add(New SqlParameter("@Serie", hds.Controls("RomaneioSerie").Text))
        Parameters.Add(New SqlParameter("@Romaneio", CDec(hds.Controls("Romaneio").Text)))
        hds = Nothing

        ' PesoBruto comes from the totals row of dgHeader (index rowtotal-1), so it reflects
        ' whatever SumRowsCols last computed.
        Parameters.Add(New SqlParameter("@PesoBruto", dgHeader.Rows(clsPesquisa.rowtotal - 1).Cells("PesoBruto").Value))
        Dim sFlds = (From X As Control In HFlds Select $"{OForm.XETag.AliasIns(X)}=@{X.Name}").ToList
        sFlds.Add("PesoBruto=@PesoBruto")
        Dim sUp = $"UPDate Romaneio Set {String.Join(",", sFlds)} Where Serie=@Serie And Romaneio=@Romaneio"
        Try
            Dim cmd As New SqlCommand With {
                    .CommandText = sUp,
                    .Connection = ETL.Global.SQLConnect,
                    .Transaction = Trans
                }
            Using cmd
                cmd.Parameters.AddRange(Parameters.ToArray)
                dRet.Source = cmd.ExecuteNonQuery
                ' Zero affected rows means no Romaneio matches the series and number in the
                ' header.
                If dRet.Source = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Romaneio")
            End Using
        Catch ex As AGEClass.DataException
            dRet.Source = 0
            dRet.Msg = ex.Message
        Catch ex As Exception
            dRet.Source = 0
            dRet.Msg = $"Não foi possível atualizar Romaneio"
            dRet.Log = ex.Message
        End Try
        Return dRet
    End Function
    ''' <summary>
    ''' Always returns True, whether the delete happened, was refused or was cancelled. When
    ''' clsAcesso.Excluir is 0, it returns without doing anything.
    ''' </summary>
    Private Function DeleteForm() As Boolean
        If clsAcesso.Excluir = 0 Then Return True
        ' Select Case True takes the first case that is true, in order. So the confirmation dialog
        ' only appears once the Romaneio is Montado, not Liberado and not Embarcado, and a No
        ' answer leaves without deleting.
        Select Case True
            Case Not Status.Montado
                MessageBox.Show("Romaneio pendente de Montagem", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case Status.Liberado
                MessageBox.Show($"Romaneio com Liberação de Carga definida.{vbCr}{vbCr}Exclusão bloqueada", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case Status.Embarcado
                MessageBox.Show($"Romaneio já embarcado{vbCr}{vbCr}Exclusão bloqueada", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case MessageBox.Show($"Confirma a exclusão do Romaneio?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No
                Exit Select
            Case Else
                ' The DTEmbarque Is Null guard makes the delete change nothing if the Romaneio was
                ' shipped in the meantime. The zero-row check then turns that into the message
                ' about another user.
                Dim sDelete As String = "Delete From Romaneio Where Serie=@RomaneioSerie And Romaneio=@Romaneio And DTEmbarque Is Null"
                ' Orders are detached from the Romaneio by clearing their three Romaneio columns,
                ' not deleted.
                Dim sUpPedidos As String = "Update PedidoVenda Set SerieRomaneio=Null,Romaneio=Null,RomaneioItem=Null" &
                    vbCrLf & " Where SerieRomaneio=@RomaneioSerie And Romaneio=@Romaneio"
                Dim dRet As (Source As Integer, Msg As String, Log As String) = (0, "", "")
                Dim Ctrls As New List(Of Control)
                Dim hds = Controls("Header")
                Ctrls.Add(hds.Controls("RomaneioSerie"))
                Ctrls.Add(hds.Controls("Romaneio"))
                hds = Nothing
                Dim Parameters As New List(Of SqlParameter)
                DBSQL.Funcs.CtrlsParameters(Ctrls, Parameters, False)

                Using Trans = ETL.Global.SQLConnect.BeginTransaction
                    Try
                        Dim cmd As New SqlCommand With {
                          .CommandText = sDelete,
                          .Connection = ETL.Global.SQLConnect,
                          .Transaction = Trans
                      }
                        Using cmd
                            cmd.Parameters.AddRange(Parameters.ToArray)
                            dRet.Source = cmd.ExecuteNonQuery
                            If dRet.Source = 0 Then Throw New AGEClass.DataException($"Não foi possível excluir Romaneio{vbCr}Verifique se foi embarcado por outro usuário")
                            ' The same command and parameters are reused for the second statement.
                            ' If no order was linked, it changes zero rows and the whole delete is
                            ' rolled back.
                            cmd.CommandText = sUpPedidos
                            dRet.Source = cmd.ExecuteNonQuery

                            If dRet.Source = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Pedidos")
                        End Using
                        Trans.Commit()
                    Catch ex As AGEClass.DataException
                        Trans.Rollback()
                        dRet.Source = 0
                        dRet.Msg = ex.Message
                    Catch ex As Exception
                        Trans.Rollback()
                        dRet.Source = 0
                        dRet.Msg = $"Não foi possível excluir Romaneio"
                        dRet.Log = ex.Message
                    End Try
                End Using
                If dRet.Msg <> "" Then MessageBox.Show(dRet.Msg, "Excluir Romaneio", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' The log entry includes both SQL statements, so the failing text can be seen.
                If dRet.Log <> "" Then DGCodes.AGESaveLog($"{Name}-DeleteRomaneio", dRet.Log, sDelete & vbCr & sUpPedidos)
                ' On success the form is reset for a new entry. On failure focus goes back to
                ' whichever grid is visible.
                If dRet.Source > 0 Then
                    CancelInput()
                Else
                    If FGrade.Visible Then
                        FGrade.Focus()
                    Else
                        FGProduto.Focus()
                    End If
                End If
        End Select
        Return True
    End Function
    Private Sub GetParametros()
        ' Reads pathExcel from personal settings, then fills in the default series.
        pathExcel = AUTIOSQL.GETPersonal(4100, 1, 0, "")

        Dim hds = Controls("Header")
        PreSerie(hds.Controls("RomaneioSerie"))
        hds = Nothing
    End Sub
    ''' <summary>
    ''' Returns False only when the tag has no defaultvalue and the Contadores lookup finds no row.
    ''' In that case the user is warned and the text stays as it was.
    ''' </summary>
    Private Function PreSerie(sender As TextBox) As Boolean
        Dim bHave As Boolean = True
        Dim hds = Controls("Header")
        ' The control's Tag is XML. It is parsed here, changed, and written back as text at the
        ' end.
        Dim xUM As XElement = XElement.Parse(hds.Controls("RomaneioSerie").Tag)
        If xUM.@defaultvalue = "" Then
            Dim Cmd As New SqlCommand With {
                    .CommandText = "Select Serie From Contadores Where PVendaNr=0 And Doc='Romaneio'",
                    .Connection = ETL.Global.SQLConnect
                }
            Using Cmd
                Using rd = Cmd.ExecuteReader
                    bHave = rd.HasRows
                    ' If several rows match, the last one read becomes the default.
                    While rd.Read
                        xUM.@defaultvalue = rd.Item(0)
                    End While
                End Using
            End Using
            If bHave = False Then
                MessageBox.Show("Série Romaneio não definida.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
        ' Text the user has already typed is kept. Only an empty box gets the default.
        hds.Controls("RomaneioSerie").Text = IIf(hds.Controls("RomaneioSerie").Text = "", xUM.@defaultvalue, hds.Controls("RomaneioSerie").Text)
        ' The resulting value is stored in the tag attribute and saved back to Tag, so a later
        ' call sees the looked-up defaultvalue and skips the query.
        xUM.SetAttributeValue("tag", hds.Controls("RomaneioSerie").Text)
        hds.Controls("RomaneioSerie").Tag = xUM.ToString
        hds = Nothing
        Return bHave
    End Function

    ''' <summary>
    ''' Fills dtProdutos for the orders in dtPedidos. It loads their keys into a session temp table
    ''' that the stored query reads, and every statement runs on the same connection so the temp
    ''' table stays visible.
    ''' </summary>
    Private Sub RomaneioProdutos(sender As Control, pedidos As Boolean)
        Dim xD As XElement = New XElement(XElement.Parse(sender.Tag.ToString).Element("Get"))

        Dim sqlQuery = DBSQL.Funcs.GetQuery(Name, xD.@query, xD.@number)
        If sqlQuery(0) = "" Then Exit Sub
        ' The temp table name is made per user from UsuarioNr without a leading minus. For
        ' example, "-15" gives #Temp15, which replaces "[#Temp]" in the stored query.
        Dim dlen = Controls("Dialog").Controls("UsuarioNr").Text.TrimStart("-")
        Dim tempTable = $"#Temp{dlen}"
        sqlQuery(0) = sqlQuery(0).Replace("[#Temp]", tempTable)

        Dim DropTable = $"DROP TABLE IF EXISTS {tempTable};"
        Dim CreateTable = $"CREATE TABLE {tempTable} (PVendaNr Int,Serie NVARCHAR(MAX), PedidoNr DECIMAL(18, 2));"
        Dim InsertTemp = $"INSERT INTO {tempTable} (PVendaNr,Serie, PedidoNr) VALUES "
        dtProdutos.Rows.Clear()

        Dim TempRomaneio As New DataTable
        Dim cmd As New SqlCommand With {
                .CommandText = DropTable,
                .Connection = ETL.Global.SQLConnect
            }
        Using cmd
            cmd.ExecuteNonQuery()
            cmd.CommandText = CreateTable
            cmd.ExecuteNonQuery()
            Dim pInx As Integer = 0
            Dim pUpper As Integer = dtPedidos.Rows.Count - 1
            Dim ctlRow As Integer = 0
            Dim sIns As String = InsertTemp
            ' Rows are inserted in batches of up to 200, which is 600 parameters per statement.
            ' Parameter names restart at 0 in each batch. When dtPedidos is empty, pUpper is -1
            ' and nothing is inserted.
            For pInx = 0 To pUpper
                Do
                    ' ctlRow counts rows inside the current batch, and pInx is where the batch
                    ' starts in dtPedidos.
                    Dim pRow = dtPedidos.Rows(ctlRow + pInx)
                    sIns = $"{sIns}(@PVendaNr{ctlRow},@Serie{ctlRow},@PedidoNr{ctlRow}),"
                    cmd.Parameters.AddWithValue($"@PVendaNr{ctlRow}", pRow.Item("PVendaNr"))
                    cmd.Parameters.AddWithValue($"@Serie{ctlRow}", pRow.Item("Serie"))
                    cmd.Parameters.AddWithValue($"@PedidoNr{ctlRow}", pRow.Item("PedidoNr"))
                    ctlRow = ctlRow + 1
                Loop Until ctlRow > 199 Or ctlRow + pInx > pUpper
                cmd.CommandText = sIns.TrimEnd(",")
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                sIns = InsertTemp
                ' Moving pInx forward by ctlRow-1, plus the For step, starts the next batch right
                ' after this one. With 450 rows, the batches start at 0, 200 and 400, and the last
                ' holds 50 rows before the exit.
                If ctlRow + pInx > pUpper Then Exit For
                pInx = pInx + ctlRow - 1
                ctlRow = 0
            Next
            HProdutos.Text = "Produtos"
            Dim p As New List(Of TextBox)
            p.Add(Controls("Header").Controls("RomaneioSerie"))
            p.Add(Controls("Header").Controls("Romaneio"))
            Dim Parameters As New List(Of SqlParameter)
            DBSQL.Funcs.CtrlsParameters(p, Parameters, False)
            ' The product query is filtered by the Romaneio series and number and joins the temp
            ' table filled above.
            Using DTAdapter = New SqlDataAdapter(sqlQuery(0), ETL.Global.SQLConnect)
                DTAdapter.SelectCommand.Parameters.AddRange(Parameters.ToArray)
                DTAdapter.Fill(dtProdutos)
                DTAdapter.SelectCommand.Parameters.Clear()
            End Using
            ' The temp table is dropped once dtProdutos is filled.
            cmd.CommandText = DropTable
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Fills an empty date box with the tag's value formatted as dd/MM/yyyy, or with today's date
    ''' when the tag is empty. Returns True only when it filled the box.
    ''' </summary>
    Private Function PosXPrevisao(sender As TextBox, elem As XElement) As Boolean
        Dim bRet As Boolean = False
        If sender.Text = "" Then
            If elem.@tag = "" Then
                sender.Text = Now.ToShortDateString
            Else
                sender.Text = Aplicacao.FormataDados(elem.@tag, "dd/MM/yyyy", "date", 0)
            End If
            bRet = True
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Reloads the form's starting state, restores the grid caption from its tag, puts focus on the
    ''' last focusable Header control and clears gbFrete.
    ''' </summary>
    Private Sub CancelInput()
        OForm.ext.LoadMoment(Me, True)
        MCRomaneio()
        HGrade.Text = OForm.XETag.Attribute(HGrade, "caption")
        Controls("Header").Controls.OfType(Of Control).LastOrDefault(Function(c As Control) c.Visible And c.Enabled And c.TabStop).Focus()
        gbFrete = 0
    End Sub

    ''' <summary>
    ''' Moves the sibling brVisoes bar next to the given control, with the same top and height.
    ''' </summary>
    Private Sub SetbrVisoes(cmd As Control)
        Dim brVisoes = cmd.Parent.Controls("brVisoes")
        brVisoes.Height = cmd.Size.Height
        brVisoes.Top = cmd.Location.Y
        brVisoes = Nothing
    End Sub

    ''' <summary>
    ''' Because this handler exists, the grid does not show its default error dialog for data
    ''' errors.
    ''' </summary>
    Private Sub FGrade_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = False
    End Sub


    ''' <summary>
    ''' Copies the entered row's editable cells into the same-named FooPedidos controls. Nothing
    ''' happens for header rows, when editing is off or when there are no edit columns.
    ''' </summary>
    Private Sub FGrade_RowEnter(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Or clsPesquisa.editrow = 0 Then Exit Sub
        If ColsEdit.Count = 0 Then Exit Sub
        Dim r As DataRow = CType(DirectCast(FGrade.Rows(e.RowIndex).DataBoundItem, DataRowView).Row, DataRow)
        Dim sCallFrete = New List(Of String) From {$"{110:000}",
                                           $"{101:000}",
                                           $"{151:000}",
                                           $"{100:000}",
                                           $"{150:000}"}
        Dim sjoined = String.Join(",", sCallFrete)
        Dim blockExpedicao As Boolean = Not sjoined.Contains($"{r.Item("ComprovanteStatus"):000}")
        Dim P = Controls("Result").Controls("ResPedidos").Controls("FooPedidos")
        For Each col In ColsEdit
            P.Controls(col.Name).Text = FGrade.Rows(e.RowIndex).Cells(col.Name).FormattedValue
        Next
        ' The freight fields can be edited only while the footer is enabled and the Romaneio is
        ' not Liberado. aFrete also needs Fretefechado to be 0 and GeraFrete to be true, and
        ' FreteCusto follows aFrete.
        If P.Enabled And Not Status.Liberado Then
            P.Controls("aFrete").Enabled = (CDec(FGrade.Rows(e.RowIndex).Cells("Fretefechado").FormattedValue) = 0 And r.Item("GeraFrete"))
            P.Controls("FreteCusto").Enabled = P.Controls("aFrete").Enabled
        End If
        P = Nothing
    End Sub


    ''' <summary>
    ''' Empties the FooPedidos edit controls and turns the panel on or off according to bo.
    ''' </summary>
    Private Sub ClearEditCols(bo As Boolean)
        Dim ownResult = Controls("Result").Controls("ResPedidos")
        OForm.Controls.ClearControls(ownResult.Controls("FooPedidos").Controls.OfType(Of Control))
        ownResult.Controls("FooPedidos").Enabled = bo
        ownResult = Nothing
    End Sub


End Class
