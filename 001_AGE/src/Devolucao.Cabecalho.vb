' Form logic for the header of the Devolucao form: it switches groups of controls on or off from
' the transport mode and the delivery flag, fills header fields from lookup results and grid
' picks, defaults and checks the issue and expected-delivery dates, and shows the document status.
' The Pos and Esc handlers copy row 0 of a lookup table, or the row bound to a picked grid row,
' into named controls and tooltips. GetTable and StringDataRowParameters read a query named in a
' control's Tag and bind its parameters from controls. AgrupaProduto uses them to load the item
' grid, and PopularQtde and Rateio later recalculate those items and the freight split.
Imports System.Net.Mail
Imports System.Security.Cryptography.Pkcs
Imports System.Xml.Serialization
Imports ACBrLib.ETQ
Imports ACBrLib.MDFe
Imports ACBrLib.NFe
Imports AGENFe.Entidades
Imports AGEWebNFe
Imports Galdenix
Imports FragsCheck
Imports FenvaRa

Partial Public Class Devolucao
    Inherits System.Windows.Forms.Form

    Private Sub CheckTransporte(boNoticia As Boolean)
        '   Checar modO Transporte
        Dim xNoticia As Boolean = (Me.Controls("Transporte").Text <> "9") And boNoticia = False
        Dim cNotify As String = ".en."
        ' Only the controls that OForm.Controls.SelectCtrls returns for the "notify" key and the
        ' ".en." marker are switched.
        For Each ctrl As Control In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "notify", False, cNotify)
            ctrl.Enabled = xNoticia
        Next
    End Sub

    Private Sub StatusRecebedor(boNoticia As Boolean)
        '   Checar falta de Entrega
        Dim xdkboNoticia As Boolean
        ' The flag is inverted, so a true notice disables every child of the delivery panel.
        If Not boNoticia = True Then
            xdkboNoticia = True
        Else
            xdkboNoticia = False
        End If
        With Me.Controls("dkEntrega")
            For Each ctrl As Control In .Controls
                ctrl.Enabled = xdkboNoticia
            Next
            ' Set after the loop so the close button stays usable even when the rest of the panel
            ' has just been disabled.
            .Controls("CloseEntrega").Enabled = True
        End With
    End Sub

    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        Dim Ok As Boolean = True
        ' DataTable.Copy keeps its own rows in dtRemet, so later changes to dt do not reach it.
        ' Like the other Pos handlers, this needs dt to have at least one row, or Rows(0) throws.
        dtRemet = dt.Copy
        ' Only controls with a Tag take part, in tab order, each filled from row 0.
        OForm.Funcs.DROfControls(Me.Controls.OfType(Of Control).ToList.Where(Function(Ctrl) Ctrl.Tag IsNot Nothing).OrderBy(Function(Ctr) Ctr.TabIndex), dt.Rows(0))
        GetEvento(sender)
        Return Ok
    End Function

    Private Function EscCDC(sender As Control, dgr As DataGridViewRow) As Boolean
        ' The grid column must carry the same name as the sender control. The bound item must be a
        ' DataRowView to reach the underlying row.
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        Dim dr As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
        Me.Controls("CDCNr").Text = dr.Item("CDCNr")
        TTipForm.SetToolTip(sender, dr("DSCDC").ToString)
        Return True
    End Function

    Private Function PosCDC(sender As TextBox, dt As DataTable) As Boolean
        Me.Controls("CDC").Text = dt.Rows(0).Item("CDC")
        Me.Controls("CDCNr").Text = dt.Rows(0).Item("CDCNr")
        TTipForm.SetToolTip(sender, dt.Rows(0)("DSCDC").ToString)
        Return True
    End Function

    ''' <summary>
    ''' Clears the related fields through OForm.Funcs.ClearRelation and drops the description
    ''' tooltip that PosCDC or EscCDC set. ClearPJ does the same for the project field.
    ''' </summary>
    Private Function ClearCDC(sender As TextBox) As Boolean
        OForm.Funcs.ClearRelation(sender)
        TTipForm.SetToolTip(sender, "")
        Return True
    End Function

    Private Function ClearPJ(sender As TextBox) As Boolean
        OForm.Funcs.ClearRelation(sender)
        TTipForm.SetToolTip(sender, "")
        Return True
    End Function

    Private Function PosProjeto(sender As TextBox, dt As DataTable) As Boolean
        Me.Controls("Projeto").Text = dt.Rows(0).Item("Projeto")
        Me.Controls("ProjetoNr").Text = dt.Rows(0).Item("ProjetoNr")
        TTipForm.SetToolTip(sender, dt.Rows(0)("DSProjeto").ToString)
        Return True
    End Function

    Private Function EscPJ(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        Dim dr As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
        Me.Controls("ProjetoNr").Text = dr.Item("ProjetoNr")
        TTipForm.SetToolTip(sender, dr("DSProjeto").ToString)
        Return True
    End Function

    Private Function PosColaboradorNr(sender As TextBox, dt As DataTable) As Boolean
        ' Both tooltips are cleared before the suspension check, so an early exit leaves no stale
        ' text from a previous lookup.
        Me.Controls("VendedorNr").Text = dt.Rows(0).Item("CompradorNr")
        TTipForm.SetToolTip(Me.Controls("Colaborador"), "")
        TTipForm.SetToolTip(Me.Controls("CDC"), "")
        Dim Ok As Boolean = False
        Dim ConfigIE As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        ' Exit Function leaves the default False as the result, and none of the fields below are
        ' filled.
        If dt.Rows(0).Item("Suspenso") = 1 Then
            ShowNoticia(sender, "Fornecedor suspenso.")
            Exit Function
        End If
        ' Tagged controls of the form and of the delivery panel are filled from the same row, the
        ' form's own controls first.
        OForm.Funcs.DROfControls(Me.Controls.OfType(Of Control).ToList.Where(Function(Ctrl) Ctrl.Tag IsNot Nothing).OrderBy(Function(Ctr) Ctr.TabIndex).Concat(
                                 Me.Controls("dkEntrega").Controls.OfType(Of Control).ToList.Where(Function(Ctrl) Ctrl.Tag IsNot Nothing).OrderBy(Function(Ctr) Ctr.TabIndex)),
                                 dt.Rows(0))
        ClearRelationTransporte()
        dtAdqui = dt.Copy
        GetEvento(sender)
        ' Set after DROfControls so the tooltip shows the CNPJCPF value of the newly loaded row.
        TTipForm.SetToolTip(Me.Controls("Colaborador"), Me.Controls("CNPJCPF").Text)
        TTipForm.SetToolTip(Me.Controls("CDC"), dt.Rows(0)("DSCDC").ToString)
        Ok = True
        Return Ok
    End Function

    Private Function EnterEmitidoem(sender As Control) As Boolean
        ' Fills the field only when it is empty, with the current time in the Tag's format
        ' attribute. Each character listed in the unformat attribute is then removed, so a
        ' "dd/MM/yyyy" format with unformat "/" leaves eight digits.
        If sender.Text = "" Then
            Dim ConfigETD As XElement = New XElement(XElement.Parse(sender.Tag))
            Dim cEmitido As String = Now.ToString(ConfigETD.Attribute("format").Value)
            For Each cUnformat As Char In ConfigETD.Attribute("unformat").Value
                cEmitido = cEmitido.Replace(cUnformat.ToString, "")
            Next
            sender.Text = cEmitido
        End If
        Return True
    End Function

    Private Function PosEmitidoEm(sender As TextBox) As Boolean
        Dim cMsg As String
        ' The issue date is compared with today's date only, because ToShortDateString drops the
        ' time. The first failing rule decides the message, and CDate throws on text it cannot
        ' read as a date.
        If CDate(sender.Text) > CDate(Now.ToShortDateString) Then
            cMsg = String.Format("Emissão do pedido não pode ser maior que hoje({0})", Now.ToShortDateString)
        ElseIf CDate(sender.Text) > CDate(Me.Controls("PrevisaoEntrega").Text) Then
            cMsg = "Emissão Do pedido não pode ser maior que previsão de Entrega"
        Else
            cMsg = ""
        End If
        If cMsg <> "" Then
            MessageBox.Show(cMsg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return cMsg = ""
    End Function

    Private Function PrePrevisaoEntrega(sender As TextBox) As Boolean
        Dim ok As Boolean = True
        ' The default is added only when an issue date exists and the forecast is still empty:
        ' issue date plus clsPerson.DiasEntrega days, with the unformat characters stripped. The
        ' result is also written into the Tag's "tag" attribute. The function always returns True.
        If Me.Controls("EmitidoEm").Text <> "" And sender.Text = "" Then
            Dim ConfigETD As XElement = New XElement(XElement.Parse(sender.Tag))
            sender.Text = ClearString(DateAdd(DateInterval.Day, clsPerson.DiasEntrega, CDate(Me.Controls("EmitidoEm").Text)), ConfigETD.Attribute("unformat").Value)
            ConfigETD.SetAttributeValue("tag", sender.Text)
            sender.Tag = ConfigETD.ToString
        End If
        Return ok
    End Function

    Private Function PosPrevisaoEntrega(sender As TextBox) As Boolean
        Dim ok As Boolean
        ' A day difference of zero passes, so a forecast on the issue date itself is accepted.
        ok = DateDiff("d", CDate(Me.Controls("EmitidoEm").Text), CDate(sender.Text)) >= 0
        If Not ok Then
            MessageBox.Show("Previsão deve ser maior ou igual Emissão.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            sender.Focus()
        End If
        Return ok
    End Function

    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow)) As List(Of SqlClient.SqlParameter)
        Dim ctrls As List(Of Control) = New List(Of Control)
        Dim Campos() As String = Qry.Split(",")
        Dim ctrl As Control
        Dim Params As List(Of SqlClient.SqlParameter)
        For Each CampoCtrl As String In Campos
            ' Controls are searched recursively. Each name that matches a control is removed from
            ' the pending list, so that name is never taken from a row. Reassigning Campos does
            ' not change this loop, which keeps walking the original array.
            ctrl = Controls.Find(CampoCtrl, True).FirstOrDefault
            If ctrl IsNot Nothing Then
                ctrls.Add(ctrl)
                Campos = Campos.Where(Function(Campo) Campo <> CampoCtrl).ToArray
            End If
        Next
        Params = New List(Of SqlClient.SqlParameter)
        '   Define Parameters from Selected Controls (If Exists like Hidden Controls from Grid)
        DBSQL.Funcs.CtrlsParameters(ctrls, Params, False)
        ' A remaining name is taken from the first row whose table has that column and then
        ' removed, so later rows cannot add it twice. For "A,B,C" with a control A and a row
        ' holding column B, the result is @A from the control, @B from the row and @C as DBNull.
        For Each row As DataRow In Rows
            For Each Campo As String In Campos
                If row.Table.Columns.Contains(Campo) Then
                    '   Rows Have Priority yo Originals Controls
                    '   Add DataRow Itens To Parameter List
                    Params.Add(New SqlClient.SqlParameter(String.Concat("@", Campo), row.Item(Campo)))
                    Campos = Campos.Where(Function(col) col <> Campo).ToArray
                End If
            Next
        Next
        For Each Campo As String In Campos
            ' Names found neither in a control nor in any row are still bound, as DBNull.
            Params.Add(New SqlClient.SqlParameter(String.Concat("@", Campo), DBNull.Value))
        Next
        Return Params
    End Function

    Private Sub GetTable(sender As Control, dt As DataTable, Optional eGet As String = "Get")
        ' Rows are cleared first, so dt is left empty when no query text comes back.
        dt.Rows.Clear()
        Dim eGetF As XElement = XElement.Parse(sender.Tag).Element(eGet)
        Dim Qry(1) As String
        ' The query and number attributes of the eGet element in the sender's Tag select the
        ' query. The second entry returned is the field list used for parameters.
        Qry = DBSQL.Funcs.GetQuery(Me.Name, eGetF.@query, eGetF.@number)
        If Qry(0) = "" Then Exit Sub
        Dim Params As List(Of SqlClient.SqlParameter)
        ' When the field list is "Form", the :Form: placeholder is replaced by the form name as a
        ' quoted literal.
        If Qry(1) = "Form" Then
            Qry(0) = Qry(0).Replace(":Form:", String.Concat("'", Me.Name, "'"))
        End If
        Params = StringDataRowParameters(Qry(1), New List(Of DataRow))
        Using Adpt As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(Qry(0), ETL.Global.SQLConnect)
            Adpt.SelectCommand.Parameters.AddRange(Params.ToArray)
            Adpt.Fill(dt)
        End Using
    End Sub

    Private Function StatusNFe() As Boolean
        ' The status text is formatted to three digits before the lookup, so 5 is looked up as
        ' "005".
        Return AGENFe.CreateInStatus.Contains(String.Format("{0:000}", CDec(OForm.XETag.Text(Me.Controls("ComprovanteStatus")))))
    End Function

    Private Function ShowControl(sender As Galdenix.Button) As Boolean
        Dim CtrlCfg As XElement = New XElement(XElement.Parse(DirectCast(sender, Control).Tag))
        ' The Tag holds window handles: active names the control to show, and deactive is a
        ' comma-separated list of controls to hide.
        Control.FromHandle(CType(CLng(CtrlCfg.@active), IntPtr)).Visible = True
        Dim aDeact() As String = CtrlCfg.@deactive.Split(",")
        For Each act As String In aDeact
            Control.FromHandle(CType(CLng(act), IntPtr)).Visible = False
        Next
        SetbrVisoes(sender)
        Return True
    End Function

    Private Function AgrupaProduto(Sender As Galdenix.Button) As Boolean
        Dim ok As Boolean
        Dim dtN As DataTable
        Dim nCount As Integer
        Me.Cursor = Cursors.WaitCursor
        Me.Controls("Pedidos").Text = ""
        For Each dgr As DataGridViewRow In CType(fgDocs, DataGridView).Rows
            ' Builds the Pedidos text as ".X." per document row, giving ".A..B." for series A and
            ' B.
            Me.Controls("Pedidos").Text &= "." & dgr.Cells("SeriePedido").FormattedValue & "."
        Next
        dtN = New DataTable()
        ' Grid rows are one ahead of dtItens rows: the item at grid row nCount lives in dtItens
        ' row nCount - 1. With nRowItens = 1, the first item goes to grid row 1 and data row 0.
        nCount = nRowItens
        GetTable(Sender, dtN, "Get")
        dtItens.Rows.Clear()
        With CType(FGrade, DataGridView)
            ResetGridItens(dtN.Rows.Count + ItensRows)
            For Each rowN As DataRow In dtN.Rows
                ' A temporary TextBox carries the item code and the Codigo column's header Tag, so
                ' GetCodigo can run as if the code had been typed into the grid.
                Dim ctrl As New TextBox With {.Text = rowN.Item("Codigo"), .Tag = CType(FGrade, DataGridView).Columns("Codigo").HeaderCell.Tag()}
                ok = GetCodigo(ctrl, .Rows(nCount))
                ' The received quantity starts at zero while the ordered quantity comes from the
                ' query. Line totals are calculated only when GetCodigo accepted the code.
                dtItens.Rows(nCount - 1).Item("Qtde") = 0.0
                dtItens.Rows(nCount - 1).Item("QTPedido") = rowN.Item("Qtde")
                dtItens.Rows(nCount - 1).Item("PrecoVendido") = rowN.Item("PrecoVendido")
                dtItens.Rows(nCount - 1).Item("nLote") = rowN.Item("nLote")
                dtItens.Rows(nCount - 1).Item("dFab") = rowN.Item("dFab")
                dtItens.Rows(nCount - 1).Item("dVal") = rowN.Item("dVal")

                .Rows(nCount).Cells("Qtde").Value = 0.0
                .Rows(nCount).Cells("QTPedido").Value = rowN.Item("Qtde")
                .Rows(nCount).Cells("nLote").Value = rowN.Item("nLote")
                .Rows(nCount).Cells("dFab").Value = rowN.Item("dFab")
                .Rows(nCount).Cells("dVal").Value = rowN.Item("dVal")
                If ok Then CalcLinha(dtItens.Rows(nCount - 1), .Rows(nCount), 0D)
                nCount += 1
            Next
        End With
        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        ' Totals are summed before the freight split and again after it, because RecalItens
        ' changes the item values.
        If RatearFrete(0) Then
            RecalItens()
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        End If
        FGrade.EnterLeave = True
        Sender.Enabled = False
        CType(Me.Controls("dkDocs"), Control).Enabled = False
        ShowComercial(Me.Controls("cmdComercial"))
        Dim dgRow As DataGridViewCell = DGCodes.DGFindColColor(FGrade, CType(FGrade, DataGridView).Columns("Codigo").Index, Color.Red)
        ' Filling quantities is allowed only when DGCodes.DGFindColColor finds no red cell in the
        ' Codigo column.
        Me.Controls("popqtde").Enabled = dgRow Is Nothing
        Me.Cursor = Cursors.Default
        Return True
    End Function

    Private Function PopularQtde(sender As Galdenix.Button) As Boolean
        FGrade.EnterLeave = False
        Dim nCount As Integer = nRowItens
        For Each row As DataRow In dtItens.Rows
            ' Every item's quantity is set to its ordered quantity, with the same one-row offset
            ' between grid and table as in AgrupaProduto.
            row.Item("Qtde") = row.Item("QTPedido")
            CType(FGrade, DataGridView).Rows(nCount).Cells("Qtde").Value = row.Item("Qtde")
            CalcLinha(row, CType(FGrade, DataGridView).Rows(nCount), 0D)
            nCount += 1
        Next
        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        If RatearFrete(0) Then
            RecalItens()
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        End If
        CalcValorPedido()
        ShowComercial(Me.Controls("cmdComercial"))
        Return True
    End Function

    Private Function Rateio(sender As TextBox) As Boolean
        ' When VDGradeCodigo rejects the value, the function returns at once and neither freight
        ' nor order value is touched.
        Dim ok As Boolean = VDGradeCodigo(sender)
        If Not ok Then
            Return ok
        Else
            ok = RatearFrete(1)
            ' Items are recalculated when there are any. Freight is still apportioned and the order
            ' value recalculated either way.
            If dtItens.Rows.Count > 0 Then
                If ok Then
                    RecalItens()
                    OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                End If
            End If
            CalcValorPedido()
            Return ok
        End If
    End Function

    Private Sub SetStatus(cStat As Integer)
        ' The integer is parsed as the AGENFe.Retorno member of that value. Underscores in the
        ' member name are shown as spaces.
        Dim ItemStatus As AGENFe.Retorno = [Enum].Parse(GetType(AGENFe.Retorno), cStat)
        Me.Controls("PedidoStatus").Text = ItemStatus.ToString.Replace("_", " ")
        Select Case cStat
            Case 100, 105, 110, 150
                ShowNoticia(Me.Controls("PedidoNr"), "NF " & Me.Controls("PedidoStatus").Text)
            Case -1
                Noticia.SetError(Me.Controls("PedidoNr"), "")
            Case Else
                ' Any other status is shown as member 0, with the MsgStatus text of the order row
                ' as the notice.
                cStat = 0
                ItemStatus = [Enum].Parse(GetType(AGENFe.Retorno), cStat)
                Me.Controls("PedidoStatus").Text = ItemStatus.ToString.Replace("_", " ")
                ShowNoticia(Me.Controls("PedidoStatus"), dtPedido.Rows(0)("MsgStatus").ToString)
        End Select
    End Sub
    Private Sub SetToolTips()
        Noticia.SetError(Me.Controls("PedidoNr"), "")
        Noticia.SetError(Me.Controls("PrevisaoEntrega"), "")

        ' Only the first true case runs, so a suspended supplier's notice wins over the read-only
        ' notice.
        Select Case True
            Case Me.Controls("suspenso").Text = "1"
                ShowNoticia(Me.Controls("PedidoNr"), "Fornecedor Suspenso.")
            Case clsAcesso.Gravar = 0
                ShowNoticia(Me.Controls("PedidoNr"), "Pedido somente leitura.")
        End Select

        Me.Controls("DComprovante").Text = String.Format("{0}-{1}", Me.Controls("ComprovanteAP").Text, Me.Controls("ComprovanteNr").Text)
        Dim Status As Integer = 0
        ' A null status in the order row becomes 0, which SetStatus handles in its Case Else
        ' branch.
        If Not IsDBNull(dtPedido.Rows(0).Item("ComprovanteStatus")) Then
            Status = dtPedido.Rows(0).Item("ComprovanteStatus")
        End If
        SetStatus(Status)
    End Sub


End Class
