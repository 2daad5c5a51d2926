' Loads products picked in another form's grid into this sales order's item grid (FGrade) and its
' data table (dtItens), then runs the form's update and the configured after-update step.
' CreatePedido rebuilds the item rows from scratch and saves at once, while PopulateProdutos
' appends to the rows already present. Both map grid row nRowItens to dtItens row 0, so the data
' row for grid row r is r - nRowItens. SaidaAposUpdate finds its target form through
' dialogForms.Hwnd, which CreatePedido sets only for the duration of UPDateForm. ShowControlForm
' and ResetPanels share an XML Tag format whose Show element lists control names.
Imports FragsCheck.Checking
Imports System.Data.SqlClient
Imports System.Threading.Thread
Imports System.Windows.Forms.DataGridView
Imports System.Reflection
Imports AGEControls
Imports System.Xml.Linq
Imports Galdenix
Imports MeGrid
Imports AGE.ComponentesMDI
Imports LandeDor.ep

Partial Public Class PedidoVenda
    Inherits Form
    Private Const NL As String = vbCrLf
    ''' <summary>
    ''' Handler signature taking a window handle, the open SQL transaction and a result tuple that
    ''' is passed by reference.
    ''' </summary>
    Public Delegate Sub UpdateHandler(Hwnd As IntPtr, Trans As SqlTransaction, ByRef res As (int As Integer, cmsg As String, Form As String))
    ''' <summary>
    ''' Rebuilds the item grid from the selected rows of Itens, reading quantities from column
    ''' qtdeCol, then saves the order; the result's int is 1 if UPDateForm succeeded, and cmsg holds
    ''' any message.
    ''' </summary>
    Private Function CreatePedido(Hwnd As IntPtr, Itens As DataGridView, qtdeCol As String) As (int As Integer, cmsg As String, Form As String)
        Dim res As (int As Integer, cmsg As String, Form As String) = (0, "", "")

        Me.Controls("lbCaption").Focus()
        PositionForm(Hwnd, Handle)
        Dim rowIni As Integer
        Dim erros = 0
        Dim bQ As Boolean
        Dim list As List(Of Integer)
        Dim Codigo As TextBox

        Dim nRowadd = Itens.SelectedRows.Count
        rowIni = nRowItens

        ' Both the data table and the grid are emptied first, so any earlier items are replaced
        ' rather than merged.
        dtItens.Rows.Clear()
        With FGrade
            .EnterLeave = False
            .Rows.Clear()
            .Rows.Add(nRowItens + nRowadd)
            .Rows(0).Frozen = True
            .Rows(0).DividerHeight = 2
        End With

        ' Indices are sorted so products enter in on-screen order; SelectedRows is ordered by
        ' selection, not by position.
        list = Itens.SelectedRows().Cast(Of DataGridViewRow)().Select(Function(r) r.Index).ToList()
        list.Sort()

        ' Temporary, unparented TextBox handed to GetCodigo as if it were the code editor; its Tag
        ' carries the column header's Tag.
        Codigo = New TextBox With {.Name = "Codigo", .Tag = FGrade.Columns("Codigo").HeaderCell.Tag.ToString}

        For Each rw In list
            Dim FRow = Itens.Rows(rw)
            ' Rows with a blank or zero quantity are skipped silently and are not counted in
            ' erros.
            If FRow.Cells(qtdeCol).FormattedValue = "" Then
                Continue For
            ElseIf CDec(FRow.Cells(qtdeCol).FormattedValue) = 0 Then
                Continue For
            End If
            Codigo.Text = FRow.Cells("Codigo").EditedFormattedValue
            FRow.Cells("Codigo").ToolTipText = ""
            FRow.Cells("Codigo").Style.ForeColor = FRow.DefaultCellStyle.ForeColor

            ' GetCodigo reads the code from the row's cell, as EscProduto puts it there.
            FGrade.Rows(rowIni).Cells("Codigo").Value = Codigo.Text
            bQ = GetCodigo(Codigo, FGrade.Rows(rowIni))
            ' Only accepted products advance rowIni, so a rejected code's grid row is cleared and
            ' reused by the next product; e.g. nRowItens = 3 and two accepted rows put the third
            ' in grid row 5, dtItens row 2.
            If bQ Then
                dtItens.Rows(rowIni - nRowItens)("Qtde") = FRow.Cells(qtdeCol).FormattedValue
                CalcRowItem(dtItens.Rows(rowIni - nRowItens), FGrade.Rows(rowIni))

                rowIni += 1
            Else
                FGrade.Rows(rowIni).Cells("Codigo").Value = Nothing
                FRow.Cells("Codigo").Style.ForeColor = Color.Red
                FRow.Cells("Codigo").ToolTipText = "Não disponível para Venda"
                erros += 1
            End If
        Next

        ' Item1 and int are the same tuple element, so this count is overwritten below by the
        ' update outcome.
        res.Item1 = dtItens.Rows.Count
        If res.Item1 = 0 Then
            res.cmsg = "Nenhum produto foi adicionado ao Pedido"
        Else
            FGrade.Rows.Add(dtItens.Rows.Count)

            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
            CalcValorPedido()
            BloqueioContrato()
            FGrade.Focus()
            DGVVFCols(OForm.XETag.Attribute(Controls("cmdComercial"), "relation"))

            SetbrVisoes(Controls("cmdComercial"))
            FGrade.CurrentCell = FGrade(FGrade.Columns("Codigo").Index, nRowItens)
            FGrade.EnterLeave = True
            FGrade.CurrentCell.Selected = True
            ' The handle is published only around UPDateForm, for SaidaAposUpdate to find the
            ' calling form, and is cleared afterwards.
            dialogForms.Hwnd = Hwnd

            If UPDateForm(True) Then
                res.int = 1
            Else
                res.int = 0
            End If
            dialogForms.Hwnd = IntPtr.Zero
            If erros > 0 Then
                ' cmsg is empty at this point, so the message starts with two blank lines.
                res.cmsg = $"{res.cmsg}{NL}{NL}{erros} produto(s) não inserido(s) na grade itens do Pedido de Venda.{NL}" & vbCrLf &
                                "Verifique na grade do formulário os comentários na coluna 'Codigo'"
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Disables every TextBox whose TabIndex is below DTransporte's, and every Galdenix.Button
    ''' whose TabIndex lies strictly between MeClose's and DTransporte's; the Order By does not
    ''' affect the outcome.
    ''' </summary>
    Private Sub BloqueioContrato()
        Dim i = Controls("DTransporte").TabIndex
        Dim Txt = (From C As TextBox In Controls.OfType(Of TextBox)
                   Order By C.TabIndex
                   Where C.TabIndex < i).ToList()
        For Each C As Control In Txt
            C.Enabled = False
        Next
        Dim j = Controls("MeClose").TabIndex
        Dim Btns = (From C As Galdenix.Button In Controls.OfType(Of Galdenix.Button)
                    Order By C.TabIndex
                    Where C.TabIndex > j And C.TabIndex < i).ToList()
        For Each C As Control In Btns
            C.Enabled = False
        Next
    End Sub

    Public Sub InvokePopulateProdutos(gradeOrigem As DataGridView, ocodigo As String, oqtde As String, oprecoVendido As String)
        Cursor = Cursors.WaitCursor
        PopulateProdutos(gradeOrigem, ocodigo, oqtde, oprecoVendido)
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Appends the selected rows of gradeOrigem, using its column names ocodigo, oqtde and
    ''' oprecoVendido; an empty oprecoVendido keeps the price GetCodigo set. Unlike CreatePedido,
    ''' quantities are not checked for blank or zero.
    ''' </summary>
    Private Sub PopulateProdutos(gradeOrigem As DataGridView, ocodigo As String, oqtde As String, oprecoVendido As String)
        Dim nRowadd As Integer
        Dim nRowDestino As Integer
        Dim qtde As Integer
        Dim list As List(Of Integer)
        Dim Codigo As New TextBox With {.Name = "Codigo", .Tag = FGrade.Columns("Codigo").HeaderCell.Tag}
        Dim erros = 0
        Dim msg As String

        nRowadd = gradeOrigem.SelectedRows.Count
        nRowDestino = FGrade.Rows.Count
        ' Despite its name, qtde becomes the first destination grid row: the first item row with
        ' an empty code. FirstOrDefault yields 0 when none is empty.
        qtde = (From row As DataGridViewRow In FGrade.Rows()
                Where row.Index >= nRowItens And
                      row.Cells("Codigo").FormattedValue = ""
                Select row.Index).FirstOrDefault

        If qtde = 0 Then
            'Adicionar ao final de tudo, acresentar linhas necessarias
            qtde = nRowDestino
            FGrade.Rows.Add(nRowadd)
        ElseIf nRowDestino - qtde < nRowadd + 1 Then
            FGrade.Rows.Add(nRowadd)
        Else
            'Já tem linhas livres suficientes, não faz nada
        End If

        list = gradeOrigem.SelectedRows().Cast(Of DataGridViewRow)().Select(Function(ro) ro.Index).ToList()
        list.Sort()

        For Each ro In list
            Dim orow = gradeOrigem.Rows(ro)
            Dim drow = FGrade.Rows(qtde)
            Codigo.Text = orow.Cells(ocodigo).Value
            ' GetCodigo reads the code from the row's cell, as EscProduto puts it there.
            drow.Cells("Codigo").Value = Codigo.Text

            If (GetCodigo(Codigo, drow)) Then
                Dim y = qtde - nRowItens
                dtItens.Rows(y)("Qtde") = orow.Cells(oqtde).Value
                If oprecoVendido <> "" Then dtItens.Rows(y)("PrecoVendido") = orow.Cells(oprecoVendido).Value
                Dim Lote = (True, "")
                ' LoteMinMensagem returns (ok, message); a failed minimum or multiple lot check
                ' marks the quantity red with that message, but the item is still kept.
                Lote = clsLoteMinimo.LoteMinMensagem(dtItens.Rows(y)("Qtde"),
                                             dtItens.Rows(y)("LoteMinimo"),
                                             dtItens.Rows(y)("LoteMultiplo"))
                If Lote.Item1 = False Then
                    drow.Cells("Qtde").Style.ForeColor = Color.Red
                    drow.Cells("Qtde").ToolTipText = Lote.Item2
                Else
                    drow.Cells("Qtde").Style.ForeColor = FGrade.DefaultCellStyle.ForeColor
                    drow.Cells("Qtde").ToolTipText = ""
                End If
                ' PrecoVendidoValida reports a price problem through AGEDeclares.Mula.var, which
                ' is read and then reset, so one row's message never carries over to the next.
                Fiscal.PrecoVendidoValida(dtItens.Rows(y), dtAdqui.Rows(0), dtEventos.Rows(0), dtItens.Rows(y)("PrecoVendido"), drow.DataGridView.Columns("Qtde").Name, clsPerson.VMC, 0, False)
                If AGEDeclares.Mula.var <> "" Then
                    drow.Cells("PrecoVendido").Style.ForeColor = Color.Red
                    drow.Cells("PrecoVendido").ToolTipText = AGEDeclares.Mula.var
                Else
                    drow.Cells("PrecoVendido").Style.ForeColor = FGrade.DefaultCellStyle.ForeColor
                    drow.Cells("PrecoVendido").ToolTipText = ""
                End If
                AGEDeclares.Mula.var = ""
                CalcLinha(dtItens.Rows(y), FGrade.Rows(qtde), 0)
                qtde += 1
            Else
                drow.Cells("Codigo").Value = Nothing
                orow.Cells(ocodigo).Style.ForeColor = Color.Red
                orow.Cells(ocodigo).ToolTipText = "Produto não disponível para Venda"
                erros += 1
            End If
        Next
        'Adicionar ao totalizador

        If dtItens.Rows.Count > 0 Then
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)

            ' When RatearFrete(0) returns True, items are recalculated and the totals row is
            ' summed again so it reflects the spread freight.
            If RatearFrete(0) Then
                RecalItens()
                OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
            End If
            CalcValorPedido()
        End If
        If erros > 0 Then
            ' The message names the source form and column so the user can find the red cells
            ' there.
            msg = $"{erros} produto(s) não inserido(s) na grade itens.{NL}" & vbCrLf &
                            $"Verifique na grade do formulário {gradeOrigem.FindForm.Text}, os comentários na coluna {gradeOrigem.Columns(ocodigo).HeaderText}"
            MessageBox.Show(msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Reads the comma list from the Show element of sender's XML Tag, shows the first named
    ''' control, hides the rest and returns the shown control's handle.
    ''' </summary>
    Private Function ShowControlForm(sender As Control) As IntPtr
        Dim xdoc = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim ctr = xdoc.Element("Show").Value.Split(",")
        Dim ctrShow = Controls(ctr(0))
        ctrShow.Visible = True
        For i = 1 To ctr.Count - 1
            Controls(ctr(i)).Visible = False
        Next
        Return ctrShow.Handle
    End Function

    ''' <summary>
    ''' Hides every control named in the same Show list, including the first one that
    ''' ShowControlForm made visible.
    ''' </summary>
    Private Sub ResetPanels(sender As Control)
        Dim xdoc = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim ctr = xdoc.Element("Show").Value.Split(",")
        For i = 0 To ctr.Count - 1
            Controls(ctr(i)).Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Runs the method named by the afterupdate attribute of the form found through
    ''' dialogForms.Hwnd. On success it writes return="true" back into that form's Tag.
    ''' </summary>
    Private Function SaidaAposUpdate(Trans As SqlTransaction) As (int As Integer, cmsg As String, Form As String)
        Dim resp As (int As Integer, cmsg As String, Form As String) = (0, "", "")
        Dim frmPedido = CType(Control.FromHandle(dialogForms.Hwnd), Form)
        Dim xdoc = New XElement(XElement.Parse(frmPedido.Tag.ToString))
        Dim fun = xdoc.Attribute("afterupdate").Value
        ' An empty attribute counts as success with nothing to call.
        If fun = "" Then
            resp.int = 1
            xdoc.SetAttributeValue("return", "true")
            frmPedido.Tag = xdoc.ToString
            Return resp
        End If

        ' Lookup covers non-public instance methods only, ignoring case; a public method is not
        ' found and yields int 0 with a message.
        Dim method = frmPedido.GetType.GetMethod(fun, BindingFlags.NonPublic Or BindingFlags.IgnoreCase Or BindingFlags.Instance)
        If method Is Nothing Then
            resp.cmsg = $"Metodo {fun}, não encontrado"
            Return resp
        End If
        Dim pqt = method.GetParameters.Count
        ' Only a two-parameter method is invoked, with this form's handle and the transaction, and
        ' it must return the (Integer, String, String) tuple; any other parameter count is treated
        ' as success without calling it.
        If pqt = 2 Then
            resp = CType(method.Invoke(frmPedido, New Object() {Handle, Trans}), (Integer, String, String))
        Else
            resp.int = 1
        End If
        If resp.int > 0 Then
            xdoc.SetAttributeValue("return", "true")
            frmPedido.Tag = xdoc.ToString
        End If
        Return resp
    End Function

End Class
