' Manages the document references attached to a purchase quotation and refreshes its item grid,
' with status notices shown on the form. Control Tags hold XML that names stored queries, lists of
' panels to show, and per-field flags such as nullvalue, notify and relation. EscDoc marks which
' panel fields are required for the chosen document type, and PosDocChave fills the fields from a
' 44-digit key. InsertDoc checks the required fields, passes the selected controls to
' Pedidos.InsertDocRef, and then copies the panel into fgDocs. RemoveDocRow reverses this through
' Pedidos.DeleteDocRef. RefreshItens re-queries every item, validates its taxation, and
' recalculates the totals.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports FragsComps.Constants
Imports Microsoft.Reporting.WinForms
Imports Newtonsoft.Json
Imports System.Net.Http
Imports ACBrLib.NFe
Imports ACBrLib.Core.NFe
Imports AGEECFNFCeMDFe
Imports AGENFe
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports System.Xml.Serialization
Imports System.Drawing.Imaging
Imports System.Linq

Partial Public Class CotacaoCompra
    Inherits Form

    ''' <summary>
    ''' Reads the eGet element of the sender's Tag, and its query and number attributes select a
    ''' stored query. The result holds SQL at index 0 and a parameter spec at index 1. dt is cleared
    ''' first, so an empty query leaves the caller with an empty table.
    ''' </summary>
    Private Sub GetTable(sender As Control, dt As DataTable, Optional eGet As String = "Get")
        dt.Rows.Clear()

        Dim xeGeti As XElement = XElement.Parse(sender.Tag).Element(eGet)
        Dim xQry As String() = DBSQL.Funcs.GetQuery(Name, xeGeti.@query, xeGeti.@number)
        If xQry(0) = "" Then
            Return
        End If
        Dim dtPar As List(Of SqlParameter) = StringDataRowParameters(xQry(1), New List(Of DataRow))

        ' When the spec is exactly "Form", the :Form: placeholder is written into the SQL text as
        ' the quoted form Name rather than bound as a parameter.
        If xQry(1) = "Form" Then
            xQry(0) = xQry(0).Replace(":Form:", $"'{Name}'")
        End If
        Using da As New SqlClient.SqlDataAdapter(xQry(0), ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.AddRange(dtPar.ToArray)
            da.Fill(dt)
        End Using
    End Sub

    Private Function StatusNFe() As Boolean
        ' ComprovanteStatus is padded to three digits before the search, so 100 looks for "100"
        ' and 5 looks for "005" in InStatus.
        Return Controls("InStatus").Text.Contains($"{CDec(OForm.XETag.Text(Controls("ComprovanteStatus"))):000}")
    End Function

    Private Function ShowControlForm(sender As Control) As IntPtr
        ' The Show element is a comma-separated list of direct child control names. Any name that
        ' is not found makes the Visible assignment throw.
        Dim czShow As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim arControls() As String = czShow.Element("Show").Value.Split(",")

        ' The first name is shown and all the others are hidden, and the handle of the shown
        ' control is returned.
        Dim ctShow As Control = Controls(arControls(0))
        ctShow.Visible = True
        For i = 1 To arControls.Count - 1
            Controls(arControls(i)).Visible = False
        Next

        Return ctShow.Handle
    End Function

    Private Sub ResetPanels(sender As Control)
        Dim czShow As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim arControls() As String = czShow.Element("Show").Value.Split(",")

        ' Unlike ShowControlForm, this hides every listed control, including the first one.
        For i = 0 To arControls.Count - 1
            Controls(arControls(i)).Visible = False
        Next
    End Sub

    Private Function ShowDocs(sender As Galdenix.Button) As Boolean
        ShowControlForm(sender)
        SetbrVisoes(sender)
        Return True
    End Function

    Private Function PosDocData(sender As TextBox) As Boolean
        Dim pnDoc As Panel = sender.Parent
        Dim nNfe As String = pnDoc.Controls.Item("DocNFE").Text

        ' The date is checked against the key only for an NF-e. ControlCollection name lookup
        ' ignores case, so DocNFE finds the same control that other methods call DocNFe.
        If nNfe <> "1" Then Return True

        ' Pedidos.CompareNFeData decides whether the date is accepted, and its message is shown
        ' only when it is non-empty. The sender text must convert with CDate.
        Dim cnNote As (Boolean, String) = Pedidos.CompareNFeData(pnDoc.Controls.Item("DocChave").Text, CDate(sender.Text))
        If cnNote.Item2 <> "" Then MessageBox.Show(cnNote.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return cnNote.Item1

    End Function

    Private Function EscDocChave(sender As TextBox) As Boolean
        ' The date comes from the key only for an NF-e; without one, Tab passes through the disabled key
        ' and the date EscDoc opened stays open.
        If sender.Parent.Controls("DocNFe").Text = "1" Then sender.Parent.Controls("DocData").Enabled = False
        Return True
    End Function

    Private Function PosDocChave(sender As TextBox) As Boolean
        Dim IsOk As Boolean = False
        With sender
            ' The field is accepted only when it holds a numeric 44-character key. Anything else
            ' returns False and keeps the user in the field.
            If IsNumeric(sender.Text) = False Then Return IsOk
            If sender.Text.Length <> 44 Then Return IsOk

            Dim pnDoc As Panel = sender.Parent
            Dim dtNFe As New DataTable
            ' The Geti query looks up the key, and every result column whose name matches a panel
            ' control is copied into that control. The date then comes from the record and is
            ' locked.
            GetTable(sender, dtNFe, "Geti")
            If dtNFe.Rows.Count > 0 Then
                Dim lsControls As List(Of Control) = dtNFe.Columns.Cast(Of Object).
                    Select(Function(T) CType(T, DataColumn)).
                    Where(Function(T) pnDoc.Controls.ContainsKey(T.ColumnName)).
                    Select(Function(T) pnDoc.Controls(T.ColumnName)).ToList()
                OForm.Funcs.DROfControls(lsControls, dtNFe.Rows(0))
                pnDoc.Controls("DocData").Enabled = False
            Else
                ' With no record, the fields are cut from the key itself: series from offsets
                ' 22–24 and number from offsets 25–33. For example, a number slice of "000001234"
                ' becomes 1234 and is formatted by the DocNumero Tag. The date is cleared and left
                ' open for typing.
                pnDoc.Controls("DocSerie").Text = sender.Text.Substring(22, 3)
                pnDoc.Controls("DocNumero").Text = OForm.XETag.Formated(pnDoc.Controls("DocNumero"), False, CDec(sender.Text.Substring(25, 9)))
                pnDoc.Controls("DocData").Text = ""
                pnDoc.Controls("DocData").Enabled = True
            End If
            IsOk = True
            Return IsOk
        End With
    End Function

    Private Sub RemoveDocRow(dgr As DataGridViewRow)
        ' Select Case True takes the first case that is true. Insert mode 2 returns, and a
        ' document whose status matches InStatus falls through with no branch, so it cannot be
        ' removed.
        Select Case True
            Case clsPerson.ModoInsert = 2
                Return
            Case Not StatusNFe
                If MsgBox("Confirma a exclusão do Documento?", MsgBoxStyle.YesNo + MsgBoxStyle.Question,
                      Text) = MsgBoxResult.No Then Return
                Dim pnDoc As Panel = dgr.DataGridView.Parent.Controls("Body")

                '' Recompor dados
                For Each fCol As DataGridViewCell In dgr.Cells
                    ' The grid cells are copied back into the same-named panel controls, because
                    ' DeleteDocRef works from the panel controls selected by the ".dc-" marker,
                    ' not from the row.
                    pnDoc.Controls(fCol.OwningColumn.Name).Text = fCol.FormattedValue
                Next

                Dim enDC As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(pnDoc.Controls.OfType(Of Control), "insert", False, ".dc-")
                Dim deDR As (Integer, String, String) = Pedidos.DeleteDocRef(enDC)
                ' The grid row is removed only when DeleteDocRef reports a positive count.
                ' Otherwise its message is shown and its detail is logged.
                If deDR.Item1 > 0 Then
                    dgr.DataGridView.Rows.Remove(dgr)
                Else
                    If deDR.Item2 <> "" Then MessageBox.Show(deDR.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    If deDR.Item3 <> "" Then DGCodes.AGESaveLog($"{Name}-RemoveDocRow", deDR.Item2, deDR.Item3)
                End If
                ' The panel is cleared and focus returns to Doc on both outcomes.
                OForm.Controls.ClearControls(pnDoc.Controls.OfType(Of Control))
                pnDoc.Controls("Doc").Focus()
        End Select
    End Sub

    Private Function InsertDoc(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        SetUSer()
        ' Required fields are the empty TextBoxes beside the button whose nullvalue flag is "0".
        ' EscDoc sets these flags, so it must run before insertion for the check to cover the
        ' chosen document type.
        Dim tbString As TextBox = CType(
             CType(CType(sender, Control).Parent.Controls.OfType(Of TextBox),
             IEnumerable(Of TextBox)).
             Where(Function(C) (OForm.XETag.Attribute(C, "nullvalue") = "0") And C.Text = "").FirstOrDefault(), TextBox)
        If tbString Is Nothing Then
            ' The form-wide ".u+"/".u-" controls go as the second argument. The form-wide ".dr"
            ' controls and the panel's ".dc" controls are joined as the first.
            Dim enDC As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, ".u+", ".u-")
            Dim enDR As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, ".dr")
            Dim enFR As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(
                CType(sender, Control).Parent.Controls.OfType(Of Control), "insert", False, ".dc")
            Dim inserted As (Integer, String, String) = Pedidos.InsertDocRef(enDR.Concat(enFR), enDC)
            ' Success means a positive count, and only then is the grid updated. On failure, Item2
            ' is shown and Item3 is logged.
            Dim IsOk As Boolean = inserted.Item1 > 0

            Cursor.Current = Cursors.Default
            If IsOk = False Then
                If inserted.Item2 <> "" Then MessageBox.Show(inserted.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                If inserted.Item3 <> "" Then DGCodes.AGESaveLog($"{Name}-InsertDoc", inserted.Item2, inserted.Item3)
            Else
                PopGridAfterInsert()
            End If
            Return IsOk
        Else
            MessageBox.Show($"Necessário informar {OForm.XETag.Caption(tbString)}", Text)
            AGEControls.SetFocusFound(tbString)
            Return False
        End If
    End Function

    Private Sub PopGridAfterInsert()
        fgDocs.EnterLeave = False
        Dim pnBody As Control = Controls("dkDocs").Controls("Body")
        ' Each of the three panel keys is converted to Integer, so a panel key holding non-numeric
        ' text makes the lookup throw.
        Dim dgr As DataGridViewRow = fgDocs.Rows.Cast(Of Object).
            Select(Function(r) CType(r, DataGridViewRow)).
            Where(Function(r) (CType(pnBody.Controls("DocumentoNr").Text, Integer) = r.Cells("DocumentoNr").Value) _
            And (CType(pnBody.Controls("DocSerie").Text, Integer) = r.Cells("DocSerie").Value) _
            And (CType(pnBody.Controls("DocNumero").Text, Integer) = r.Cells("DocNumero").Value)).
            FirstOrDefault()
        ' Only panel controls whose relation contains ".dc." are copied, and each needs a grid
        ' column of the same name. Their text is cleared afterwards, which empties the panel for
        ' the next document.
        Dim ctDocs As IEnumerable(Of Control) = pnBody.Controls.Cast(Of Object).
            Select(Function(C) CType(C, Control)).
            Where(Function(C) OForm.XETag.Attribute(C, "relation").Contains(".dc."))
        ' The row is matched on DocumentoNr, DocSerie and DocNumero, so re-entering an existing
        ' document overwrites its row instead of adding a duplicate.
        If dgr Is Nothing Then
            fgDocs.Rows.Add()
            dgr = fgDocs.Rows(fgDocs.Rows.Count - 1)
        End If
        For Each col As Control In ctDocs
            dgr.Cells(col.Name).Value = col.Text
            col.Text = ""
        Next
    End Sub

    Private Function EscDoc(sender As Control) As Boolean
        Dim czDocChave As String
        Dim czDoc As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        With Controls("dkDocs").Controls("Body")
            ' An NF-e starts at the key, and any other document starts at the series.
            If .Controls("DocNFe").Text = 1 Then
                czDoc.SetAttributeValue("focusfound", .Controls("DocChave").Handle)
                czDocChave = ".nfe."
            Else
                czDoc.SetAttributeValue("focusfound", .Controls("DocSerie").Handle)
                czDocChave = ".nf."
            End If
            ' The first pass clears, disables and makes optional every field whose notify is
            ' exactly one of the three document markers.
            Dim ckTb As List(Of TextBox) = CType(.Controls.OfType(Of TextBox),
                                                    IEnumerable(Of TextBox)).
                Where(Function(item) {".nf.", ".nfe.", ".nf.nfe."}.Contains(OForm.XETag.Attribute(item, "notify"))).
                ToList()
            For Each tb As TextBox In ckTb
                tb.Text = ""
                tb.Enabled = False
                OForm.XETag.SetAttribute(tb, "nullvalue", "1")
            Next
            ckTb.Clear()
            ' The second pass re-enables and requires any field whose notify contains the chosen
            ' marker. For example, ".nf.nfe." matches both types, while ".nfe." does not contain
            ' ".nf." and so stays off for a plain NF.
            ckTb = CType(.Controls.OfType(Of TextBox),
                IEnumerable(Of TextBox)).
                Where(Function(item) OForm.XETag.Attribute(item, "notify") Like $"*{czDocChave}*").ToList()
            For Each tb As TextBox In ckTb
                tb.Enabled = True
                OForm.XETag.SetAttribute(tb, "nullvalue", "0")
            Next
        End With
        sender.Tag = czDoc.ToString
        Return True
    End Function

    Private Function Rateio(sender As TextBox) As Boolean
        ' Freight is apportioned only after the item code validates. The result of RatearFrete
        ' becomes the return value.
        Dim bRatear As Boolean = VDGradeCodigo(sender)
        If bRatear = False Then Return bRatear
        bRatear = RatearFrete(1)
        ' Items are recalculated and the grid totals summed only when there are more than
        ' nRowItens + 1 item rows and the apportioning succeeded. The order value is recalculated
        ' in either case.
        If dtItens.Rows.Count() > nRowItens + 1 Then
            If bRatear Then
                RecalItens()
                OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
            End If
        End If
        CalcValorPedido()

        Return bRatear
    End Function
    Private Sub SetStatus(cStat As Integer)
        ' The label shows the AGENFe.Retorno name for the code, with underscores turned into
        ' spaces.
        Controls("PedidoStatus").Text = System.Enum.Parse(GetType(AGENFe.Retorno), cStat).ToString.Replace("_", " ")
        Select Case cStat
            Case 100, 105, 110, 150
                ShowNoticia(Controls("CotacaoNr"), "NF " & Controls("PedidoStatus").Text)
            Case -1
                Noticia.SetError(Controls("CotacaoNr"), "")
            Case -3
                ShowNoticia(Controls("CotacaoNr"), $"Pedido {Controls("PedidoStatus").Text}")
            Case 101
                ShowNoticia(Controls("CotacaoNr"), "Pedido Cancelado")
            ' Any unlisted code, including 0, is shown as code 0. Its "Pedido Rejeitado" notice
            ' goes on PedidoStatus instead of CotacaoNr.
            Case Else
                cStat = 0
                Controls("PedidoStatus").Text = System.Enum.Parse(GetType(AGENFe.Retorno), cStat).ToString.Replace("_", " ")
                ShowNoticia(Controls("PedidoStatus"), "Pedido Rejeitado")
        End Select
    End Sub
    Private Sub SetToolTips()
        Dim nStatus As Integer = 0
        ' A null ComprovanteStatus is treated as 0.
        If Not IsDBNull(dtPedido.Rows(0)("ComprovanteStatus")) Then
            nStatus = dtPedido.Rows(0)("ComprovanteStatus")
        End If
        SetStatus(nStatus)
        Dim msError As String = Noticia.GetError(Controls("CotacaoNr"))
        ' The supplier and read-only notices appear only when SetStatus left no error text on
        ' CotacaoNr. A suspended supplier takes precedence over read-only access.
        If msError <> "" Then Exit Sub

        Select Case True
            Case Controls("suspenso").Text = "1"
                ShowNoticia(Controls("CotacaoNr"), "Fornecedor Suspenso")
            Case clsAcesso.Gravar = 0
                ShowNoticia(Controls("CotacaoNr"), "Pedido somente leitura.")
        End Select
    End Sub

    Private Sub RefreshItens(nGrupo As String)
        Dim nCol As Int32 = 0

        ' Nothing is refreshed until the events are ready and both events and items have rows.
        Select Case True
            Case GetEventoPronto() = False
                Exit Sub
            Case dtEventos.Rows.Count = 0
                Exit Sub
            Case dtItens.Rows.Count = 0
                Exit Sub
        End Select

        Cursor.Current = Cursors.WaitCursor
        Dim isStop As Boolean = False
        With FGrade
            .ClearSelection()

            ' The lookup query comes from the Geti element in the Codigo column header's Tag.
            Dim xeGeti As XElement = XElement.Parse(.Columns("Codigo").HeaderCell.Tag.ToString).Element("Geti")

            Dim xQry As String() = DBSQL.Funcs.GetQuery(Name, xeGeti.@query, xeGeti.@number)
            If xQry(0) = "" Then
                Exit Sub
            End If
            Dim dgColumns As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(
                FGrade, "notify", nGrupo, ".x.")
            Dim xVarStream() As String = {Controls("MovimentoNr").Text, Controls("Operacao").Text,
                                            Controls("Uso").Text}
            Dim drParameters As New List(Of DataRow)
            drParameters.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})
            For Each drRows As DataRow In dtItens.Rows
                ' Grid rows are offset by one from dtItens rows. Grid row 0 supplies the default
                ' Codigo colour that each row is reset to.
                Dim nRow As Int32 = dtItens.Rows.IndexOf(drRows) + 1
                .Rows(nRow).Selected = True

                .Rows(nRow).Cells("Codigo").ToolTipText = ""

                .Rows(nRow).Cells("Codigo").Style.ForeColor = .Rows(0).Cells("Codigo").Style.ForeColor

                ' Each lookup is limited to the item's code and to records with HCompra 1 and
                ' Suspenso 0. Group 4 with a price table also filters on TabelaPrecoNr.
                Dim xWhere As String = " Where PD.Codigo=@xCodigo And PE.HCompra=1 and PE.Suspenso=0"
                If nGrupo = 4 And Controls("TabelaPrecoNr").Text <> "" Then
                    xWhere = xWhere & " And TI.TabelaPrecoNr=" & Aplicacao.DBNumber(Controls("TabelaPrecoNr").Text)
                End If
                Dim xQuery = xQry(0)
                xQuery = Replace(xQuery, "@xWhere", xWhere)
                Controls("xWhere").Text = ""

                Dim dt As New DataTable
                Dim dtPar As New List(Of SqlParameter)

                dtPar = StringDataRowParameters(xQry(1), drParameters)
                DBSQL.Funcs.ClipDeclare(dtPar)

                Using da As New SqlClient.SqlDataAdapter(xQuery, ETL.Global.SQLConnect)
                    da.SelectCommand.Parameters.AddRange(dtPar.ToArray)
                    da.SelectCommand.Parameters.AddWithValue("@xCodigo", CStr(.Rows(nRow).Cells("codigo").FormattedValue))
                    da.Fill(dt)
                End Using
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        ' The columns selected by notify for this group are first overwritten with
                        ' the item's current values, so the copy back into the item keeps what the
                        ' user entered.
                        For Each dgr In dgColumns
                            dt.Rows(0)(dgr.Name) = drRows(dgr.Name)
                        Next

                        For Each dc As DataColumn In dt.Columns
                            If dtItens.Columns.Contains(dc.ColumnName) Then
                                drRows(dc.ColumnName) = dt.Rows(0)(dc.ColumnName)
                            End If
                        Next
                        drRows.AcceptChanges()
                        ' When the taxation check fails, the text in Mula.var becomes the tooltip,
                        ' expanded to CFOP detail when it reads "cfop". The cell turns ColorStop
                        ' and recalculation is blocked.
                        If Fiscal.TributacaoItemValida(drRows, dtRemet.Rows(0), dtAdqui.Rows(0), False, 0) = False Then
                            If AGEDeclares.Mula.var.ToLower = "cfop" Then AGEDeclares.Mula.var = Fiscal.DetalhaCFOP(xVarStream, drRows, dtRemet.Rows(0), dtAdqui.Rows(0))
                            .Rows(nRow).Cells("Codigo").ToolTipText = AGEDeclares.Mula.var
                            .Rows(nRow).Cells("Codigo").Style.ForeColor = ColorStop
                            isStop = True
                        End If
                        AGEDeclares.Mula.var = ""
                    Else
                        ' A code with no record is coloured but does not set isStop, so
                        ' recalculation still runs.
                        .Rows(nRow).Cells("Codigo").ToolTipText = "Não encontrado"
                        .Rows(nRow).Cells("Codigo").Style.ForeColor = ColorStop
                    End If
                End If
                ' Every grid column is refreshed from the item row, so each grid column must exist
                ' in dtItens.
                For Each dgc As DataGridViewColumn In .Columns
                    .Rows(nRow).Cells(dgc.Name).Value = drRows(dgc.Name)
                Next
                .Rows(nRow).Selected = False
                nRow += 1
            Next
        End With
        ' Items are recalculated only when every item passed the taxation check. Totals and the
        ' order value are recomputed regardless.
        If isStop = False Then RecalItens()
        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        CalcValorPedido()
        AGEDeclares.Mula.var = ""
        Cursor.Current = Cursors.Default
        Cursor.Current = Cursors.Default
    End Sub


End Class
