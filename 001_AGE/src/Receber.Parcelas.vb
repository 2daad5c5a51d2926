Imports ETL
Imports System.Data.SqlClient
Imports AGEClass

Partial Public Class Receber
    Inherits Form

    ''' <summary>
    ''' Settles the title in the current FGrade row inside one transaction. It reserves a bank
    ''' operation number and stamps it on the RCTitulos row, unless the account's reconciliation
    ''' period is closed. It then inserts the Bancomv movement and adds the value to BancoConta. A
    ''' negative Tarifa adds a second movement and a balance change. Any DataException rolls
    ''' everything back. The result is True only when the last Ret.Item1 count is above zero.
    ''' </summary>
    Private Function BaixarTitulos(F As Form) As Boolean
        Cursor.Current = Cursors.WaitCursor
        ' Only a negative Tarifa triggers the tariff block further down; zero or positive values
        ' are ignored.
        Dim Tarifa As Decimal = OForm.XETag.Text(F.Controls("Tarifa"))
        Dim Compensada As Boolean = DirectCast(F.Controls("Compensada"), CheckBox).Checked
        ' Controls marked with the "RCT." prefix build the SET list. It is wrapped in a
        ' one-element array so OPBancariaNr can be appended to element 0 once it is known.
        Dim ctrlUpdate = clsForm.SelectCtrls(F.Controls, "insert", {"RCT."})
        Dim CampUpdate = {clsForm.ControlsUpdate(ctrlUpdate, 1)}
        ' ControlsInsert returns column names in element 0 and value literals in element 1. Later
        ' appends must add the same number of entries to each.
        Dim ctrlInsert = clsForm.SelectCtrls(F.Controls, "insert", {"BMV."})
        Dim CampInsert As String() = clsForm.ControlsInsert(ctrlInsert, 1)
        Dim CtrlO = ctrlInsert.Where(Function(X) X.Name.ToLower = "vencimento").SingleOrDefault

        ' Key columns marked "RTK" build the WHERE clause that targets only the current grid row's
        ' title.
        Dim colsPK = clsDGV.SelectCols(FGrade, "insert", {"RTK"})
        ' These parameters are used by the first batch only, to compare RecebidoEm with the
        ' account's reconciliation days.
        Dim SQLParamConc As New List(Of SqlParameter) From {
                        New SqlParameter("@BancoContaNr", CDec(F.Controls("BancoContaNr").Text)),
                        New SqlParameter("@Dia", CDate(F.Controls("RecebidoEm").Text))
                        }
        ' Item1 carries row counts or the operation number, Item2 the user message and Item3
        ' (AppMsg) the technical detail that gets logged.
        Dim Ret = (nRow:=0, DBMsg:="", AppMsg:="")
        Using trans = SQLConnect.BeginTransaction
            Try
                ' ContarOperacao runs inside the same transaction, so the reserved number is
                ' released by a rollback. Zero signals failure, with its reason in Item2.
                Ret = ContarOperacao(trans, "OPBancariaNr")
                If Ret.Item1 = 0 Then Throw New AGEClass.DataException(Ret.Item2)
                Dim OPBancariaNr As String = CStr(Ret.Item1)
                CampUpdate(0) &= ",OPBancariaNr=" & OPBancariaNr
                ' IsNull(OPBancariaNr,0)=0 matches only titles not yet settled. Settling the same
                ' row twice updates zero rows and fails at the count check.
                Dim sqlWhere As String = $" Where {clsDGV.CellsSqlWhere(FGrade.CurrentRow, colsPK)} And IsNull(OPBancariaNr,0)=0"
                ' If any BancoConciliacao day for the account is on or after RecebidoEm, the batch
                ' returns a text message instead of updating. Example: reconciled through 10/05
                ' with RecebidoEm 08/05 gives "Período fechado!…"; with no such day it returns
                ' @@ROWCOUNT.
                Dim sql As String = $"Declare @xDia as Date;
select Top 1 @xDia=Dia from BancoConciliacao where BancoContaNr=@BancoContaNr and Dia>=@Dia order by Dia Desc
if Not @xDia is Null begin
        select Concat('Período fechado! Não são permitidos novos lançamentos com data inferior ou igual a ', Format(@xDia,'dd/MM/yyyy')) ret
    end
else Begin
        UPDate RCTitulos Set {CampUpdate(0)}{sqlWhere}
        Select @@ROWCOUNT ret
    end"
                Using cmd As New SqlCommand With {
                    .CommandText = sql,
                    .Connection = SQLConnect,
                    .Transaction = trans
                }
                    With cmd
                        .Parameters.AddRange(SQLParamConc.ToArray)
                        ' ExecuteScalar yields the single "ret" value, which is either the row
                        ' count or the closed-period text.
                        Dim ERet = .ExecuteScalar
                        If ERet Is Nothing Then Throw New AGEClass.DataException("Não foi possível baixar Título.")
                        ' A numeric result is the update count. A non-numeric one is the
                        ' closed-period message, thrown so that it is shown to the user and the
                        ' transaction rolls back.
                        If OForm.Funcs.IsNumeric(ERet) Then
                            If CDec(ERet) = 0 Then Throw New AGEClass.DataException("Não foi possível baixar Título.")
                            Ret.Item1 = CDec(ERet)
                        Else
                            Throw New AGEClass.DataException(ERet.ToString)
                        End If
                        ' OPOrigem is 0, and Lancamento is RecebidoEm written as a yyyyMMdd
                        ' literal.
                        CampInsert(0) &= ",OPOrigem,OPBancariaNr,Lancamento,Compensacao,OPCompensacao"
                        CampInsert(1) &= ",0," & OPBancariaNr & ",'" & CDate(F.Controls("RecebidoEm").Text).ToString("yyyyMMdd") & "'"
                        ' A compensated receipt uses RecebidoEm as Compensacao and its own
                        ' operation number as OPCompensacao. Otherwise these are Null and 0.
                        If Compensada Then
                            CampInsert(1) &= ",'" & CDate(F.Controls("RecebidoEm").Text).ToString("yyyyMMdd") & "'," & OPBancariaNr
                        Else
                            CampInsert(1) &= ",Null,0"
                        End If
                        sql = "Insert Into Bancomv (" & CampInsert(0) & ") Values(" & CampInsert(1) & ")"
                        .CommandText = sql
                        Ret.Item1 = .ExecuteNonQuery
                        If Ret.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível lançar Movimento Bancário.")

                        ' Controls marked "BCK" identify the BancoConta row; the same WHERE is
                        ' reused for the tariff balance update.
                        Dim CtrlWhere = clsForm.SelectCtrls(F.Controls, "insert", {"BCK"})
                        Dim sqlBCWhere = " Where " & clsForm.ControlsWhere(CtrlWhere, 0)

                        Dim ctrlValor = ctrlInsert.Where(Function(X) X.Name.ToLower = "valor").SingleOrDefault
                        ' A compensated receipt increases Saldo; otherwise the value goes to
                        ' Vinculado. Example: Valor 150,00 uncompensated makes Vinculado 150,00
                        ' higher.
                        sql = $"UPDate BancoConta Set {If(Compensada, "Saldo=IsNull(Saldo,0)+", "Vinculado=IsNull(Vinculado,0)+")}{Aplicacao.DBNumber(ctrlValor.Text)}{sqlBCWhere}"
                        .CommandText = sql
                        Ret.Item1 = .ExecuteNonQuery
                        If Ret.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Saldo da Conta.")
                        ' The tariff gets its own operation number and is always recorded as
                        ' compensated on RecebidoEm. Favorecido is overwritten with the bank name
                        ' before the "TRF." controls are read.
                        If Tarifa < 0 Then
                            Ret = ContarOperacao(trans, "OPBancariaNr")
                            If Ret.Item1 = 0 Then Throw New AGEClass.DataException(Ret.Item2 & Chr(13) & "Lançamento Tarifa.")
                            Dim xOPBancariaNr As String = CStr(Ret.Item1)
                            F.Controls("Favorecido").Text = F.Controls("Banco").Text
                            ctrlInsert = clsForm.SelectCtrls(F.Controls, "insert", {"TRF."})
                            CampInsert = clsForm.ControlsInsert(ctrlInsert, 1)
                            CampInsert(0) &= ",OPOrigem,OPBancariaNr,Lancamento,Compensacao,OPCompensacao,PVendaNr"
                            CampInsert(1) &= ",0," & xOPBancariaNr & ",'" & CDate(F.Controls("RecebidoEm").Text).ToString("yyyyMMdd") & "'"
                            CampInsert(1) &= ",'" & CDate(F.Controls("RecebidoEm").Text).ToString("yyyyMMdd") & "'," & xOPBancariaNr
                            CampInsert(1) &= "," & Aplicacao.DBNumber(F.Controls("pvendanr").Text)
                            sql = "Insert Into Bancomv (" & CampInsert(0) & ") Values(" & CampInsert(1) & ")"
                            .CommandText = sql
                            Ret.Item1 = .ExecuteNonQuery
                            If Ret.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível lançar Movimento Tarifa.")

                            ' Tarifa is negative here, so adding it lowers Saldo. Example: -3,50
                            ' reduces Saldo by 3,50, even when the main value went to Vinculado.
                            sql = "UPDate BancoConta Set Saldo=IsNull(Saldo,0) + " & Aplicacao.DBNumber(Tarifa) & sqlBCWhere
                            .CommandText = sql
                            Ret.Item1 = .ExecuteNonQuery
                            If Ret.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível efetuar atualizar Saldo da Conta." & Chr(13) & "Lançamento Tarifa")
                        End If
                    End With
                End Using
                ' The commit happens before ExitBaixa. A failure while refreshing the row is only
                ' recorded in Item3 for the log and does not undo the settlement.
                trans.Commit()
                Try
                    ExitBaixa(FGrade.CurrentRow)
                Catch ex As Exception
                    Ret.Item3 = ex.Message
                End Try
            Catch ex As AGEClass.DataException
                ' DataException messages are meant for the user; Item3 stays empty, so nothing is
                ' logged.
                trans.Rollback()
                Ret.Item1 = 0
                Ret.Item2 = ex.Message
            Catch ex As Exception
                ' The rollback runs only while the transaction is still tied to a connection;
                ' after a commit or server-side abort, Connection is Nothing.
                If trans.Connection IsNot Nothing Then trans.Rollback()
                Ret.Item1 = 0
                Ret.Item2 = "Não foi possível atualizar Título."
                Ret.Item3 = ex.Message
            End Try
        End Using
        Cursor.Current = Cursors.Default
        ' Logging also happens after a successful commit when only ExitBaixa failed.
        If Ret.AppMsg <> "" Then DGCodes.AGESaveLog($"{Name}-BaixarTitulos", Ret.Item2, Ret.AppMsg)
        If Ret.Item2 <> "" Then MessageBox.Show(Ret.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return Ret.Item1 > 0
    End Function
    ''' <summary>
    ''' Filters the grid query to this row's Parcela through the xWhere control and reloads the row.
    ''' It then clears the filter so later loads are not restricted, and puts focus back on the
    ''' Parcela cell.
    ''' </summary>
    Private Sub ExitBaixa(dgr As DataGridViewRow)
        cmdTrocaPlano.Enabled = False
        Controls("xWhere").Text = " And Parcela=" & Aplicacao.DBNumber(dgr.Cells("Parcela").FormattedValue)
        GetParcela(dgr.Index)
        Controls("xWhere").Text = ""
        clsCtrls.DGVActiveCell(FGrade, dgr.Index, "Parcela")
        FGrade.Focus()
    End Sub 'ExitBaixa
    Private Sub GetParcela(nRow As Integer)
        ' cmdComercial.Tag holds XML whose get and getcodigo attributes name the stored form
        ' query.
        Dim xElem As XElement = XElement.Parse(cmdComercial.Tag)
        Dim query As String()

        query = clsGetTable.GetFormQuery(Name, xElem.@get, xElem.@getcodigo)
        ' Substitutes values from this form's controls into the query text before it runs.
        Dim xSql As String = clsValue.ReplaceCtrlString(Controls, query(0), query(1), 1, ":")
        Dim dt As DataTable
        Dim rOk As Boolean
        dt = clsGetTable.DTReturn(xSql, Nothing, SQLConnect, False, False, rOk)
        ' Only the first returned row is copied into the grid row, which is then recalculated
        ' along with the column totals.
        If rOk Then
            dtrowTodgrow(dt.Rows(0), FGrade.Rows(nRow))
            RecalLinha(FGrade.Rows(nRow))
            SumRowsCols()
        End If

    End Sub 'GetParcela
    ''' <summary>
    ''' Rejects a Vencimento earlier than Emissao. EditedFormattedValue reads the value still being
    ''' typed, before it is committed.
    ''' </summary>
    Private Function PosVencimento(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim RetCalc As Boolean = True
        With FGrade
            RetCalc = (CDate(.CurrentRow.Cells("Emissao").FormattedValue) <= CDate(.CurrentRow.Cells("Vencimento").EditedFormattedValue))
        End With
        Return RetCalc
    End Function 'PosVencimento
    ''' <summary>
    ''' Picks the next focus column for the active view (Valor in the commercial view, FormaPagto
    ''' otherwise). The modified element is stored on the column header Tag.
    ''' </summary>
    Private Function PreVencimento(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim RetCalc As Boolean = True
        Select Case brVisoes.Tag.ToString
            Case cmdComercial.Name
                Elem.@focusfound = "Valor" 'valor
            Case Else
                Elem.@focusfound = "FormaPagto"
        End Select
        FGrade.Columns(CurCell.ColumnIndex).HeaderCell.Tag = Elem.ToString
        Return RetCalc
    End Function
    ''' <summary>
    ''' Same Emissao check as PosVencimento, applied to the cell being edited.
    ''' </summary>
    Private Function PosDTRecorrencia(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim RetCalc As Boolean = True
        With FGrade
            RetCalc = (CDate(.CurrentRow.Cells("Emissao").FormattedValue) <= CDate(CurCell.EditedFormattedValue))
        End With
        Return RetCalc
    End Function
    ''' <summary>
    ''' Sends focus to Complemento in the commercial view and to BancoNr in the others, through the
    ''' header Tag.
    ''' </summary>
    Private Function PreAbatimento(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim RetCalc As Boolean = True
        Select Case brVisoes.Tag.ToString
            Case cmdComercial.Name
                Elem.@focusfound = "Complemento"
            Case Else
                Elem.@focusfound = "BancoNr"
        End Select
        FGrade.Columns(CurCell.ColumnIndex).HeaderCell.Tag = Elem.ToString
        Return RetCalc
    End Function
    ''' <summary>
    ''' A descontopg above 100 percent returns False and skips the recalculation; for example 120 is
    ''' refused. Other values recalculate the row and the totals.
    ''' </summary>
    Private Function CalcDesconto(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim RetCalc As Boolean = True
        Dim Row As Integer = CurCell.RowIndex
        With FGrade.Rows(Row)
            Select Case True
                Case CurCell.OwningColumn.Name = "descontopg" And CDec(CurCell.EditedFormattedValue) > 100
                    RetCalc = Not RetCalc
                Case Else
                    SumRow(CurCell, Elem)
            End Select
        End With
        Return RetCalc
    End Function
    Private Function CalcJuros(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim RetCalc As Boolean = True
        Dim Row As Integer = CurCell.RowIndex
        With FGrade.Rows(Row)
            SumRow(CurCell, Elem)
        End With
        Return RetCalc
    End Function
    Private Function CalcMulta(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim RetCalc As Boolean = True
        Dim Row As Integer = CurCell.RowIndex
        With FGrade.Rows(Row)
            SumRow(CurCell, Elem)
        End With
        Return RetCalc
    End Function
    ''' <summary>
    ''' Fills the cell with BancoNr from the current fgBrowse row and blanks the dependent account
    ''' fields, so a stale account cannot stay paired with a new bank.
    ''' </summary>
    Private Function ClearConta(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim RetCalc As Boolean = True
        Dim Row As Integer = CurCell.RowIndex
        CurCell.Value = fgBrowse.CurrentRow.Cells("BancoNr").Value
        With FGrade.Rows(Row)
            .Cells("ContaBancaria").Value = ""
            .Cells("Tipo").Value = ""
            .Cells("BancoContaNr").Value = ""
        End With
        Return RetCalc
    End Function
    Private Function GetCol(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        GetCol = clsDGV.DGVGetCol(CurCell, Elem)
    End Function 'GetCol
    ''' <summary>
    ''' Commercial and recebimento views move to OutrosAcrescimos, cobranca to Multa. Any other view
    ''' leaves focusfound unchanged but still rewrites the header Tag.
    ''' </summary>
    Private Function PreValor(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim RetCalc As Boolean = True
        Select Case True
            Case brVisoes.Tag.ToString = cmdComercial.Name _
                OrElse brVisoes.Tag.ToString = cmdRecebimento.Name
                Elem.@focusfound = "OutrosAcrescimos" 'valor
            Case brVisoes.Tag.ToString = cmdCobranca.Name
                Elem.@focusfound = "Multa"
            Case Else

        End Select
        FGrade.Columns(CurCell.ColumnIndex).HeaderCell.Tag = Elem.ToString
        Return RetCalc
    End Function
    ''' <summary>
    ''' Turns a typed ValorReajustado into OutrosAcrescimos or Abatimento and zeroes the other, so
    ''' RecalLinha rebuilds the same value. Example: Valor 100,00 with Reajustado 92,50 gives
    ''' Abatimento 7,50 and OutrosAcrescimos 0,00.
    ''' </summary>
    Private Function calcReajustado(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim RetCalc As Boolean = True
        Dim Row As Integer = CurCell.RowIndex
        With FGrade.Rows(Row)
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
        End With
        RecalLinha(FGrade.Rows(Row))

        SumRowsCols()
        Return RetCalc
    End Function
    Private Function SumRow(CurCell As DataGridViewCell, Elem As XElement) As Boolean
        Dim RetCalc As Boolean = True
        Dim Row As Integer = CurCell.RowIndex
        RecalLinha(FGrade.Rows(Row))
        SumRowsCols()
        Return RetCalc
    End Function
    ''' <summary>
    ''' EndEdit commits any pending edit first, so the arithmetic reads the typed values. Rows whose
    ''' AcordoNr is "-1" only get ValorReajustado zeroed.
    ''' </summary>
    Private Function RecalLinha(dgr As DataGridViewRow) As Boolean
        Dim RetCalc As Boolean = True
        Dim jMultaRT As Decimal = 0
        Dim jJuroRT As Decimal = 0
        Dim jSelected As Boolean
        FGrade.EndEdit()
        With dgr
            Select Case True 'descontopg Desconto até Vencimento
                Case Not .Cells("AcordoNr").FormattedValue = "-1"
                    If CDec(.Cells("PerdaFin").Value) = 0 Then
                        .Cells("PerdaFin").Value = "0,00"
                    End If
                    ' Cell values are combined with late-bound arithmetic, so each of these cells
                    ' must hold a numeric value.
                    .Cells("ValorReajustado").Value = .Cells("Valor").Value +
                                                      .Cells("OutrosAcrescimos").Value -
                                                      .Cells("Abatimento").Value
                    .Cells("VLReceber").Value = .Cells("ValorReajustado").Value
                    Dim DtHoje As Date = Now.ToShortDateString
                    Select Case True
                        ' Late charges and the discount are recomputed only while Recebidoem is
                        ' empty. Received rows keep their stored vMulta, vJuroDia and vDesconto.
                        Case .Cells("Recebidoem").FormattedValue = ""
                            Select Case True
                                ' The charges apply only once PrazoJurosMulta days have passed,
                                ' and interest counts days from the end of that grace period.
                                ' Example: VLReceber 200, Multa 2, JuroDia 0,1, Vencimento 01/03,
                                ' grace 5, today 16/03 gives vMulta 4,00 and 10 days of interest =
                                ' 2,00.
                                Case DateDiff("d", .Cells("Vencimento").Value, DtHoje) > .Cells("PrazoJurosMulta").Value
                                    .Cells("vMulta").Value = Math.Round(.Cells("VLReceber").Value * .Cells("Multa").Value / 100, 2, MidpointRounding.AwayFromZero)
                                    .Cells("vJuroDia").Value = Math.Round(.Cells("VLReceber").Value * .Cells("JuroDia").Value / 100 * DateDiff("d", DateAdd("d", CDbl(.Cells("PrazoJurosMulta").Value), .Cells("Vencimento").Value), DtHoje), 2, MidpointRounding.AwayFromZero)
                                Case Else
                                    .Cells("vMulta").Value = "0,00"
                                    .Cells("vJuroDia").Value = "0,00"
                            End Select
                            Select Case True
                                ' The discount applies while at least DiasLimite days remain until
                                ' Vencimento. Example: due 20/03, today 10/03, DiasLimite 5 gives
                                ' 10 >= 5, so Descontopg 5 on 200 yields 10,00.
                                Case DateDiff("d", DtHoje, .Cells("Vencimento").Value) >= .Cells("DiasLimite").Value
                                    .Cells("vDesconto").Value = Math.Round(.Cells("VLReceber").Value * (.Cells("Descontopg").Value / 100), 2, MidpointRounding.AwayFromZero)
                                Case Else
                                    .Cells("vDesconto").Value = "0,00"
                            End Select
                    End Select
                    .Cells("VlReceber").Value = Math.Round(.Cells("ValorReajustado").Value +
                                                 .Cells("vMulta").Value +
                                                 .Cells("vJuroDia").Value -
                                                 .Cells("vDesconto").Value, 2, MidpointRounding.AwayFromZero)
                    ' Without a partial flag, Saldo = VLReceber − ValorRecebido + PerdaFin; with
                    ' one, Saldo is 0,00.
                    If Val(.Cells("parcial").Value) = 0 Then
                        .Cells("Saldo").Value = Math.Round((.Cells("VLReceber").Value - .Cells("ValorRecebido").Value) + .Cells("PerdaFin").Value, 2, MidpointRounding.AwayFromZero)
                    Else
                        .Cells("Saldo").Value = "0,00"
                    End If
                Case Else
                    .Cells("ValorReajustado").Value = "0,00"
            End Select
        End With
        Return RetCalc
    End Function
End Class
