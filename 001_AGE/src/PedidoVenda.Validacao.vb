' Validates, saves and deletes the sales order shown on this form. GetParametros loads company
' parameters into clsPerson and control defaults. DeleteForm removes the order's rows in one
' transaction. UPDateForm first runs VDDataEntry, which chains VDActiveControl, ExistNullValue,
' VDGrid and the margin and credit checks. It then dispatches to an insert or edit routine under a
' shared transaction, which it commits itself or hands to UpdateCompleted subscribers when
' dialogForms.Item1 holds a handle. State shared across these methods lives in clsPerson,
' clsAcesso, dialogForms and the loaded tables dtPedido, dtEventos, dtItens, dtRemet and dtAdqui.
Imports System.Data.SqlClient
Imports System.Reflection
Imports MeGrid

Partial Public Class PedidoVenda
    Inherits System.Windows.Forms.Form

#Region "Interfaces"

    ' Evento público para ser assinado
    Public Event UpdateCompleted As UpdateHandler

#End Region

#Region "Funções Locais"

    Private Function SetComps() As Boolean
        Dim bRet As Boolean = False

        ' Balloon hint for the unconditional-discount field: it appears after 1 s, stays 5 s, and
        ' shows even when the form is not active.
        TTipForm = New ToolTip With {
                .AutoPopDelay = 5000,
                .InitialDelay = 1000,
                .ReshowDelay = 500,
                .ShowAlways = True,
                .IsBalloon = True ' Exibe dentro de moldura
            }

        TTipForm.SetToolTip(Me.Controls("DescontoNC"), "Desconto não condicional sobre o valor total de mercadoria")

        ' Parameters load after the tooltip so that DIFALDestino's default, which GetParametros
        ' writes into that control's Tag, is in place before any input.
        GetParametros()

        Return bRet
    End Function

    Private Function DocsEntry(dgrv As DataGridViewRow) As Boolean
        ' A row whose EhNFe cell is DBNull is accepted at once; otherwise the result is True only
        ' when OGrid.Funcs.ColNullValue returns Nothing for this row's grid and index.
        If dgrv.Cells("EhNFe").Value Is DBNull.Value Then Return True
        Return OGrid.Funcs.ColNullValue(dgrv.DataGridView, dgrv.Index, DBNull.Value) Is Nothing
    End Function

    Private Sub InitGradeRows(nRows As Integer)
        Dim dgd As Grid = Controls("dgdados")

        ' The Qtde header keeps its settings as XML in HeaderCell.Tag, so the tag is parsed, given
        ' focusfound="PrecoVendido", and written back as a string.
        Dim xEl As XElement = XElement.Parse(dgd.Columns("Qtde").HeaderCell.Tag)
        xEl.SetAttributeValue("focusfound", "PrecoVendido")
        dgd.Columns("Qtde").HeaderCell.Tag = xEl.ToString
        dgd.Columns("Qtde").HeaderText = "Qtde"

    End Sub

    Private Sub GetParametros()
        ' All four parameter codes come back in one row. A value that fails TryParse leaves its
        ' clsPerson field at 0, so VMC must be exactly 1 for the margin check in VDDataEntry to
        ' run.
        Dim dParam As DataRow = DBSQL.Funcs.NPersonal({"1005", "1007", "5700", "6400"})
        If dParam IsNot Nothing Then
            Integer.TryParse(dParam("1005").ToString, clsPerson.DiasEntrega)
            Decimal.TryParse(dParam("1007").ToString, clsPerson.VMC)
            Integer.TryParse(dParam("5700").ToString, clsPerson.FormaRateio)
            Integer.TryParse(dParam("6400").ToString, clsPerson.DIFALDestino)
        End If

        ' Control defaults live as a defaultvalue attribute inside the XML Tag; the current user
        ' number and the DIFAL parameter just read are stored there, so this block must follow the
        ' parameter read.
        Dim xEl As XElement = XElement.Parse(Me.Controls("UsuarioNr").Tag)
        xEl.SetAttributeValue("defaultvalue", AGEDeclares.EPC.UserNr)
        Me.Controls("UsuarioNr").Tag = xEl.ToString

        xEl = XElement.Parse(Me.Controls("DIFALDestino").Tag)
        xEl.SetAttributeValue("defaultvalue", clsPerson.DIFALDestino)
        Me.Controls("DIFALDestino").Tag = xEl.ToString

    End Sub

    Private Function DeleteForm() As Integer
        Dim Ret As Integer

        ' Each check returns 0 when its condition holds. A zero Excluir means the user may not
        ' delete.
        If clsAcesso.Excluir = 0 Then Return 0
        If Not DBSQL.Funcs.CheckConnect Then Return 0
        If Not VDActiveControl() Then Return 0
        If ExistNoticia(True) Then Return 0

        Ret = 0

        ' Deletion is allowed only for status "-1" or "-2" and a non-empty PedidoNr; any other
        ' case shows the pending error on PedidoNr, if one exists.
        If (Controls("ComprovanteStatus").Text = "-1" Or Controls("ComprovanteStatus").Text = "-2") And Not String.IsNullOrEmpty(Controls("PedidoNr").Text) Then
            ' The typed number must equal the order loaded in dtPedido; otherwise the user is
            ' asked to press TAB so the number is validated and the row reloaded first.
            If CDec(Controls("PedidoNr").Text) = CDec(dtPedido.Rows(0)("PedidoNr")) Then

                Controls("lbCaption").Focus()
                If MessageBox.Show("Deseja realmente excluir o Pedido?", "Exclusão Pedido", MessageBoxButtons.YesNo) = DialogResult.No Then
                    Controls("PedidoNr").Focus()
                    Return Ret
                End If

                ' Three statements run as one batch: reference rows, then item rows, then the
                ' header, so children are removed before the order they belong to.
                Dim cSQL As String = "Delete From PedidoDocRef Where MovimentoNr=@MovimentoNr And PVendaNr=@PVendaNr And Serie=@Serie And PedidoNr=@PedidoNr" &
                        vbCr & "Delete From PedidoVItem Where Serie=@Serie And PedidoNr=@PedidoNr" &
                        vbCr & "Delete From PedidoVenda Where Serie=@Serie And PedidoNr=@PedidoNr"

                Dim sqlParams As New List(Of SqlParameter)
                sqlParams.Add(New SqlParameter("@Serie", dtPedido.Rows(0).Item("Serie")))
                sqlParams.Add(New SqlParameter("@PedidoNr", dtPedido.Rows(0).Item("PedidoNr")))
                sqlParams.Add(New SqlParameter("@MovimentoNr", dtPedido.Rows(0).Item("MovimentoNr")))
                sqlParams.Add(New SqlParameter("@PVendaNr", dtPedido.Rows(0).Item("PVendaNr")))

                Using dbTrans As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
                    Try
                        Using sqlComm As New SqlCommand With {
                                .CommandText = cSQL,
                                .Connection = ETL.[Global].SQLConnect,
                                .Transaction = dbTrans
                            }
                            sqlComm.Parameters.AddRange(sqlParams.ToArray)
                            ' For this batch ExecuteNonQuery gives the row count summed over the
                            ' statements, so Ret > 0 means at least one row was removed.
                            Ret = sqlComm.ExecuteNonQuery()

                            ' For movement "2" the same command and parameters are reused to clear
                            ' NFESerie/NFENr on orders that point to this one. If no order points
                            ' back, the deletes are rolled back as well.
                            If Controls("MovimentoNr").Text = "2" And Ret > 0 Then

                                cSQL = "UPDate PedidoVenda Set NFESerie=Null,NFENr=Null Where NFeSerie=@Serie And NFeNr=@PedidoNr"

                                sqlComm.CommandText = cSQL
                                Ret = sqlComm.ExecuteNonQuery()

                                If Ret > 0 Then
                                    dbTrans.Commit()
                                Else
                                    dbTrans.Rollback()
                                    MessageBox.Show("Não foi possível atualizar dados de retorno do Pedido de Venda.", "Excluir Pedido", MessageBoxButtons.OK)
                                End If
                            Else
                                If Ret > 0 Then
                                    dbTrans.Commit()
                                Else
                                    dbTrans.Rollback()
                                    MessageBox.Show("Não foi possível excluir Pedido de Venda.", "Excluir Pedido", MessageBoxButtons.OK)
                                End If
                            End If

                        End Using

                    Catch exSQL As Exception
                        ' Any failure inside the batch undoes all deletes and forces Ret to 0, so
                        ' the success message below is not shown.
                        dbTrans.Rollback()
                        Ret = 0
                        MessageBox.Show(exSQL.Message, "Excluir Pedido", MessageBoxButtons.OK)
                    End Try


                End Using
            Else
                MessageBox.Show("Necessário validar Nº Pedido, tecle TAB.", "Validar Pedido", MessageBoxButtons.OK)
            End If

        Else
            If Noticia.GetError(Controls("PedidoNr")) <> "" Then
                MessageBox.Show(Noticia.GetError(Controls("PedidoNr")), Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        End If


        ' A positive Ret confirms the deletion and clears the form through CancelInput; any other
        ' result returns focus to PedidoNr.
        If Ret > 0 Then
            MessageBox.Show("Pedido excluído", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            CancelInput(True)
        Else
            Controls("PedidoNr").Focus()
        End If

        Return Ret

    End Function

    Private Function VDActiveControl() As Boolean
        Dim bRet As Boolean = True

        ' No active control means nothing is left to validate, so the check passes.
        If ActiveControl Is Nothing Then Return bRet

        ' Only a plain TextBox is checked, because the type comparison is exact. On failure its
        ' text is restored from the "tag" attribute of its XML Tag.
        If ActiveControl.GetType = GetType(TextBox) Then

            bRet = OForm.Funcs.VDActiveControl(ActiveControl)

            If bRet Then
                Noticia.SetError(ActiveControl, "")
            Else
                ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
            End If
            Return bRet
        End If


        Return bRet
    End Function

    Private Function VDDataEntry() As Boolean
        Dim bRet As Boolean

        ' Each guard below jumps to ExitFunction with bVal still False; the label restores the
        ' cursor, so every exit path passes through it.
        bRet = DBSQL.Funcs.CheckConnect
        If Not bRet Then Return bRet

        Dim bVal As Boolean
        Dim bChk As Boolean

        bVal = False

        Cursor.Current = Cursors.WaitCursor

        SetUSer()
        PreSerie(Controls("Serie"))

        Dim msgNt As String
        msgNt = Noticia.GetError(Controls("PedidoNr"))
        ' A pending error on PedidoNr blocks editing. Clearing its "callleave" attribute happens
        ' whether or not the error exists.
        bChk = msgNt <> ""
        OForm.XETag.SetAttribute(Controls("PedidoNr"), "callleave", "")

        If Not (clsAcesso.Gravar = 1) Then
            MessageBox.Show("Usuário sem permissão de gravação.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            GoTo ExitFunction
        End If

        If Not VDActiveControl() Then
            GoTo ExitFunction
        End If

        If bChk Then
            MessageBox.Show("Edição Bloqueada!" & Chr(13) & Chr(13) & msgNt, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            ShowNoticia(Controls("PedidoNr"), msgNt)

            Controls("PedidoNr").Focus()
            GoTo ExitFunction
        End If

        ' With no event rows loaded the data is incomplete, so the entry is refused without a
        ' message.
        If dtEventos.Rows.Count = 0 Then GoTo ExitFunction

        'Campos com seleção Nullvalue
        If ExistNullValue() Then
            GoTo ExitFunction
        End If

        If ExistNoticia(True) Then
            GoTo ExitFunction

        End If

        If Not GetEventoPronto() Then
            GoTo ExitFunction
        End If

        If Not VDGrid() Then
            Controls("Operacao").Focus()
            GoTo ExitFunction
        End If

        ' Margin is enforced only when parameter VMC is 1. For example, MCPedido 12 against
        ' LimiteMC 15 blocks the save.
        If clsPerson.VMC = 1 And CDec(Controls("MCPedido").Text) < dtRemet.Rows(0)("LimiteMC") Then
            MessageBox.Show("Margem de Contribuição Atual (" & Controls("MCPedido").Text & "%)" & vbCr &
                            "É menor que limite da Empresa (" & dtRemet.Rows(0)("LimiteMC") & "%)", Text & " - Validações", MessageBoxButtons.OK, MessageBoxIcon.None)
            GoTo ExitFunction
        End If

        ' In ModoInsert 2 only the motive field decides the result. A non-empty NFEMotivo returns
        ' True and skips the credit check; an empty one opens the return panel and focuses it.
        If clsPerson.ModoInsert = 2 Then

            bVal = Controls("dkRetorno").Controls("NFEMotivo").Text <> ""
            If Not bVal Then
                MessageBox.Show("Necessário informar Motivo.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                ShowRetorno(Controls("cmdRetorno"))
                Controls("dkRetorno").Controls("NFEMotivo").Focus()
            End If

            GoTo ExitFunction
        End If

        bVal = True

        ' The credit check runs only when the company's financial rule, the customer's credit
        ' control and movement 1 all apply. For example, SaldoDisp 1000 with VFiscal 1200 gives
        ' -200 and blocks the save.
        If dtRemet.Rows(0).Item("RegraFinanceiraP") = 1 And dtAdqui.Rows(0).Item("ControlaCredito") = 1 And Controls("MovimentoNr").Text = 1 Then
            Dim SaldoDisp As Decimal = CalCreditoCli(dtAdqui.Rows(0).Item("LimiteCredito"))

            If SaldoDisp - CDec(Controls("VFiscal").Text) < 0 Then
                MessageBox.Show("Limite de Crédito Excedido!" & Chr(13) & Chr(13) &
                                "Saldo Disponível: R$ " & FormatNumber(SaldoDisp, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault),
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                bVal = False
                GoTo ExitFunction
            End If
        End If

ExitFunction:
        Cursor.Current = Cursors.Default
        Return bVal

    End Function

    Private Function VDGrid() As Boolean
        Dim bRet As Boolean

        Dim nfe As Integer
        Dim nOperacao As Integer
        Dim nUso As Integer

        ' An empty product code in row nRowItens means no item was entered at all.
        If FGrade.Rows(nRowItens).Cells("ProdutoNr").FormattedValue = "" Then
            MessageBox.Show("Nenhum produto informado", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If

        bRet = False

        nOperacao = Convert.ToInt32(CDec(Controls("OperacaoNr").Text))
        nUso = Convert.ToInt32(CDec(Controls("UsoNr").Text))

        ' The order's operation and use must match at least one item row in dtItens; zero matches
        ' stop the save.
        Dim ltd = dtItens.AsEnumerable.Where(Function(dwr) dwr.Field(Of Integer)("OperacaoNr") = nOperacao And dwr.Field(Of Integer)("UsoNr") = nUso)
        nfe = ltd.Count()

        With FGrade
            If nfe = 0 Then
                MessageBox.Show("Grade pendente de Operação/Uso do Pedido", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Else

                Dim dgc As DataGridViewCell

                ' Cells marked in red carry their problem in ToolTipText. The first red Codigo
                ' cell is reported and selected.
                dgc = DGCodes.DGFindColColor(FGrade, .Columns("Codigo").Index, Color.Red)

                If dgc IsNot Nothing Then
                    MessageBox.Show(dgc.ToolTipText & vbCr & "Código. " & dgc.FormattedValue, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    .CurrentCell = dgc
                    Return bRet
                End If

                ' Outside dialog mode only the Codigo column is checked; in dialog mode the Qtde
                ' and PrecoVendido columns must also have no red cell.
                If dialogForms.Item1 = IntPtr.Zero Then
                    bRet = True
                Else
                    dgc = DGCodes.DGFindColColor(FGrade, .Columns("Qtde").Index, Color.Red)
                    If dgc IsNot Nothing Then
                        MessageBox.Show(dgc.ToolTipText & vbCr & "Código. " & FGrade.Rows(dgc.RowIndex).Cells("Codigo").FormattedValue, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                        .CurrentCell = dgc
                        Return bRet
                    End If

                    dgc = DGCodes.DGFindColColor(FGrade, .Columns("PrecoVendido").Index, Color.Red)
                    If dgc IsNot Nothing Then
                        MessageBox.Show(dgc.ToolTipText & vbCr & "Código. " & FGrade.Rows(dgc.RowIndex).Cells("Codigo").FormattedValue, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                        .CurrentCell = dgc
                        Return bRet
                    End If

                    bRet = True
                End If

            End If
        End With

        Return bRet

    End Function

    Private Function ExistNullValue() As Boolean
        Dim bRet As Boolean
        Dim tcl As TextBox

        bRet = False

        Dim dCtrl As IEnumerable(Of Control) = Enumerable.Empty(Of Control)
        Dim dPan As Panel
        ' When ModoInsert is 2 or the event does not generate an invoice, the controls picked by
        ' their "relation" tag have nullvalue moved from 0 to 2. The required-field scan, which
        ' looks only for "0", then skips them.
        If clsPerson.ModoInsert = 2 Or dtEventos.Rows(0).Item("GeraFatura") = 0 Then
            dCtrl = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "relation", False, "plano", ".fp.")

            For Each c As Control In dCtrl
                If OForm.XETag.Attribute(c, "nullvalue") = "0" Then OForm.XETag.SetAttribute(c, "nullvalue", 2)
            Next
        End If

        dPan = Controls("dkEntrega").Controls("BEntrega")
        ' Required fields are TextBoxes on the form and in the delivery panel whose nullvalue is
        ' "0"; the first empty one is kept.
        Dim TgtC = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox).Concat(dPan.Controls.OfType(Of TextBox)), "nullvalue", False, "0")
        tcl = TgtC.Where(Function(X) X.Text = "").FirstOrDefault

        ' The temporary 2 markers are put back to 0 before any message, so the next validation
        ' sees the original settings.
        If clsPerson.ModoInsert = 2 Or dtEventos.Rows(0).Item("GeraFatura") = 0 Then
            For Each c As Control In dCtrl
                If OForm.XETag.Attribute(c, "nullvalue") = "2" Then OForm.XETag.SetAttribute(c, "nullvalue", 0)
            Next
        End If

        If tcl IsNot Nothing Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(tcl), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(tcl)
            bRet = True
        End If

        ExistNullValue = bRet

    End Function

    Private Function UPDateForm(Optional LimpaaoGravar As Boolean = True) As Boolean
        SetUSer()

        Cursor.Current = Cursors.WaitCursor

        Dim Retorno As ValueTuple(Of Boolean, String) = (False, "")

        Dim bSaved As Boolean = False

        Dim newSaldo As Boolean

        ' The saldo test reads the first grid row before validation. For example, Qtde 10 with
        ' QTPedido 10, or Qtde 0, leaves nothing to generate, which blocks the save in ModoInsert
        ' 1.
        newSaldo = CDec(OGrid.XECol.CellValue(FGrade.Rows(0).Cells("Qtde"))) = 0 Or
                   CDec(OGrid.XECol.CellValue(FGrade.Rows(0).Cells("Qtde"))) = CDec(OGrid.XECol.CellValue(FGrade.Rows(0).Cells("QTPedido")))

        If Not VDDataEntry() Then
            Return False
        End If

        If clsPerson.ModoInsert = 1 And newSaldo Then
            MessageBox.Show("Não existe Saldo a Gerar.", Me.Text & " - Validações", MessageBoxButtons.OK, MessageBoxIcon.None)
            GoTo ExitFunction
        End If

        PreSerie(Controls("Serie"))

        Using dbTrans As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
            ' The first Case whose expression is true wins: ModoInsert 1, then ModoInsert 2, then an
            ' empty PedidoNr means insert, else edit.
            Select Case True
                ' Insert and edit routines all receive the same open transaction and return
                ' (success, message). Only the plain insert and edit branches set bSaved.
                Case clsPerson.ModoInsert = 1
                    Retorno = InsertSaldo(dbTrans)

                Case clsPerson.ModoInsert = 2
                    Retorno = InsertRetorno(dbTrans)

                Case Controls("PedidoNr").Text = ""
                    Retorno = InsertForm(dbTrans)
                    bSaved = True

                Case Else
                    Retorno = EditForm(dbTrans)
                    bSaved = True

            End Select

            Try
                ' Without a dialog handle this method commits or rolls back itself. In dialog mode
                ' it does neither and raises UpdateCompleted with the open transaction; success is
                ' then read from updTransact.Item1 > 0, and a non-empty Item2 replaces the
                ' message.
                If dialogForms.Item1 = IntPtr.Zero Then
                    If Retorno.Item1 Then
                        dbTrans.Commit()
                    Else
                        dbTrans.Rollback()
                    End If
                Else
                    Dim updTransact As New ValueTuple(Of Integer, String, String)(0, "", "")
                    RaiseEvent UpdateCompleted(Me.Handle, dbTrans, updTransact)
                    Retorno.Item1 = updTransact.Item1 > 0
                    If updTransact.Item2 <> "" Then Retorno.Item2 = updTransact.Item2
                End If

            Catch exSQL As Exception
                ' A failure while finishing the transaction is logged with the form name, and a
                ' fixed connection message is shown instead of the exception text.
                Retorno.Item1 = False
                Retorno.Item2 = "Erro de Conexão Banco de Dados."
                DGCodes.AGESaveLog(String.Format("{0} - UPDateForm", Name), Retorno.Item2, exSQL.Message)
            End Try

        End Using

ExitFunction:

        Cursor.Current = Cursors.Default

        ' Any message from the insert, edit or event path is shown once here, whether or not the
        ' save succeeded.
        If Retorno.Item2 <> "" Then MessageBox.Show(Retorno.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.None)

        If dialogForms.Item1 = IntPtr.Zero Then
            If Not Retorno.Item1 Then Return False

            ' After a successful save the form is cleared unless the caller passed LimpaaoGravar =
            ' False.
            If LimpaaoGravar Then
                CancelInput(dialogForms.Item1 = IntPtr.Zero)
            End If

            If dialogForms.Item3 <> "" Then
                Dim oForm As System.Windows.Forms.Form

                Try
                    ' Item2 holds the calling form's handle as text and Item3 a method name. That
                    ' method is found case-insensitively among non-public instance methods and
                    ' called with this form's handle; errors are ignored.
                    oForm = Control.FromHandle(Convert.ToInt32(dialogForms.Item2))

                    Dim method As MethodInfo

                    method = oForm.GetType().GetMethod(dialogForms.Item3, BindingFlags.IgnoreCase Or BindingFlags.Instance Or
                                                       BindingFlags.NonPublic Or BindingFlags.InvokeMethod)

                    method?.Invoke(oForm, {Me.Handle})

                Catch ex As Exception

                End Try

                ' Both entries are cleared after the call, so the callback runs at most once per
                ' save request.
                dialogForms.Item3 = ""
                dialogForms.Item2 = ""
            End If
        End If

        Return Retorno.Item1

    End Function

#End Region

End Class
