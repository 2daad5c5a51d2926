Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Galdenix
Imports FragsChk

Partial Public Class Cobranca
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Collects the text boxes in the button's container whose "insert" tag is ".pc." and writes
    ''' the filled ones into RCTitulos for every selected grid row, all inside one transaction. It
    ''' returns True only when every row update touched a row and the commit went through.
    ''' </summary>
    Private Function TrocarContas(sender As Galdenix.Button) As Boolean
        ' When all tagged boxes are empty, it stops here, before a SET list with no columns can be
        ' built.
        If (From T As TextBox In sender.Parent.Controls.OfType(Of TextBox)() Where OForm.XETag.Attribute(T, "insert") = ".pc." Select T).ToList.All(Function(X) X.Text = "") Then
            MessageBox.Show("Necessário informar ao menos uma Conta.", Me.Text,
                                   MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        Dim Log As (nRet As Integer, Msg As String, LogEX As String) = (0, "", "")
        Dim Parms As New List(Of SqlParameter)
        Dim SQLUpdate As String
        ' Only filled boxes take part. Each box's name is used as both the column name and the
        ' parameter name, so a box named X adds "X=@X," to the statement. CDec runs before the
        ' transaction starts, so a non-numeric box throws here.
        Dim lCtrls = (From T As TextBox In sender.Parent.Controls.OfType(Of TextBox)() Where OForm.XETag.Attribute(T, "insert") = ".pc." And T.Text <> "" Select T).ToList
        SQLUpdate = "Update RCTitulos Set "

        For Each Ctrl In lCtrls
            SQLUpdate &= $"{Ctrl.Name}=@{Ctrl.Name},"
            Parms.Add(New SqlParameter($"@{Ctrl.Name}", CDec(Ctrl.Text)))
        Next
        ' The trailing comma is trimmed. The ReceberNr value is appended separately for each row
        ' inside the loop.
        SQLUpdate = SQLUpdate.TrimEnd(",") & " Where ReceberNr="

        Using Trans As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
            Try
                ' One command and one parameter set serve every row. Only CommandText changes
                ' between executions.
                Using CommandX As New SqlCommand("", ETL.[Global].SQLConnect, Trans)
                    CommandX.Parameters.AddRange(Parms.ToArray)

                    For Each Row As DataGridViewRow In FGrade.SelectedRows
                        CommandX.CommandText = $"{SQLUpdate}{Row.Cells("ReceberNr").Value}"
                        Log.nRet = CommandX.ExecuteNonQuery
                        ' A row that matches nothing aborts the whole batch, and the rollback also
                        ' undoes the rows already updated.
                        If Log.nRet = 0 Then Throw New AGEClass.DataException($"Não foi possível trocar conta(s) Receber nº {Row.Cells("ReceberNr").FormattedValue}.")
                    Next
                End Using
                Trans.Commit()
                Log.Msg = $"Conta(s) trocada(s) com sucesso."
            Catch eX As AGEClass.DataException
                Trans.Rollback()
                Log.nRet = 0
                Log.Msg = eX.Message
            Catch eX As Exception
                Trans.Rollback()
                Log.nRet = 0
                Log.Msg = $"Não foi possível trocar conta(s)."
                Log.LogEX = eX.Message
            End Try
        End Using

        ' On success the grid is reloaded. Compromisso is saved before getPesquisa and restored
        ' after it, so it keeps its value across the reload. RowVisaoFind then runs on the
        ' reloaded grid.
        If Log.nRet > 0 Then
            Dim Compromisso = Me.Compromisso
            getPesquisa(curVisao)
            Me.Compromisso = Compromisso
            RowVisaoFind()
        End If

        If Log.LogEX <> "" Then AGESaveLog($"{Name}-TrocarContas", Log.Msg, Log.LogEX)
        MessageBox.Show(Log.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

        Return Log.nRet > 0
    End Function

    Private Sub InitGrade(nRows As Integer)
        ' nRowHeightMin is taken from dgHeader before either grid is rebuilt.
        nRowHeightMin = dgHeader.ColumnHeadersHeight
        With FGrade
            .ColumnHeadersHeight = .RowTemplate.Height
            .Rows.Clear()
            .Columns.Clear()
            .RowTemplate.ReadOnly = True
            ' FGrade's columns are rebuilt from xmlGrade and are not sortable. Rows and columns
            ' were cleared first, so nothing from an earlier layout remains.
            clsDGV.XmlDGV(FGrade, xmlGrade, 1, DataGridViewColumnSortMode.NotSortable, 0)
            dgHeader.Columns.Clear()
            ' dgHeader gets clones of FGrade's columns plus a single row, so both grids share one
            ' layout. Clones are needed because a DataGridViewColumn can belong to only one grid.
            For Each Column As DataGridViewColumn In .Columns
                dgHeader.Columns.Add(Column.Clone)
            Next
            dgHeader.Rows.Add(1)

            .ClearSelection()
            dgHeader.ClearSelection()
        End With

    End Sub

    Private Function ContarOperacao(Trans As SqlTransaction, Contador As String) As (nRet As Integer, Msg As String, LogEX As String)
        Dim Log As (nRet As Integer, Msg As String, LogEX As String) = (0, "", "")
        Dim Parms As New List(Of SqlParameter)
        Dim sSQL As String = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"}, {0, 0, Contador, 1, 0}, Parms)
        Try
            Using CommandX = New SqlCommand With {.CommandText = sSQL, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                CommandX.Parameters.AddRange(Parms.ToArray)
                CommandX.ExecuteNonQuery()
                Dim Vr = CommandX.Parameters("@Contador").Value
                ' The value is converted through Decimal to Integer.
                If Vr Is Nothing Then Log.Msg = $"Falha na contagem de Movimento Bancário." Else Log.nRet = CInt(Convert.ToDecimal(Vr))
            End Using
        Catch exn As Exception
            Log.Msg = $"Não foi possível Contar Movimento Bancário"
            Log.LogEX = $"Contador Operação Bancária-{exn.Message}"
        End Try
        Return Log
    End Function

    ''' <summary>
    ''' Settles the current grid row in one transaction. The steps run in this order: number a bank
    ''' operation, update RCTitulos, insert Bancomv, update the BancoConta balance, post the
    ''' difference and the fee if there are any, commit, and finally run ExitBaixa.
    ''' </summary>
    Private Function BaixarUTitulo(F As Form) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim pTarifa As Decimal = CDec(OForm.XETag.Text(F.Controls("Tarifa")))
        Dim pDiferenca As Decimal = CDec(F.Controls("Diferenca").Text)
        Dim isCompensada As Boolean = CType(F.Controls("Compensada"), CheckBox).Checked
        'Update RCTitulos
        Dim Ctrls As IEnumerable(Of Control) = clsForm.SelectCtrls(F.Controls, "insert", {"RCT."})
        Dim SQL As String() = {""}
        SQL(0) = clsForm.ControlsUpdate(Ctrls, 1)
        Dim pLancarPara As Control = (From X As Control In Ctrls
                                      Where X.Name.ToLower = "lancarpara").SingleOrDefault
        'Movimento Bancário
        Ctrls = clsForm.SelectCtrls(F.Controls, "insert", {"BMV."})
        Dim Fields As String() = clsForm.ControlsInsert(Ctrls, 2)
        Dim pDtVencimento As Control = (From X As Control In Ctrls
                                        Where X.Name.ToLower = "vencimento").SingleOrDefault
        'Where...
        Dim lParam As New List(Of SqlParameter)
        ' These two parameters are used only by the closed-period check in the batch below.
        lParam.Add(New SqlParameter("@BancoContaNr", CDec(F.Controls("BancoContaNr").Text)))
        lParam.Add(New SqlParameter("@Dia", CDate(F.Controls("RecebidoEm").Text)))

        Dim Log As (nRet As Integer, Msg As String, LogEX As String) = (0, "", "")
        Dim wR As DataGridViewRow
        wR = FGrade.CurrentRow
        Using Trans As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
            Try
                'OP Bancária
                Log = ContarOperacao(Trans, "OPBancariaNr")
                If Log.nRet = 0 Then Throw New AGEClass.DataException(Log.Msg)
                Dim OPBancariaNr As String = CStr(Log.nRet)
                wR.Cells("OPBancariaNr").Value = OPBancariaNr
                SQL(0) &= $",OPBancariaNr={OPBancariaNr}"
                ' The filter matches only a title and parcel that has no OPBancariaNr yet. An
                ' already settled title updates zero rows, and that aborts the settlement.
                Dim Where1 As String = $" Where ReceberNr={DBNumber(wR.Cells("ReceberNr").FormattedValue)} And Parcela={DBNumber(wR.Cells("Parcela").FormattedValue)} And IsNull(OPBancariaNr,0)=0"
                ' If the account has any reconciliation day on or after the receipt date, the
                ' batch returns a message with the latest such day instead of updating. Otherwise
                ' it updates and returns @@ROWCOUNT. Example: the account is reconciled through
                ' the 31st and the receipt is dated the 15th; the message names the 31st.
                Dim BucaBC As String = $"Declare @xDia as Date;
select Top 1 @xDia=Dia from BancoConciliacao where BancoContaNr=@BancoContaNr and Dia>=@Dia order by Dia Desc
if Not @xDia is Null begin
        select Concat('Período fechado! Não são permitidos novos lançamentos com data inferior ou igual a ', Format(@xDia,'dd/MM/yyyy')) ret
    end
else Begin
        UPDate RCTitulos Set {SQL(0)}{Where1}
        Select @@ROWCOUNT ret
    end"
                Using CommandX As New SqlCommand With {.CommandText = BucaBC, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                    CommandX.Parameters.AddRange(lParam.ToArray)
                    'UPDate RCTitulos
                    Dim vRT As Object = CommandX.ExecuteScalar()
                    If vRT Is Nothing Then Throw New AGEClass.DataException($"Não foi possível baixar Título.")
                    ' A numeric result is the row count, and zero aborts. Non-numeric text is the
                    ' closed-period message, which is thrown so that the user sees it.
                    If OForm.Funcs.IsNumeric(CStr(vRT)) Then
                        If CDec(vRT) = 0 Then Throw New AGEClass.DataException($"Não foi possível baixar Título.")
                        Log.nRet = CInt(CDec(vRT))
                    Else
                        Throw New AGEClass.DataException(vRT.ToString)
                    End If
                    ' Lancamento takes the Vencimento control's date as yyyyMMdd. A compensated
                    ' movement also gets Compensacao on that date and OPCompensacao equal to the
                    ' operation number. Otherwise those two are Null and 0.
                    Fields(0) &= ",OPOrigem,OPBancariaNr,Lancamento,Compensacao,OPCompensacao"
                    Fields(1) &= $",0,{OPBancariaNr},'{CDate(pDtVencimento.Text):yyyyMMdd}'"
                    If isCompensada Then
                        Fields(1) &= $",'{CDate(pDtVencimento.Text):yyyyMMdd}',{OPBancariaNr}"
                    Else
                        Fields(1) &= ",Null,0"
                    End If
                    'Cria Movimento Bancário
                    Dim sInsert As String = $"Insert Into Bancomv ({Fields(0)}) Values({Fields(1)})"
                    ' The command is reused for this insert. @BancoContaNr and @Dia stay attached
                    ' to it but are not referenced.
                    CommandX.CommandText = sInsert
                    Log.nRet = CommandX.ExecuteNonQuery()
                    If Log.nRet = 0 Then Throw New AGEClass.DataException($"Não foi possível lançar Movimento Bancário.")

                    Dim CtrlsConta As IEnumerable(Of Control) = clsForm.SelectCtrls(F.Controls, "insert", {"BCK"})
                    Dim Where As String = " Where " & clsForm.ControlsWhere(CtrlsConta, 0)
                    Dim pValor As Control = (From X As Control In Ctrls
                                             Where X.Name.ToLower = "valor").SingleOrDefault
                    'Atualiza Saldo Disponível
                    Dim UPDateConta As String = $"UPDate BancoConta Set {IIf(isCompensada, "Saldo=IsNull(Saldo,0)+", "Vinculado=IsNull(Vinculado,0)+")}{DBNumber(pValor.Text)}{Where}"
                    CommandX.CommandText = UPDateConta
                    Log.nRet = CommandX.ExecuteNonQuery()
                    If Log.nRet = 0 Then Throw New AGEClass.DataException($"Não foi possível atualizar Saldo da Conta.")

                    'Lança Diferença
                    If pLancarPara.Text <> "" Then
                        ' The difference is posted only when LancarPara has text, and it is dated
                        ' from EmissaoSaldo.
                        Log.nRet = LancarDiferenca(Trans, wR, pLancarPara.Text, pDiferenca, CDate(F.Controls("EmissaoSaldo").Text))
                        If Log.nRet = 0 Then Throw New AGEClass.DataException($"Não foi possível lançar Diferença.")
                    End If

                    'Lança Tarifa e Juros
                    If pTarifa < 0 Then
                        ' The fee is posted only when pTarifa is negative. Zero or positive skips
                        ' this step.
                        Log.nRet = LancarTarifa(Trans, pDtVencimento.Text, pTarifa, Where, F)
                        If Log.nRet = 0 Then Throw New AGEClass.DataException($"Não foi possível lançar Tarifa.")
                    End If
                End Using
                Trans.Commit()
                Try
                    ' ExitBaixa runs after the commit. If it fails, the error is logged, but the
                    ' settlement stands and nRet stays positive.
                    ExitBaixa(FGrade.CurrentRow)
                Catch eX As Exception
                    Log.LogEX = eX.Message
                End Try
            Catch eX As AGEClass.DataException
                Trans.Rollback()
                Log.nRet = 0
                Log.Msg = eX.Message
            Catch eX As Exception
                Trans.Rollback()
                Log.nRet = 0
                Log.Msg = $"Não foi possível atualizar Título."
                Log.LogEX = eX.Message
            End Try
        End Using
        Cursor.Current = Cursors.Default
        If Log.LogEX <> "" Then AGESaveLog($"{Name}-BaixarUTitulo", Log.Msg, Log.LogEX)
        ' On success Msg is empty, so no message box appears.
        If Log.Msg <> "" Then MessageBox.Show(Log.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return Log.nRet > 0
    End Function

End Class
