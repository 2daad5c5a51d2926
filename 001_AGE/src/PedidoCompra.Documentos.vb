' Handles a purchase-order form's documents and status. InsertEntrada turns the loaded purchase
' order into an entry order inside the caller's transaction. It takes a new number, inserts the
' header and items, then writes the new Serie-PedidoNr back onto the purchase order. The panel
' methods read a comma list from a control's XML Tag to show or hide panels. The Esc/Pos handlers
' switch the document-reference fields between NF-e key entry and series/number entry. InsertDoc
' and RemoveDocRow save the Body panel through Pedidos and keep the fgDocs grid in step. SetStatus
' and SetToolTips turn ComprovanteStatus into a status caption and one notice on PedidoNr or
' PedidoStatus.
Imports System.Data.SqlClient
Imports MeGrid

Partial Public Class PedidoCompra
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every command runs on Trans and nothing here commits or rolls back, so the caller decides
    ''' the outcome. On any failure the message comes back in Item2 and ComprovanteStatus is
    ''' restored, but the Serie and PedidoNr controls keep the values set in the first steps.
    ''' </summary>
    Private Function InsertEntrada(ByVal Trans As SqlTransaction) As (Boolean, String)
        Controls("Serie").Text = OForm.XETag.Attribute(Controls("Serie"), "defaultvalue")
        Dim nRows = (0, String.Empty)
        Dim dbParams As New List(Of SqlParameter)
        ' The counter is read for the "PedidoVenda" document in the form's default series, with
        ' @Contar = 1. The number comes back in the @Contador output parameter and is written to
        ' PedidoNr.
        Dim CommandText = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"}, {0, Controls("Serie").Text, "PedidoVenda", 1, 0}, dbParams)

        Try
            Using cmd = New SqlCommand() With {
            .CommandText = CommandText,
           .Connection = ETL.Global.SQLConnect,
           .Transaction = Trans
           }
                cmd.Parameters.AddRange(dbParams.ToArray)
                cmd.ExecuteNonQuery()
                Controls("PedidoNr").Text = cmd.Parameters("@Contador").Value.ToString
            End Using
        Catch ex As Exception
            nRows.Item2 = "Não foi contar Pedido de Compra."
        End Try
        ' If no number was obtained, nothing is inserted.
        If nRows.Item2 <> "" Then Return nRows
        dtEventos.Rows(0)("GeraFatura") = 0
        dtEventos.Rows(0)("GeraEstoque") = 0
        Dim PedidoStatus As Integer = -1
        Dim PedidoANT As Integer = CInt(CDec(Controls("ComprovanteStatus").Text))
        Controls("ComprovanteStatus").Text = PedidoStatus

        Dim Params As New List(Of SqlParameter)
        Dim db = InitInsert(Params, "PedidoVenda")

        Params.Add(New SqlParameter("@GeraComissao", 0))
        Params.Add(New SqlParameter("@GeraFrete", 0))
        Params.Add(New SqlParameter("@FatLinha", 0))
        Params.Add(New SqlParameter("@CalcAut", 1))
        Params.Add(New SqlParameter("@Romaneio", 0))
        Params.Add(New SqlParameter("@SerieC", dtPedido.Rows(0)("Serie")))
        Params.Add(New SqlParameter("@PedidoNrC", dtPedido.Rows(0)("PedidoNr")))
        db(0) += ",GeraComissao,GeraFrete,FatLinha,SerieC,PedidoNrC,CalcAut,Romaneio"
        ' InitInsert's values list ends in ")", and any trailing ")" or null chars are trimmed
        ' before the extra parameters and a new closing parenthesis are appended. SerieC/PedidoNrC
        ' record the source purchase order from dtPedido, not from the controls, which now hold
        ' the new number.
        db(1) = db(1).TrimEnd(")"c, ChrW(0)) + ",@GeraComissao,@GeraFrete,@FatLinha,@SerieC,@PedidoNrC,@CalcAut,@Romaneio)"
        Dim cAcao = "inserir"
        Try
            Using cmd = New SqlCommand() With {
            .CommandText = db(0) + db(1),
           .Connection = ETL.Global.SQLConnect,
           .Transaction = Trans
           }
                cmd.Parameters.AddRange(Params.ToArray)
                nRows.Item1 = cmd.ExecuteNonQuery
                If nRows.Item1 = 0 Then
                    nRows.Item2 = "Não foi possível Inserir Pedido de Entrada."
                Else
                    ' Items are inserted only after the header succeeds, and their result replaces
                    ' nRows, so a zero there skips the purchase-order update.
                    nRows = InsItens(Trans, "PedidoVItem")
                End If
            End Using

            If nRows.Item1 > 0 Then
                ' cAcao records the stage reached so the catch can name the step that failed.
                cAcao = "atualizar"
                Dim Params1 As New List(Of SqlParameter)
                ' The WHERE keys come from dtPedido because the Serie and PedidoNr controls were
                ' overwritten with the entry order's number. The @Serie and @PedidoNr used in SET
                ' are built from those two controls.
                Params1.Add(New SqlParameter("@WSerie", dtPedido.Rows(0)("Serie")))
                Params1.Add(New SqlParameter("@WPedidoNr", dtPedido.Rows(0)("PedidoNr")))
                DBSQL.Funcs.CtrlsParameters({Controls("Serie"),
                            Controls("PedidoNr")}, Params1, False)
                Dim cmdUpdateText As String = "UPDate PedidoCompra Set SerieE=@Serie,PedidoNrE=@PedidoNr Where Serie=@WSerie And PedidoNr=@WPedidoNr"


                Using cmd = New SqlCommand() With {
                .CommandText = cmdUpdateText,
               .Connection = ETL.Global.SQLConnect,
               .Transaction = Trans
               }
                    cmd.Parameters.AddRange(Params1.ToArray)
                    nRows.Item1 = cmd.ExecuteNonQuery
                End Using
                If nRows.Item1 > 0 Then
                    nRows.Item2 = "Pedido de Entrada gerado com sucesso." + vbCr + vbCr +
                    "Realize o faturamento do pedido e o registro de entrada." + vbCr +
                    "No Faturamento informe Serie-Pedido: " + Controls!Serie.Text + "-" + Controls!PedidoNr.Text

                Else
                    nRows.Item2 = "Não foi possível atualizar Pedido de Compra."
                End If

            End If
        Catch ex As Exception
            nRows.Item1 = 0
            If cAcao = "inserir" Then
                nRows.Item2 = "Não foi possível Inserir Pedido de Entrada." + vbCr + ex.Message
            Else
                nRows.Item2 = "Não foi possível atualizar Pedido de Compra." + vbCr + ex.Message
            End If
        End Try
        If nRows.Item1 = 0 Then Controls("ComprovanteStatus").Text = PedidoANT
        Return (nRows.Item1 > 0, nRows.Item2)
    End Function
    ''' <summary>
    ''' The Tag must parse as XML with a Show element holding panel names, e.g. "dkDocs,dkX". The
    ''' first is made visible and every later one hidden, and its handle is returned.
    ''' </summary>
    Private Function ShowControlForm(ByVal sender As Control) As IntPtr

        Dim xE = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim Panels = xE.Element("Show").Value.Split(",")

        Dim cForm = Controls(Panels(0))
        cForm.Visible = True
        For Ix = 1 To Panels.Count - 1
            Controls.Item(Panels(Ix)).Visible = False
        Next
        Return cForm.Handle
    End Function
    ''' <summary>
    ''' Hides every panel in the Show list, the first one included.
    ''' </summary>
    Private Sub ResetPanels(ByVal sender As Control)

        Dim xE = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim Panels = xE.Element("Show").Value.Split(",")

        For Ix = 0 To Panels.Count - 1
            Controls.Item(Panels(Ix)).Visible = False
        Next

    End Sub
    Private Function ShowDocs(ByVal sender As Galdenix.Button) As Boolean
        ' Focus moves to lbCaption before panels are toggled, away from a control that may be
        ' hidden.
        Controls("lbCaption").Focus()
        ShowControlForm(sender)
        SetbrVisoes(sender)
        Return True
    End Function
    ''' <summary>
    ''' The date is accepted as typed unless DocNFE is "1". For an NF-e it is checked against the
    ''' key by CompareNFeData, and that result decides whether the date is accepted.
    ''' </summary>
    Private Function PosDocData(ByVal sender As TextBox) As Boolean
        Dim Pn As Panel = sender.Parent
        Dim ok = Pn.Controls("DocNFE").Text <> "1"
        If ok Then
            Return ok
        Else
            Dim msg As (Boolean, String)
            msg = Pedidos.CompareNFeData(Pn.Controls("DocChave").Text, sender.Text)
            If msg.Item2 <> "" Then MessageBox.Show(msg.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return msg.Item1
        End If

    End Function
    Private Function EscDocChave(sender As TextBox) As Boolean
        ' The date comes from the key only for an NF-e; without one, Tab passes through the disabled key
        ' and the date EscDoc opened stays open.
        If sender.Parent.Controls("DocNFe").Text = "1" Then sender.Parent.Controls("DocData").Enabled = False
        Return True
    End Function
    ''' <summary>
    ''' Returns False, keeping the caret on the key, unless the text is numeric and exactly 44
    ''' characters long.
    ''' </summary>
    Private Function PosDocChave(sender As TextBox) As Boolean
        Dim ret As Boolean = False
        If Not IsNumeric(sender.Text) Then Return ret
        If sender.Text.Length <> 44 Then Return ret
        Dim Pn As Panel = sender.Parent
        Dim dtr = New DataTable
        GetTable(sender, dtr, "Geti")
        ' A key already known fills every panel control whose name matches a returned column and
        ' locks the date.
        If dtr.Rows.Count > 0 Then
            OForm.Funcs.DROfControls(dtr.Columns.OfType(Of DataColumn).Where(Function(Col) Pn.Controls.ContainsKey(Col.ColumnName)).Select(Function(Col) Pn.Controls(Col.ColumnName)).ToList, dtr.Rows(0))
            Pn.Controls("DocData").Enabled = False
        Else
            ' For an unknown key, the series is taken from positions 22–24 and the number from the
            ' 9 digits at 25. For example, "000012345" becomes 12345 as a Decimal before it is
            ' formatted. The date is cleared and left for the user.
            Pn.Controls("DocSerie").Text = sender.Text.Substring(22, 3)
            Dim nDoc As Decimal = sender.Text.Substring(25, 9)
            Pn.Controls("DocNumero").Text = OForm.XETag.Formated(Pn.Controls("DocNumero"), False, nDoc)
            Pn.Controls("DocData").Text = ""
            Pn.Controls("DocData").Enabled = True
        End If
        ret = True
        Return ret
    End Function

    Private Sub RemoveDocRow(ByVal dgr As DataGridViewRow)

        ' Nothing is removed in ModoInsert 2 or while StatusNFe() is true.
        If clsPerson.ModoInsert = 2 Then Exit Sub
        If Not StatusNFe() Then
            If MsgBox("Confirma a exclusão do Documento?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.No Then Exit Sub
            Dim fgP As Panel = dgr.DataGridView.Parent.Controls("Body")
            For Each cell As DataGridViewCell In dgr.Cells
                ' Each grid column needs a Body control of the same name. The row's formatted
                ' values are loaded there so that DeleteDocRef receives the reference to delete.
                fgP.Controls(cell.OwningColumn.Name).Text = cell.FormattedValue
            Next
            Dim insCtrls = OForm.Controls.SelectCtrls(fgP.Controls.OfType(Of Control), "insert", False, {".dc-"})

            Dim retExc = Pedidos.DeleteDocRef(insCtrls)
            ' The grid row goes only if the delete reports affected rows. Otherwise Item2 is
            ' shown, and when Item3 has text the failure is logged with both.
            If retExc.Item1 > 0 Then
                dgr.DataGridView.Rows.Remove(dgr)
            Else
                If retExc.Item2 <> "" Then
                    MessageBox.Show(retExc.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                If retExc.Item3 <> "" Then
                    DGCodes.AGESaveLog($"{Me.Name}-RemoveDocRow", retExc.Item2, retExc.Item3)
                End If
            End If
            ' The Body panel is cleared and focus returns to Doc whether or not the delete worked.
            OForm.Controls.ClearControls(fgP.Controls.OfType(Of Control))
            fgP.Controls("Doc").Focus()
        End If
    End Sub
    Private Function InsertDoc(ByVal sender As Galdenix.Button) As Boolean

        Cursor.Current = Cursors.WaitCursor
        SetUSer()

        ' A TextBox is required when its nullvalue is "0", a value set by EscDoc. The first empty
        ' required box stops the insert and gets focus.
        Dim fc = sender.Parent.Controls.OfType(Of TextBox).Where(Function(C) OForm.XETag.Attribute(C, "nullvalue") = "0" And C.Text = "").FirstOrDefault

        If fc Is Nothing Then
            Dim ctrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".u+", ".u-"})
            Dim ctrlsR = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".dr"})
            Dim ctrlsC = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control), "insert", False, {".dc"})
            ' Form controls selected with ".dr" and the panel's ".dc" controls form the reference.
            ' Controls selected with ".u+"/".u-" are passed separately.
            Dim Rets = Pedidos.InsertDocRef(ctrlsR.Concat(ctrlsC), ctrls)

            Dim inc = Rets.Item1 > 0
            Cursor.Current = Cursors.Default
            If Not inc Then
                If Rets.Item2 <> "" Then
                    MessageBox.Show(Rets.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                If Rets.Item3 <> "" Then
                    DGCodes.AGESaveLog($"{Me.Name}-InsertDoc", Rets.Item2, Rets.Item3)
                End If
            Else
                ' The grid is refreshed only on success, so a failed insert leaves the typed
                ' values in the panel.
                PopGridAfterInsert()
            End If
            Return inc
        Else
            MessageBox.Show($"Necessário informar {OForm.XETag.Caption(fc)}", Me.Text)
            AGEControls.SetFocusFound(fc)
            Return False
        End If

    End Function
    Private Sub PopGridAfterInsert()
        fgDocs.EnterLeave = False
        Dim fgP As Control = Controls("dkDocs").Controls("Body")
        ' The grid row is matched by its first cell against the first Body control's text. With no
        ' match, a new row is appended at the end.
        Dim fr = fgDocs.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells(0).Value = fgP.Controls(0).Text).FirstOrDefault
        Dim fc = fgP.Controls.
            Cast(Of Control).
            Where(Function(C) OForm.XETag.Attribute(C, "relation").Contains(".dc."))


        If fr Is Nothing Then
            fgDocs.Rows.Add()
            fr = fgDocs.Rows(fgDocs.Rows.Count - 1)

        End If
        For Each ctr As Control In fc


            ' Every Body control whose relation contains ".dc." must have a grid column of the
            ' same name. Its value moves into the row and the control is emptied for the next
            ' entry.
            fr.Cells(ctr.Name).Value = ctr.Text
            ctr.Text = ""
        Next
    End Sub

    Private Function EscDoc(sender As Control) As Boolean
        Dim xE = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim fgP As Control = Controls("dkDocs").Controls.Item("Body")

        Dim findT As String
        ' DocNFe "1" picks NF-e mode: the key gets focus and fields notified by ".nfe." are used.
        ' Any other value uses the series field and ".nf.".
        If fgP.Controls.Item("DocNFe").Text = 1 Then
            xE.SetAttributeValue("focusfound", fgP.Controls.Item("DocChave").Handle)
            findT = ".nfe."
        Else
            xE.SetAttributeValue("focusfound", fgP.Controls.Item("DocSerie").Handle)
            findT = ".nf."
        End If


        ' Every field tied to either mode is first cleared, disabled and made optional (nullvalue
        ' "1").
        Dim txts = fgP.Controls.OfType(Of TextBox).Where(Function(item) {".nf.", ".nfe.", ".nf.nfe."}.Contains(OForm.XETag.Attribute(item, "notify"))).ToList

        For Each Ctr In txts
            Ctr.Text = ""
            Ctr.Enabled = False
            OForm.XETag.SetAttribute(Ctr, "nullvalue", "1")
        Next
        txts.Clear()
        ' Only the chosen mode's fields are then enabled and made required (nullvalue "0"). A
        ' field whose notify is ".nf.nfe." contains both markers and comes back in either mode.
        txts = fgP.Controls.OfType(Of TextBox).Where(Function(item) OForm.XETag.Attribute(item, "notify").Contains(findT)).ToList
        For Each Ctr In txts
            Ctr.Enabled = True
            OForm.XETag.SetAttribute(Ctr, "nullvalue", "0")
        Next

        fgP = Nothing
        ' The focusfound handle only takes effect because the edited XML is written back to the
        ' Tag.
        sender.Tag = xE.ToString
        Return True
    End Function

    Private Function Rateio(sender As TextBox) As Boolean
        ' Apportioning is skipped when VDGradeCodigo rejects the entry, and that rejection is
        ' returned as is.
        Dim ret As Boolean = VDGradeCodigo(sender)
        If ret = False Then
            Return ret

        Else
            ret = RatearFrete(1)
            ' Items are recalculated and totals summed whenever there are items. The order total is
            ' recalculated even when apportioning fails.
            If dtItens.Rows.Count > 0 Then
                If ret = True Then
                    RecalItens()
                    ' Column sums are placed in grid row nRowItens - 1.
                    OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                End If
            End If
            CalcValorPedido()
            Return ret
        End If

    End Function
    Private Sub SetStatus(ByVal cStat As Integer)
        ' The caption is the enum member name with underscores as spaces. For example,
        ' Faturado_Fora_Prazo shows "Faturado Fora Prazo", and its notice reads "NF Faturado Fora
        ' Prazo".
        Controls("PedidoStatus").Text = [Enum].Parse(GetType(AGENFe.Retorno), cStat).ToString.Replace("_", " ")
        Select Case cStat
            Case AGENFe.Retorno.Faturado,
                AGENFe.Retorno.Denegado,
                AGENFe.Retorno.Faturado_Fora_Prazo
                ShowNoticia(Controls("PedidoNr"), "NF " + Controls("PedidoStatus").Text)
            Case AGENFe.Retorno.Cancelado, AGENFe.Retorno.Cancelado_Fora_Prazo
                ShowNoticia(Controls("PedidoNr"), "Pedido Cancelado")
            Case AGENFe.Retorno.Em_Processamento
                ' Processing, pending, wallet and draft states clear the text on PedidoNr.
                Noticia.SetError(Controls("PedidoNr"), "")
            Case AGENFe.Retorno.Faturamento_Pendente, AGENFe.Retorno.Carteira, AGENFe.Retorno.Rascunho
                Noticia.SetError(Controls("PedidoNr"), "")
            Case AGENFe.Retorno.Recebido, AGENFe.Retorno.Não_Consta_SEFAZ
                ShowNoticia(Controls("PedidoNr"), $"Pedido {Controls("PedidoStatus").Text}")

            ' Any code not listed is shown as Rejeitado, and its notice goes on
            ' PedidoStatus instead of PedidoNr.
            Case Else
                cStat = AGENFe.Retorno.Rejeitado
                Controls("PedidoStatus").Text = [Enum].Parse(GetType(AGENFe.Retorno), cStat).ToString.Replace("_", " ")
                ShowNoticia(Controls("PedidoStatus"), "Pedido Rejeitado")
        End Select

    End Sub
    Private Sub SetToolTips()
        Dim cStat As Integer = 0
        ' A null ComprovanteStatus is treated as 0 before it is mapped by SetStatus.
        If Not IsDBNull(dtPedido.Rows(0)("ComprovanteStatus")) Then cStat = dtPedido.Rows(0)("ComprovanteStatus")
        SetStatus(cStat)
        Dim Msg As String = Noticia.GetError(Controls("PedidoNr"))

        ' The extra notices appear only if SetStatus left no text on PedidoNr. Select Case True
        ' shows just the first that applies: a linked entry order, then a suspended supplier, then
        ' read-only access.
        If Msg = "" Then
            Select Case True
                Case Not IsDBNull(dtPedido.Rows(0)("PedidoNrE"))
                    ShowNoticia(Controls("PedidoNr"), "Pedido possui Pedido de Entrada." + vbCr & dtPedido.Rows(0)("SerieE") & "-" & dtPedido.Rows(0)("PedidoNrE"))
                Case Controls("suspenso").Text = "1"
                    ShowNoticia(Controls("PedidoNr"), "Fornecedor Suspenso")
                Case clsAcesso.Gravar = 0
                    ShowNoticia(Controls("PedidoNr"), "Pedido somente leitura.")
            End Select
        End If
    End Sub

End Class
