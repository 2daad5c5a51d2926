' Performs batch actions on the selected rows of the receivables grid FGrade inside SQL
' transactions: settling titles under one bank operation number, moving Receber rows to other
' projects or CDCs, and inserting a difference installment. Each action opens a transaction on
' SQLConnect and runs one command per selected row. It commits only when every step affected rows;
' otherwise it rolls back and shows the message. Compromisso keeps the current row's key and
' column so that RowVisaoFind can select the same row again after the grid is reloaded.
Imports AGE.AGEDeclares
Imports AGE.AGEFunctions
Imports AGE.AGETables
Imports AGE.AGEForms

Imports AGE.AGEGrid.DGV
Imports AGE.AGEClass
Imports FragButtons
Imports FragsCntrls.Frag
Imports System.Text.RegularExpressions
Imports AGE.AGEDeclares.AGETypes
Imports ETL

Partial Public Class Cobranca
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Valor holds the ReceberNr, not an amount, and Campo holds the current column name.
    ''' SetCompromisso fills this field, and RowVisaoFind reads it.
    ''' </summary>
    Private Compromisso As (Valor As Decimal, Parcela As Decimal, Campo As String)

    ''' <summary>
    ''' Returns True only when the whole batch commits. The order is: get an operation number,
    ''' update each selected title, insert one bank movement, update the account balance, then post
    ''' the fee if there is one. Any failure rolls back every step.
    ''' </summary>
    Private Function BaixarNTitulos(F As Form) As Boolean

        Cursor.Current = Cursors.WaitCursor

        ' Only a negative fee leads to a LancarTarifa call further down.
        Dim Tarifa As Decimal = OForm.XETag.Text(F.Controls("Tarifa"))
        Dim Compensada As Boolean = CType(F.Controls("Compensada"), CheckBox).Checked

        ' Controls tagged "RTS." supply the SET clause that is shared by all titles. Controls
        ' tagged "BMV." supply the bank movement INSERT, where index 0 is the column list and
        ' index 1 the values.
        Dim sqlColsUpdate = clsForm.SelectCtrls(F.Controls, "insert", "RTS.")
        Dim CtrlsUpdate() As String = {clsForm.ControlsUpdate(sqlColsUpdate, 1)}
        Dim sqlColsInsert = clsForm.SelectCtrls(F.Controls, "insert", "BMV.")
        Dim CtrlsInsert() As String = clsForm.ControlsInsert(sqlColsInsert, 2)
        ' SingleOrDefault gives Nothing when no control matches, and it throws if two controls
        ' match.
        Dim Vencimento As Control = sqlColsInsert.Where(Function(X) X.Name.ToLower = "vencimento").SingleOrDefault

        ' Grid columns tagged "RTK" form each row's WHERE key. Grid columns tagged "RTS." add
        ' per-row SET values.
        Dim sqlColsTitulos = clsDGV.SelectCols(FGrade, "insert", "RTK")
        Dim sqlColsUpdTits = clsDGV.SelectCols(FGrade, "insert", "RTS.")

        ' These parameters are added to Cmd only once, so they stay attached to every later
        ' command run through Cmd.
        Dim pars As New List(Of SqlClient.SqlParameter) From {
            New SqlClient.SqlParameter("@BancoContaNr", CDec(F.Controls("BancoContaNr").Text)),
            New SqlClient.SqlParameter("@Dia", CDate(F.Controls("RecebidoEm").Text))
            }

        ' Item1 holds a count or a number, Item2 the message for the user, and Item3 the detail
        ' written to the log.
        Dim Ret As (Integer, String, String) = (0, "", "")
        Using Trans As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
            Try

                Ret = ContarOperacao(Trans, "OPBancariaNr")

                ' ContarOperacao signals failure with zero in Item1 and puts the reason in Item2.
                If Ret.Item1 = 0 Then Throw New AGEClass.DataException(Ret.Item2)

                Dim strOPBancariaNr As String = CStr(Ret.Item1)

                Using Cmd As New SqlClient.SqlCommand With {.Connection = SQLConnect, .Transaction = Trans}
                    With Cmd
                        .Parameters.AddRange(pars.ToArray)

                        For Each dgr As DataGridViewRow In FGrade.SelectedRows

                            dgr.Cells("OPBancariaNr").Value = strOPBancariaNr

                            ' The IsNull(OPBancariaNr,0)=0 condition skips titles that are already
                            ' settled. Such a title matches no rows, and that aborts the whole
                            ' batch.
                            Dim sqlUpd As String =
                                $"UPDate RCTitulos Set {CtrlsUpdate(0)},{clsDGV.CellsSqlUpd(dgr, sqlColsUpdTits, 0)}
 Where {clsDGV.CellsSqlWhere(dgr, sqlColsTitulos)} And IsNull(OPBancariaNr,0)=0"

                            ' Returns a text message instead of running the update when the
                            ' account has a reconciled day on or after @Dia. For example, with
                            ' 10/05 and 20/05 reconciled and @Dia 15/05, @xDia becomes 20/05 and
                            ' the message quotes that date.
                            Dim sqlText As String = $"Declare @xDia as Date;
select Top 1 @xDia=Dia from BancoConciliacao where BancoContaNr=@BancoContaNr and Dia>=@Dia order by Dia Desc
if Not @xDia is Null begin
        select Concat('Período fechado! Não são permitidos novos lançamentos com data inferior ou igual a ', Format(@xDia,'dd/MM/yyyy')) ret
    end
else Begin
        {sqlUpd}
        Select @@ROWCOUNT ret
    end"

                            .CommandText = sqlText

                            Dim Res As Object = .ExecuteScalar

                            ' A Nothing result means no reply. A numeric result is the row count,
                            ' where 0 means the key matched nothing. Any other text is the
                            ' closed-period message and is raised as is.
                            Select Case True
                                Case Res Is Nothing
                                    Throw New AGEClass.DataException($"Não foi possível baixar Título {dgr.Cells("Titulox").FormattedValue}")
                                Case OForm.Funcs.IsNumeric(CStr(Res))
                                    If CDec(Res) = 0 Then Throw New AGEClass.DataException($"Não foi possível baixar Título {dgr.Cells("Titulox").FormattedValue}")
                                    Ret.Item1 = CInt(CDec(Res))
                                Case Else
                                    Throw New AGEClass.DataException(Res.ToString)
                            End Select

                        Next

                        ' OPOrigem is fixed at 0. Lancamento takes Vencimento formatted as
                        ' yyyyMMdd.
                        Dim sqlCols As String = ",OPOrigem,OPBancariaNr,Lancamento,Compensacao,OPCompensacao"
                        Dim sqlValo As String = "," & "0" & "," & strOPBancariaNr & ",'" & CDate(Vencimento.Text).ToString("yyyyMMdd") & "'"

                        ' A cleared payment also fills Compensacao with the same date and
                        ' OPCompensacao with the operation number. Otherwise they get Null and 0.
                        If Compensada Then
                            sqlValo &= ",'" & CDate(Vencimento.Text).ToString("yyyyMMdd") & "'," & strOPBancariaNr
                        Else
                            sqlValo &= ",Null,0"
                        End If

                        ' One movement is inserted for the whole batch, not one per title.
                        Dim sqlIns As String = $"Insert Into Bancomv ({CtrlsInsert(0)}{sqlCols}) Values({CtrlsInsert(1)}{sqlValo})"

                        .CommandText = sqlIns

                        Ret.Item1 = .ExecuteNonQuery

                        If Ret.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível lançar Movimento Bancário.")

                        'saldo

                        Dim sqlColsBCwhere = clsForm.SelectCtrls(F.Controls, "insert", "BCK")
                        ' The "BCK" controls pick the BancoConta row, and LancarTarifa reuses the
                        ' same WHERE clause.
                        Dim sqlWhereTarifa As String = " Where " & clsForm.ControlsWhere(sqlColsBCwhere, 0)

                        Dim Valor As Control = sqlColsInsert.Where(Function(X) X.Name.ToLower = "valor").SingleOrDefault

                        ' A cleared amount is added to Saldo; otherwise it goes to Vinculado.
                        ' IsNull treats an empty column as zero.
                        Dim sqlSaldo As String = "UPDate BancoConta Set " & IIf(Compensada, "Saldo=IsNull(Saldo,0)+", "Vinculado=IsNull(Vinculado,0)+") & Aplicacao.DBNumber(Valor.Text) & sqlWhereTarifa

                        .CommandText = sqlSaldo

                        Ret.Item1 = .ExecuteNonQuery

                        If Ret.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Saldo da Conta.")

                        If Tarifa < 0 Then

                            Ret.Item1 = LancarTarifa(Trans, Vencimento.Text, Tarifa, sqlWhereTarifa, F)

                            If Ret.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível lançar Tarifa.")

                        End If

                    End With
                End Using

                ' The commit happens before the refresh. A failure in ExitBaixa is only logged
                ' through Item3, so the method still returns True.
                Trans.Commit()

                Try
                    ExitBaixa(FGrade.CurrentRow)
                Catch X As Exception
                    Ret.Item3 = X.Message
                End Try

            Catch X As AGEClass.DataException
                ' The message of a DataException is shown to the user as it is.
                Trans.Rollback()
                Ret.Item1 = 0
                Ret.Item2 = X.Message

            Catch X As Exception
                ' Any other error shows a generic text, and its detail goes to the log.
                Trans.Rollback()
                Ret.Item1 = 0
                Ret.Item2 = "Não foi possível atualizar Título(s)."
                Ret.Item3 = X.Message
            End Try
        End Using

        Cursor.Current = Cursors.Default

        If Ret.Item3 <> "" Then DGCodes.AGESaveLog($"{Me.Name}-BaixarNTitulo", Ret.Item2, Ret.Item3)
        If Ret.Item2 <> "" Then MessageBox.Show(Ret.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' Item1 holds the result of the last step that ran, which is positive when every step
        ' succeeded.
        Return Ret.Item1 > 0

    End Function

    ''' <summary>
    ''' Records the current row before the dialog opens. The result is read from the sender's
    ''' "return" tag attribute after ShowForm returns.
    ''' </summary>
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean

        SetCompromisso()

        Dim EditControls As New EditControl With {.ShowInTaskbar = False}
        EditControls.ShowForm(sender, "")

        Return OForm.XETag.Attribute(sender, "return") = "true"

    End Function

    ''' <summary>
    ''' Sets the user number and moves the form 32 pixels to the left. It always returns True.
    ''' </summary>
    Private Function InfoProjeto(F As Form) As Boolean

        F.Controls("UsuarioNr").Text = keyUserNr
        F.Left -= 32

        Return True

    End Function

    Private Function TrocarProjetos(sender As Galdenix.Button) As Boolean

        Dim Ret As (Rows As Integer, Msg As String, Log As String) = (0, "", "")

        Dim sqlWhere As New List(Of SqlClient.SqlParameter)
        Dim sqlCommand As String = "Update Receber Set "

        Dim lstTXTBoxes = sender.Parent.Controls.OfType(Of TextBox)().Where(Function(T) OForm.XETag.Attribute(T, "insert") = ".pc." And T.Text <> "").ToList

        For Each T As TextBox In lstTXTBoxes
            sqlCommand &= $"{T.Name}=@{T.Name},"
            sqlWhere.Add(New SqlClient.SqlParameter($"@{T.Name}", CDec(T.Text)))
        Next

        ' Removes the comma left after the last assignment.
        sqlCommand = sqlCommand.TrimEnd(",") & " Where ReceberNr="

        Using Trans As SqlClient.SqlTransaction = SQLConnect.BeginTransaction

            Try

                Using cmd As New SqlClient.SqlCommand("", SQLConnect, Trans)

                    cmd.Parameters.AddRange(sqlWhere.ToArray)

                    ' The same parameters serve every row, and only CommandText changes.
                    For Each dgr As DataGridViewRow In FGrade.SelectedRows

                        cmd.CommandText = $"{sqlCommand}{dgr.Cells("ReceberNr").Value}"
                        Ret.Rows = cmd.ExecuteNonQuery

                        ' A row that matches nothing aborts and rolls back all the swaps.
                        If Ret.Rows = 0 Then Throw New AGEClass.DataException($"{sender.ParentForm.Text}{vbCr}Não foi possível trocar Receber nº {dgr.Cells("ReceberNr").FormattedValue}")

                    Next

                End Using

                Trans.Commit()
                Ret.Msg = $"{sender.ParentForm.Text}{vbCr}Troca(s) efetuada(s) com sucesso"

            Catch X As AGEClass.DataException
                Trans.Rollback()
                Ret.Rows = 0
                Ret.Msg = X.Message

            Catch X As Exception
                Trans.Rollback()
                Ret.Rows = 0
                Ret.Msg = $"{sender.ParentForm.Text}{vbCr}Não foi possível efetuar troca(s)"
                Ret.Log = X.Message

            End Try

        End Using

        ' Compromisso is saved before getPesquisa reloads the data and is restored afterwards.
        ' RowVisaoFind then looks for the row that was current before the reload.
        If Ret.Rows > 0 Then
            Dim CurRow As (Valor As Decimal, Parcela As Decimal, Campo As String) = Compromisso
            getPesquisa(curVisao)
            Compromisso = CurRow
            RowVisaoFind()
        End If

        If Ret.Log <> "" Then DGCodes.AGESaveLog($"{Me.Name}-TrocarProjetos", Ret.Msg, Ret.Log)
        ' The message is shown on success and on failure alike.
        MessageBox.Show(Ret.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

        Return Ret.Rows > 0

    End Function

    ''' <summary>
    ''' Sets the user number and moves the form 32 pixels to the left, the same as InfoProjeto.
    ''' </summary>
    Private Function InfoCDC(F As Form) As Boolean

        F.Controls("UsuarioNr").Text = keyUserNr
        F.Left -= 32

        Return True

    End Function

    ''' <summary>
    ''' Follows the same steps as TrocarProjetos and differs only in its messages and log name.
    ''' </summary>
    Private Function TrocarCDCs(sender As Galdenix.Button) As Boolean

        Dim Ret As (Rows As Integer, Msg As String, Log As String) = (0, "", "")

        Dim sqlWhere As New List(Of SqlClient.SqlParameter)
        Dim sqlCommand As String = "Update Receber Set "

        Dim lstTXTBoxes = sender.Parent.Controls.OfType(Of TextBox)().Where(Function(T) OForm.XETag.Attribute(T, "insert") = ".pc." And T.Text <> "").ToList

        For Each T As TextBox In lstTXTBoxes
            sqlCommand &= $"{T.Name}=@{T.Name},"
            sqlWhere.Add(New SqlClient.SqlParameter($"@{T.Name}", CDec(T.Text)))
        Next

        sqlCommand = sqlCommand.TrimEnd(",") & " Where ReceberNr="

        Using Trans As SqlClient.SqlTransaction = SQLConnect.BeginTransaction

            Try

                Using cmd As New SqlClient.SqlCommand("", SQLConnect, Trans)

                    cmd.Parameters.AddRange(sqlWhere.ToArray)

                    For Each dgr As DataGridViewRow In FGrade.SelectedRows

                        cmd.CommandText = $"{sqlCommand}{dgr.Cells("ReceberNr").Value}"
                        Ret.Rows = cmd.ExecuteNonQuery

                        If Ret.Rows = 0 Then Throw New AGEClass.DataException($"Não foi possível trocar CDC(s) Receber nº {dgr.Cells("ReceberNr").FormattedValue}.")

                    Next

                End Using

                Trans.Commit()
                Ret.Msg = "CDC(s) trocado(s) com sucesso."

            Catch X As AGEClass.DataException
                Trans.Rollback()
                Ret.Rows = 0
                Ret.Msg = X.Message

            Catch X As Exception
                Trans.Rollback()
                Ret.Rows = 0
                Ret.Msg = "Não foi possível trocar CDC(s)."
                Ret.Log = X.Message
            End Try

        End Using

        If Ret.Rows > 0 Then
            Dim CurRow As (Valor As Decimal, Parcela As Decimal, Campo As String) = Compromisso
            getPesquisa(curVisao)
            Compromisso = CurRow
            RowVisaoFind()
        End If

        If Ret.Log <> "" Then DGCodes.AGESaveLog($"{Me.Name}-TrocarCDCs", Ret.Msg, Ret.Log)
        MessageBox.Show(Ret.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

        Return Ret.Rows > 0

    End Function

    ''' <summary>
    ''' Needs a current row and a current cell. The cell values are converted to Decimal on
    ''' assignment.
    ''' </summary>
    Private Sub SetCompromisso()

        With FGrade.CurrentRow
            Compromisso.Valor = .Cells("ReceberNr").Value
            Compromisso.Parcela = .Cells("Parcela").Value
            Compromisso.Campo = FGrade.CurrentCell.OwningColumn.Name
        End With

    End Sub

    ''' <summary>
    ''' Uses the DataRow's position in dtPesquisa as the grid row index, so it relies on the grid
    ''' rows being in the same order as the table rows.
    ''' </summary>
    Private Sub RowVisaoFind()

        If dtPesquisa.Rows.Count > 0 AndAlso dtPesquisa.Columns.Contains("ReceberNr") Then

            ' A Valor of zero means no row was recorded.
            If Compromisso.Valor > 0 Then

                ' DBNumber formats Parcela so that fractional installments such as 3.01 match in
                ' the filter.
                Dim dr As DataRow = dtPesquisa.Select($"ReceberNr={Compromisso.Valor} And Parcela={Aplicacao.DBNumber(Compromisso.Parcela)}").FirstOrDefault

                If dr IsNot Nothing Then

                    Dim RowIndex As Integer = dtPesquisa.Rows.IndexOf(dr)
                    ' By default the first displayed column is used; the saved column replaces it
                    ' if that column still exists.
                    Dim ColIndex As Integer = MeGrid.Grid.FirstDisplayedCellOf(FGrade).ColumnIndex

                    FGrade.Rows(RowIndex).Selected = True

                    If FGrade.Columns.Contains(Compromisso.Campo) Then ColIndex = FGrade.Columns(Compromisso.Campo).Index

                    FGrade.CurrentCell = FGrade(ColIndex, RowIndex)

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Enables each swap button only when the grid contains the column that the button changes.
    ''' </summary>
    Private Sub TFTrocas()

        Dim hasTransacao As Boolean = FGrade.Columns.Contains("CTTransacao")
        Dim hasProjeto As Boolean = FGrade.Columns.Contains("Projeto")
        Dim hasCDC As Boolean = FGrade.Columns.Contains("CDCNr")

        Controls("TrocaProjeto").Enabled = hasProjeto
        Controls("TrocaCDC").Enabled = hasCDC
        Controls("TrocaConta").Enabled = hasTransacao

    End Sub

    ''' <summary>
    ''' Disables the project and CDC buttons and leaves TrocaConta as it is.
    ''' </summary>
    Private Sub FalseTrocas()

        Controls("TrocaProjeto").Enabled = False
        Controls("TrocaCDC").Enabled = False

    End Sub

    ''' <summary>
    ''' Reloads the grid through cmdAReceber_Click and then limits the old index to the new row
    ''' count. For example, row 5 with 3 rows after the reload becomes index 2.
    ''' </summary>
    Private Sub ExitBaixa(dgr As DataGridViewRow)

        Dim curIndex As Integer = dgr.Index

        cmdAReceber_Click(cmdAReceber, New EventArgs)

        If FGrade.Rows.Count <= curIndex Then curIndex = FGrade.Rows.Count - 1

        clsCtrls.DGVActiveCell(FGrade, curIndex, "Parcelax")

    End Sub

    ''' <summary>
    ''' Difference installments use the fractions between N and N.99 of their base parcel. The query
    ''' takes the highest existing parcel in that range and adds 0.01, so if 3 and 3.01 exist the
    ''' new one is 3.02. It returns 0 whenever nothing is inserted.
    ''' </summary>
    Private Function LancarDiferenca(Trans As SqlClient.SqlTransaction, dgr As DataGridViewRow, DTLancar As String, Valor As Decimal, DTEmissao As Date) As Integer

        Dim RowsAffected As Integer = 0
        Dim parcDif As String = CInt(dgr.Cells("Parcela").FormattedValue) & ".99"
        Dim sqlT As String = "Select Parcela+0.01 Parcela From RCTitulos Where ReceberNr =" & Aplicacao.DBNumber(dgr.Cells("ReceberNr").FormattedValue) &
                                " And Parcela Between " & Aplicacao.DBNumber(dgr.Cells("Parcela").FormattedValue) &
                                " And " & parcDif & " Order By Parcela DESC OFFSET 0 ROWS FETCH NEXT 1 ROWS ONLY"
        Dim hasDif As Boolean
        ' hasDif is passed to DTReturn and is then checked as the sign that a row came back.
        Dim dt As DataTable = clsGetTable.DTReturn(sqlT, Trans, SQLConnect, False, False, hasDif)

        If Not hasDif Then Return RowsAffected

        ' After 3.99 the next value is 4.00, which has no fractional part, so no installment is
        ' inserted.
        hasDif = (dt.Rows(0).Item("Parcela") - Int(dt.Rows(0).Item("Parcela"))) > 0
        If Not hasDif Then Return RowsAffected

        ' The INSERT template is looked up in dtQuery by form name, "Receber" and "TituloNovo".
        Dim lnqT As DataRow = dtQuery.Rows.Find({Me.Name, "Receber", "TituloNovo"})
        If lnqT Is Nothing Then Return RowsAffected

        ' The :ReceberNr: and :Parcela: placeholders are replaced without regard to case.
        Dim sqlC As String = Regex.Replace(lnqT("Query").ToString, ":ReceberNr:", Aplicacao.DBNumber(dgr.Cells("ReceberNr").FormattedValue), RegexOptions.IgnoreCase)
        sqlC = Regex.Replace(sqlC, ":Parcela:", Aplicacao.DBNumber(dgr.Cells("Parcela").FormattedValue), RegexOptions.IgnoreCase)

        Dim dtC As DataTable = clsGetTable.DTReturn(sqlC, Trans, SQLConnect, True, True, hasDif)
        If Not hasDif Then Return RowsAffected

        Dim dRow As DataRow = dtC.Rows(0)

        ' The amount is always stored as positive.
        Valor = Math.Abs(Valor)

        dRow("Parcela") = dt.Rows(0).Item("Parcela")
        dRow("Valor") = Valor
        dRow("Emissao") = DTEmissao
        dRow("Vencimento") = DTLancar
        dRow("UserCad") = EPC.UserNr
        dRow("Cadastrado") = Now.ToShortDateString

        Dim hoje As Date = CDate(Now.ToShortDateString)

        ' For a past date, the fine is Valor×Multa/100 and the interest is Valor×JuroDia/100×days
        ' late. For example, 100 with Multa 2 and JuroDia 0.033 over 10 days gives vMulta 2.00 and
        ' vJuroDia 0.33.
        If CDate(DTLancar) < hoje Then
            dRow("vMulta") = Decimal.Round(Valor * dRow("Multa") / 100, 2, MidpointRounding.AwayFromZero)
            dRow("vJuroDia") = Decimal.Round(Valor * (dRow("JuroDia") / 100) * DateDiff("d", CDate(DTLancar), hoje), 2, MidpointRounding.AwayFromZero)
        End If
        ' A discount applies when the days until the due date are at least DiasLimite. For
        ' example, 100 due in 7 days with DiasLimite 5 and Descontopg 3 gives 3.00.
        If DateDiff("d", hoje, CDate(DTLancar)) >= dRow("DiasLimite") Then dRow("vDesconto") = Decimal.Round(Valor * dRow("Descontopg") / 100, 2, MidpointRounding.AwayFromZero)

        ' The filled template row becomes an INSERT into RCTitulos, which runs inside the caller's
        ' transaction.
        Dim sqlI As String = AUTIOSQL.TableToSqlInsert(dtC.Rows(0), "RCTitulos")

        Using sqlComm As New SqlClient.SqlCommand With {.CommandText = sqlI, .Connection = SQLConnect, .Transaction = Trans}
            RowsAffected = sqlComm.ExecuteNonQuery()
        End Using

        Return RowsAffected

    End Function

End Class
