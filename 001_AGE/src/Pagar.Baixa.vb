' Settles a selected installment and backs the installment grid's edit hooks. BaixarTitulos gets
' an operation number from ContarOperacao. Then, in one transaction on the shared connection, it
' updates the PGTitulos row, inserts a Bancomv movement and adjusts the BancoConta balance, and
' rolls all of it back on any failure. The grid hooks return Boolean to accept or reject an edit.
' Some write a focusfound attribute into the column header tag, and the Calc hooks go through
' SumRow/RecalLinha, which recompute a row's derived amounts before SumRowsCols. UPDateForm
' validates and dispatches the save, and ExitBaixa/GetParcela reload one installment into its grid
' row.
Imports System.Data.SqlClient

Partial Public Class Pagar
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns True only when the final BancoConta update affects rows, since Rst.ret ends holding
    ''' that count; every failure path sets it to 0 and puts a user message in Rst.message.
    ''' </summary>
    Private Function BaixarTitulos(F As Form) As Boolean
        Dim Tarifa As Decimal = CDec(OForm.XETag.Text(F.Controls("Tarifa")))
        Dim Diferenca As Decimal = CDec(F.Controls("Diferenca").Text)
        ' Chooses between two outcomes: the movement is compensated immediately and the account's
        ' Saldo is raised, or it stays open and Emitidos is lowered.
        Dim Compensa As Boolean = DirectCast(F.Controls("Compensada"), Galdenix.Check).Checked
        ' Controls tagged with the "PGT." prefix add extra SET columns; CtrlsParameters creates
        ' one parameter per control, named after the control, matching the "@Name" used in the
        ' loop below.
        Dim lpCtrl = OForm.Controls.SelectCtrls(F.Controls.OfType(Of Control), "insert", False, "PGT.")
        Dim lpParam = New List(Of SqlParameter)
        lpParam.Add(New SqlParameter("@UserAlt", ETL.Global.keyUserNr))
        lpParam.Add(New SqlParameter("@Atualizado", Now.ToString("yyyyMMdd HH:mm:ss.fff")))
        Dim szSQL = "UPDate PGTitulos Set OPBancariaNr=@OPBancariaNr,UserAlt=@UserAlt,Atualizado=@Atualizado"
        DBSQL.Funcs.CtrlsParameters(lpCtrl, lpParam, False)
        For Each Ctrl In lpCtrl
            szSQL = szSQL & String.Format(",{0}=@{1}", OForm.XETag.AliasIns(Ctrl), Ctrl.Name)
        Next
        Dim szWhere As String
        ' Only installments not yet linked to a bank operation match, so settling an already
        ' settled installment updates zero rows and fails at the zero check below.
        szWhere = " Where PagarNr=@PagarNr And Parcela=@Parcela And IsNull(OPBancariaNr,0)=0"

        ' Same pattern for "BMV." controls: the column list and the values list are appended in
        ' the same loop so their order stays aligned.
        Dim lpCtrl1 = OForm.Controls.SelectCtrls(F.Controls.OfType(Of Control), "insert", False, "BMV.")
        Dim szSQL1 = "Insert Into Bancomv (OPOrigem,OPBancariaNr,Lancamento,Compensacao,OPCompensacao"
        Dim szSQL11 = ") Values(@OPOrigem,@OPBancariaNr,@Lancamento,@Compensacao,@OPCompensacao"
        Dim lpParam1 = New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(lpCtrl1, lpParam1, False)
        For Each Ctrl In lpCtrl1
            szSQL1 += String.Format(",{0}", OForm.XETag.AliasIns(Ctrl))
            szSQL11 += String.Format(",@{0}", Ctrl.Name)
        Next
        szSQL11 += ")"

        Dim vCtrl As Control
        Dim pCtrl As Control
        vCtrl = F.Controls("Vencimento")
        pCtrl = F.Controls("LancarPara")

        Dim Rst As (ret As Integer, message As String, finalize As String) = (0, "", "")

        ' Values of the selected grid row become parameters named after their columns; together
        ' with the PGT. controls they must supply the remaining parameters the batch uses
        ' (@PagarNr, @Parcela, @BancoContaNr, @RecebidoEm).
        Dim lpGridCols = OGrid.Funcs.SelectCols(Me.FGrade, "insert", "PTK")
        Dim lpParamGrid = New List(Of SqlParameter)
        ' Requires a selected row; only the first selected row is settled.
        Dim dgr = Me.FGrade.SelectedRows(0)

        ' Finds the latest reconciliation day for the account on or after the payment date. If one
        ' exists, the batch returns a text message instead of updating. For example, a
        ' reconciliation on 10/05 blocks a payment dated 08/05. Otherwise it runs the update and
        ' returns @@ROWCOUNT.
        Dim szCmd As String = String.Format("Declare @xDia as Date;
select Top 1 @xDia=Dia from BancoConciliacao where BancoContaNr=@BancoContaNr and Dia>=@RecebidoEm order by Dia Desc
if Not @xDia is Null begin
        select Concat('Período fechado! Não são permitidos novos lançamentos com data inferior ou igual a ', Format(@xDia,'dd/MM/yyyy')) ret
    end
else Begin
    {0}{1}
    Select @@ROWCOUNT ret
end", szSQL, szWhere)

        Using sqlTrans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction

            Try
                ' The counter runs inside the same transaction; on failure its message and any
                ' exception detail (finalize) stay in Rst and are logged after the rollback.
                Rst = ContarOperacao(sqlTrans, "OPBancariaNr")
                If Rst.ret = 0 Then
                    Throw New AGEClass.DataException(Rst.message)
                Else

                    ' The same operation number is written to PGTitulos and to Bancomv, which
                    ' links the installment to its bank movement.
                    Dim OPBancarianr As String = CStr(Rst.ret)
                    lpParamGrid.Add(New SqlParameter("@OPBancariaNr", OPBancarianr))
                    Using sqlCommand As SqlCommand = New SqlCommand() With {.CommandText = szCmd, .Connection = ETL.Global.SQLConnect, .Transaction = sqlTrans}
                        For Each dgcol In lpGridCols
                            lpParamGrid.Add(New SqlParameter("@" & dgcol.Name, dgr.Cells(dgcol.Name).Value))
                        Next
                        sqlCommand.Parameters.AddRange(lpParam.Concat(lpParamGrid).ToArray)

                        Dim newId = sqlCommand.ExecuteScalar()
                        ' Parameters are cleared so the same command can be reused for the Bancomv
                        ' insert without duplicate names.
                        sqlCommand.Parameters.Clear()
                        lpParamGrid.Clear()
                        ' The scalar is read three ways: numeric 0 means no row matched; a
                        ' non-numeric value is the closed-period text, which is shown as the
                        ' error.
                        If newId Is Nothing Then
                            Throw New AGEClass.DataException("Não foi possível baixar Título.")
                        ElseIf OForm.Funcs.IsNumeric(CStr(newId)) Then
                            If CDec(newId) = 0 Then
                                Throw New AGEClass.DataException(String.Format("Não foi possível atualizar Título {0}.", dgr.Cells("Titulox").FormattedValue))
                            Else
                                Rst.ret = CInt(CDec(newId))
                            End If
                        Else
                            Throw New AGEClass.DataException(newId.ToString)
                        End If

                        lpParam = New List(Of SqlParameter)
                        lpParam.Add(New SqlParameter("@OPOrigem", 0))
                        lpParam.Add(New SqlParameter("@OPBancariaNr", OPBancarianr))
                        ' CDate throws on an unparseable RecebidoEm text; that falls into the
                        ' general catch and gets the generic message.
                        lpParam.Add(New SqlParameter("@Lancamento", CDate(F.Controls("RecebidoEm").Text).ToString("yyyyMMdd")))
                        ' A compensated movement uses the launch date and its own operation number
                        ' as the compensation; otherwise the compensation is left null with
                        ' operation 0.
                        If Compensa Then
                            lpParam.Add(New SqlParameter("@Compensacao", CDate(F.Controls("RecebidoEm").Text).ToString("yyyyMMdd")))
                            lpParam.Add(New SqlParameter("@OPCompensacao", OPBancarianr))
                        Else
                            lpParam.Add(New SqlParameter("@Compensacao", DBNull.Value))
                            lpParam.Add(New SqlParameter("@OPCompensacao", 0))
                        End If
                        'Necessário atualizar manualmente a Conta.

                        sqlCommand.CommandText = String.Concat(szSQL1, szSQL11)
                        ' These parameters stay on the command after the insert, so the balance
                        ' update below reuses them; @Valor and @BancoContaNr must come from them.
                        sqlCommand.Parameters.AddRange(lpParam1.Concat(lpParam).ToArray)
                        Rst.ret = sqlCommand.ExecuteNonQuery()
                        If Rst.ret = 0 Then
                            Throw New AGEClass.DataException("Não foi possível atualizar Movimento Bancário.")
                        Else
                            ' Example with @Valor 150: compensated, Saldo 1000 becomes 1150; not
                            ' compensated, Emitidos 300 becomes 150. IsNull treats a missing total
                            ' as 0.
                            Dim szCmdCta As String = "UPDate BancoConta Set " &
                            IIf(Compensa, "Saldo=IsNull(Saldo,0)+@Valor",
                            "Emitidos=IsNull(Emitidos,0)-@Valor") & " Where BancoContaNr=@BancoContaNr"
                            sqlCommand.CommandText = szCmdCta
                            Rst.ret = sqlCommand.ExecuteNonQuery
                            If Rst.ret = 0 Then
                                Throw New AGEClass.DataException("Não foi possível atualizar Saldo Banco.")
                            End If
                        End If
                    End Using
                    ' Commit happens only after all three statements succeeded; any throw before
                    ' it leaves nothing written.
                    sqlTrans.Commit()

                End If
            Catch ex As AGEClass.DataException
                ' DataException carries a message meant for the user and is shown as is.
                sqlTrans.Rollback()
                Rst.ret = 0
                Rst.message = ex.Message
            Catch ex As Exception
                ' Any other exception shows a generic message and keeps the technical text in
                ' finalize for the log.
                sqlTrans.Rollback()
                Rst.ret = 0
                Rst.message = "Não foi possível atualizar Título."
                Rst.finalize = ex.Message
            End Try
        End Using
        ' Restores the default cursor whatever the outcome.
        Cursor.Current = Cursors.Default
        If Rst.message <> "" Then
            MessageBox.Show(Rst.message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        ' Writes a log entry only when an unexpected exception detail exists, including one passed
        ' up from ContarOperacao.
        If Rst.finalize <> "" Then DGCodes.AGESaveLog(String.Format("{0}-BaixarTitulos", Me.Name), Rst.message, Rst.finalize)
        Return Rst.ret > 0
    End Function

    Private Function ContarOperacao(Trans As SqlClient.SqlTransaction, Contador As String) As (ret As Integer, message As String, finalize As String)
        Dim Rst As (ret As Integer, message As String, finalize As String) = (0, "", "")
        Dim lpParam As New List(Of SqlParameter)
        Dim szSQL As String = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"},
                                                        {0, 0, Contador, 1, 0}, lpParam)

        Try
            Using sqlCommand As SqlCommand = New SqlCommand() With {.CommandText = szSQL, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                sqlCommand.Parameters.AddRange(lpParam.ToArray)
                sqlCommand.ExecuteNonQuery()
                ' A DBNull value is not Nothing: Convert.ToDecimal then throws, and the catch
                ' below reports the failure.
                Dim newId As Object = sqlCommand.Parameters("@Contador").Value
                If newId Is Nothing Then
                    Rst.message = "Falha na contagem de Movimento Bancário."
                Else
                    Rst.ret = Convert.ToInt32(Convert.ToDecimal(newId))
                End If
            End Using
        Catch ex As Exception
            Rst.message = "Não foi possível Contar Movimento Bancário"
            Rst.finalize = String.Format("Contador Operação Bancária-{0}", ex.Message)
        End Try
        Return Rst
    End Function

    ''' <summary>
    ''' Sets the xWhere filter text so the query that GetParcela builds from the form's controls is
    ''' limited to this installment, then clears it so later queries are unfiltered. For installment
    ''' 3, the text is " And Parcela=" followed by the DBNumber form of 3.
    ''' </summary>
    Private Sub ExitBaixa(dgr As DataGridViewRow)
        Me.cmdTrocaPlano.Enabled = False
        Me.Controls("xWhere").Text = " And Parcela=" + Aplicacao.DBNumber(dgr.Cells("Parcela").FormattedValue)
        GetParcela(dgr.Index)
        Me.Controls("xWhere").Text = ""
        Me.clsCtrls.DGVActiveCell(Me.FGrade, dgr.Index, "Parcela")
        Me.FGrade.Focus()
    End Sub

    ''' <summary>
    ''' Query names come from the get and getcodigo attributes of the XML in cmdComercial.Tag;
    ''' control values are substituted into the query text. The first result row overwrites grid row
    ''' nRow, and the row and the totals are recalculated. This only happens when the connection
    ''' succeeded.
    ''' </summary>
    Private Sub GetParcela(nRow As Integer)
        Dim Elem = XElement.Parse(CStr(Me.cmdComercial.Tag))
        Dim nGet = Me.clsGetTable.GetFormQuery(Me.Name, Elem.@get, Elem.@getcodigo)
        Dim QueryLoad As String = Me.clsValue.ReplaceCtrlString(Me.Controls, nGet(0), nGet(1), 1, ":")
        Dim isConnect As Boolean
        Dim dtbResult As DataTable = Me.clsGetTable.DTReturn(QueryLoad, Nothing, ETL.Global.SQLConnect, False, False, isConnect)
        If isConnect Then
            Aplicacao.dtrowTodgrow(dtbResult.Rows(0), Me.FGrade.Rows(nRow))
            RecalLinha(Me.FGrade.Rows(nRow))
            SumRowsCols()
        End If
    End Sub

    ''' <summary>
    ''' Accepts the edit only when Emissao is on or before the new due date. EditedFormattedValue is
    ''' read because the edit is not committed yet.
    ''' </summary>
    Private Function PosVencimento(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        PosVencimento = True
        With Me.FGrade
            PosVencimento = CDate(.CurrentRow.Cells("Emissao").FormattedValue) <= CDate(.CurrentRow.Cells("Vencimento").EditedFormattedValue)
        End With
    End Function

    ''' <summary>
    ''' Picks the column to focus next from the active view, and stores the changed element back in
    ''' the header tag so later reads see it.
    ''' </summary>
    Private Function PreVencimento(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        PreVencimento = True
        Select Case brVisoes.Tag.ToString
            Case cmdComercial.Name
                Elem.@focusfound = "Valor"
            Case Else
                Elem.@focusfound = "FormaPagto"
        End Select
        Me.FGrade.Columns(CurCell.ColumnIndex).HeaderCell.Tag = Elem.ToString
    End Function
    ''' <summary>
    ''' Same date rule as PosVencimento, applied to the cell being edited.
    ''' </summary>
    Private Function PosDTRecorrencia(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        PosDTRecorrencia = True
        With Me.FGrade
            PosDTRecorrencia = CDate(.CurrentRow.Cells("Emissao").FormattedValue) <= CDate(CurCell.EditedFormattedValue)
        End With
    End Function
    Private Function PreAbatimento(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        PreAbatimento = True
        Select Case brVisoes.Tag.ToString
            Case cmdComercial.Name
                Elem.@focusfound = "Complemento"
            Case Else
                Elem.@focusfound = "BancoNr"
        End Select
        Me.FGrade.Columns(CurCell.ColumnIndex).HeaderCell.Tag = Elem.ToString
    End Function

    ''' <summary>
    ''' Rejects a descontopg percentage above 100 by returning False. For example, 120 is refused,
    ''' while 15 is accepted and recalculates the row.
    ''' </summary>
    Private Function CalcDesconto(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        CalcDesconto = True
        With Me.FGrade.Rows(CurCell.RowIndex)
            If CurCell.OwningColumn.Name = "descontopg" And CDec(CurCell.EditedFormattedValue) > 100 Then
                Return Not CalcDesconto
            Else
                SumRow(CurCell, Elem)
            End If
        End With
    End Function

    ''' <summary>
    ''' Interest and fine edits need only a row recalculation.
    ''' </summary>
    Private Function CalcJuros(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        CalcJuros = True
        With Me.FGrade.Rows(CurCell.RowIndex)
            SumRow(CurCell, Elem)
        End With
    End Function

    Private Function CalcMulta(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        CalcMulta = True
        With Me.FGrade.Rows(CurCell.RowIndex)
            SumRow(CurCell, Elem)
        End With
    End Function

    ''' <summary>
    ''' Copies BancoNr from the browse grid's current row and blanks both account fields, so no
    ''' account of the previous bank is kept.
    ''' </summary>
    Private Function ClearConta(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        ClearConta = True
        Dim nRow As Integer
        nRow = CurCell.RowIndex
        CurCell.Value = Me.fgBrowse.CurrentRow.Cells("BancoNr").Value
        Me.FGrade.Rows(nRow).Cells("ContaBancaria").Value = ""
        Me.FGrade.Rows(nRow).Cells("BancoContaNr").Value = ""
    End Function

    Private Function GetCol(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        GetCol = Me.clsDGV.DGVGetCol(CurCell, Elem)
    End Function

    ''' <summary>
    ''' In any other view the focusfound attribute is left as it came.
    ''' </summary>
    Private Function PreValor(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        PreValor = True
        Select Case brVisoes.Tag.ToString
            Case cmdComercial.Name, cmdPago.Name
                Elem.@focusfound = "OutrosAcrescimos"
            Case cmdPagadoria.Name
                Elem.@focusfound = "Multa"
            Case Else
        End Select
        Me.FGrade.Columns(CurCell.ColumnIndex).HeaderCell.Tag = Elem.ToString
    End Function

    ''' <summary>
    ''' Splits the gap between ValorReajustado and Valor into OutrosAcrescimos or Abatimento. With
    ''' Valor 100, Reajustado 110 gives OutrosAcrescimos 10.00; Reajustado 95 gives Abatimento 5.00.
    ''' RecalLinha then rebuilds ValorReajustado as Valor + OutrosAcrescimos - Abatimento, which
    ''' gives back the typed value. Zero literals use a comma decimal separator.
    ''' </summary>
    Private Function calcReajustado(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        calcReajustado = True
        With Me.FGrade.Rows(CurCell.RowIndex)
            Select Case True
                Case CDec(.Cells("ValorReajustado").EditedFormattedValue) > CDec(.Cells("Valor").EditedFormattedValue)
                    .Cells("Abatimento").Value = "0,00"
                    .Cells("OutrosAcrescimos").Value = Math.Round(CDec(.Cells("ValorReajustado").EditedFormattedValue) - CDec(.Cells("Valor").EditedFormattedValue), 2, MidpointRounding.AwayFromZero)
                Case CDec(.Cells("ValorReajustado").EditedFormattedValue) < CDec(.Cells("Valor").EditedFormattedValue)
                    .Cells("OutrosAcrescimos").Value = "0,00"
                    .Cells("Abatimento").Value = Math.Round(CDec(.Cells("Valor").EditedFormattedValue) - CDec(.Cells("ValorReajustado").EditedFormattedValue), 2, MidpointRounding.AwayFromZero)
                Case CDec(.Cells("ValorReajustado").EditedFormattedValue) = CDec(.Cells("Valor").EditedFormattedValue)
                    .Cells("Abatimento").Value = "0,00"
                    .Cells("OutrosAcrescimos").Value = "0,00"
                Case Else
                    .Cells("Abatimento").Value = "0,00"
                    .Cells("OutrosAcrescimos").Value = "0,00"
            End Select
            RecalLinha(Me.FGrade.Rows(CurCell.RowIndex))
        End With
        SumRowsCols()
    End Function

    Private Function SumRow(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        SumRow = True
        With Me.FGrade.Rows(CurCell.RowIndex)
            RecalLinha(Me.FGrade.Rows(CurCell.RowIndex))
        End With
        SumRowsCols()
    End Function

    ''' <summary>
    ''' EndEdit commits the pending cell edit first, so the .Value reads below see it. A row with
    ''' AcordoNr -1 only gets ValorReajustado zeroed.
    ''' </summary>
    Private Function RecalLinha(dgr As DataGridViewRow) As Boolean
        RecalLinha = True
        Dim PerdaFin As Decimal
        Dim Acordo As Decimal = 0
        PerdaFin = 0
        Me.FGrade.EndEdit()
        With dgr
            If Not (.Cells("AcordoNr").FormattedValue = "-1") Then
                If CDec(.Cells("PerdaFin").Value) = 0 Then
                    .Cells("PerdaFin").Value = "0,00"
                End If
                .Cells("ValorReajustado").Value = .Cells("Valor").Value + .Cells("OutrosAcrescimos").Value - .Cells("Abatimento").Value
                .Cells("VLReceber").Value = .Cells("ValorReajustado").Value
                Dim hoje = CDate(Now.ToShortDateString)
                ' Fine, interest and discount are recomputed only while unpaid; a paid row keeps
                ' its stored values.
                If .Cells("Recebidoem").FormattedValue = "" Then
                    If CDate(.Cells("Vencimento").FormattedValue) < hoje Then
                        ' Example: VLReceber 1000, Multa 2, JuroDia 0.1 and 5 days overdue give
                        ' vMulta 20.00 and vJuroDia 1000 × 0.001 × 5 = 5.00, so VlReceber becomes
                        ' 1025.00.
                        .Cells("vMulta").Value = Math.Round(CDec((.Cells("VLReceber").Value * .Cells("Multa").Value) / 100), 2, MidpointRounding.AwayFromZero)
                        .Cells("vJuroDia").Value = Math.Round(CDec(.Cells("VLReceber").Value * (.Cells("JuroDia").Value / 100) * DateDiff("d", .Cells("Vencimento").Value, hoje)), 2, MidpointRounding.AwayFromZero)
                    Else
                        .Cells("vMulta").Value = "0,00"
                        .Cells("vJuroDia").Value = "0,00"
                    End If
                    ' The day count is positive when the due date is ahead. Due in 10 days with
                    ' DiasLimite 5 grants the discount; due in 3 days does not.
                    If DateDiff("d", hoje, .Cells("Vencimento").Value) >= .Cells("DiasLimite").Value Then
                        .Cells("vDesconto").Value = Math.Round(CDec((.Cells("VLReceber").Value * .Cells("Descontopg").Value) / 100), 2, MidpointRounding.AwayFromZero)
                    Else
                        .Cells("vDesconto").Value = "0,00"
                    End If
                End If
                .Cells("VlReceber").Value = Math.Round(CDec(.Cells("ValorReajustado").Value + .Cells("vMulta").Value + .Cells("vJuroDia").Value - .Cells("vDesconto").Value), 2, MidpointRounding.AwayFromZero)
                ' A non-partial installment's Saldo is VlReceber minus ValorRecebido plus
                ' PerdaFin; a partial one shows 0.
                If Val(.Cells("parcial").Value) = 0 Then
                    .Cells("Saldo").Value = Math.Round(CDec(.Cells("VlReceber").Value - .Cells("ValorRecebido").Value + .Cells("PerdaFin").Value), 2, MidpointRounding.AwayFromZero)
                Else
                    .Cells("Saldo").Value = "0,00"
                End If
            Else
                .Cells("ValorReajustado").Value = "0,00"
            End If
        End With
    End Function

    ''' <summary>
    ''' The cases are tested in order and the first true one wins. Returns 0 unless a save ran and
    ''' returned its own count. A False from VDUPDate stops without a message here.
    ''' </summary>
    Private Function UPDateForm() As Integer
        UPDateForm = 0
        Select Case True
            Case Me.Controls("lbCancelado").Visible
                MessageBox.Show(TTipForm.GetToolTip(Me.Controls("lbCancelado")), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Case Not VDUPDate()
            Case Val(Me.FGrade.Rows(0).Cells("Parcela").FormattedValue) = 0
                MessageBox.Show("Necessário gerar parcelas!", Me.Text, MessageBoxButtons.OK)
                Me.cmdGerar.Focus()
            ' For a new record, the Valor cell of the first grid row must equal the VLReceber
            ' text.
            Case Me.Controls("PagarNr").Text = "" And (Not (Me.FGrade.Rows(0).Cells("Valor").Value = Me.Controls("VLReceber").Text))
                MessageBox.Show("Total da coluna Valor Original deve ser igual ao valor do documento." + vbCr + vbCr +
                                "Acerte o valor dos títulos antes de gravar!", Me.Text, MessageBoxButtons.OK)
            Case Else
                ' Moves to the first row before saving.
                nRowChange = 0
                Me.clsCtrls.DGVActiveCell(Me.FGrade, nRowChange, "Parcela")
                ' An empty PagarNr means insert; ModoInsert 0 means edit; any other mode saves a
                ' plan change.
                Select Case True
                    Case Me.Controls("PagarNr").Text = ""
                        UPDateForm = InserirForm()
                    Case ModoInsert = 0
                        UPDateForm = EditarForm()
                    Case Else
                        UPDateForm = EditarTrocaPlano()
                End Select
                ' On success, input is cancelled, and the form returns to its caller when it was
                ' opened with a dialog handle.
                If UPDateForm > 0 Then
                    CancelInput(Me.dialogForms.Hwnd = IntPtr.Zero)
                    If Not Me.dialogForms.Hwnd = IntPtr.Zero Then ReturnCaller()
                End If
        End Select
    End Function

End Class
