' Holds the Cobranca form's actions on the titles selected in FGrade. Settling titles builds a
' one-row dtTeclado from the selected grid rows, opens CRBaixa modally, then reloads the grid
' through getPesquisa(curVisao). CalcNMultas works out the fine, daily interest and discount for
' each selected row from the due date and the receipt date on another form. Other handlers toggle
' the protest flag in RCTitulos, or validate with VDBoleto and then pass "imprimir", "email" or
' "cnab" to ACExecuteBoleto.
Imports LandeDor

Partial Public Class Cobranca
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Passed as the first-week argument to every DateDiff call here; with the "d" interval it does
    ''' not change the day count.
    ''' </summary>
    Private Const vbJanuary1 As FirstWeekOfYear = FirstWeekOfYear.Jan1 'VB6: primeira semana = a que contém 1º de janeiro

    Private Sub cmdBaixarS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdBaixarS.Click
        ' The first two branches are empty, so having no selection, or having neither key column
        ' in dtPesquisa, skips everything down to the clearing of vlReceber.
        If FGrade.SelectedRows.Count = 0 Then
        ElseIf Not {"ReceberNr", "Parcela"}.Any(Function(X) dtPesquisa.Columns.Contains(X)) Then
        Else
            ' Kept so that later steps can choose between the single-title path and the grouped
            ' path.
            Dim Titulos = FGrade.SelectedRows.Count
            Dim cInit = New AGETables.InitTables
            ' The columns returned for key "B" define the schema of dtTeclado through DTColsInit;
            ' the extra columns below are added on top of that schema.
            Dim dgvSelect = clsDGV.SelectCols(FGrade, "notify", {"B"})
            dtTeclado = Nothing
            dtTeclado = cInit.DTColsInit(dgvSelect, "")
            With dtTeclado.Columns
                .Add("Historico", GetType(String))
                .Add("Favorecido", GetType(String))
                .Add("vTaxa", GetType(Decimal))
                .Add("RecebidoEm", GetType(Date))
                .Add("Emissao", GetType(Date))
                .Add("CallBy", GetType(String))
                .Add("Titulos", GetType(Integer))
                .Add("ValorReajustado", GetType(Decimal))
                .Add("FormaPagtoDoc", GetType(String))
                .Add("Tarifa", GetType(Decimal))
            End With
            ' The row stays detached while it is filled; only a copy of its values is added at the
            ' end.
            Dim rowT = dtTeclado.NewRow
            rowT("vTaxa") = 0.0
            rowT("RecebidoEm") = Now.ToShortDateString
            rowT("CallBy") = Name
            rowT("ValorReajustado") = 0.0
            rowT("Tarifa") = 0.0
            ' Columns returned for key "BV" are added up over every selected row, so they carry
            ' totals.
            dgvSelect = clsDGV.SelectCols(FGrade, "notify", {"BV"})
            For Each rwx As DataGridViewRow In FGrade.SelectedRows
                For Each dc As DataGridViewColumn In dgvSelect
                    rowT(dc.Name) += rwx.Cells(dc.Name).Value
                Next
            Next
            Dim Iv As Integer
            dgvSelect = clsDGV.SelectCols(FGrade, "notify", {"DB"})
            ' With one title the current row is the source; otherwise it is SelectedRows(0).
            ' Columns returned for key "DB" are copied from that single row.
            Iv = IIf(Titulos = 1, FGrade.CurrentRow.Index, FGrade.SelectedRows(0).Index)
            For Each dc As DataGridViewColumn In dgvSelect
                rowT(dc.Name) = FGrade.Rows(Iv).Cells(dc.Name).Value
            Next
            ' Favorecido is read from PVenda.NomeCurto, looked up by the source row's PVendaNr.
            Dim Favo = "Select NomeCurto From PVenda Where PVendaNr=" & DBNumber(FGrade.Rows(Iv).Cells("PVendaNr").FormattedValue)
            If Titulos = 1 Then
                rowT("Historico") = FGrade.Rows(Iv).Cells("Titulox").FormattedValue & " - " & FGrade.Rows(Iv).Cells("referencia").FormattedValue
                rowT("Favorecido") = EXECSQL(Favo, Nothing, "")
                rowT("FormaPagtoDoc") = FGrade.Rows(Iv).Cells("NossoNum").FormattedValue
            Else
                ' Builds the grouped history from the HGrade caption minus its first " - "
                ' segment. For example, "A - B - C" splits into {A, B, C}, cV becomes "B - C - ",
                ' and the trim leaves "B - C".
                Dim vC = Controls("HGrade").Text.Split(New String() {" - "}, StringSplitOptions.None)
                Dim cV = ""
                For i As Integer = 1 To vC.Count - 1
                    cV += vC(i) & " - "
                Next
                rowT("Historico") = cV.TrimEnd(" "c, "-"c, " "c)
                rowT("Favorecido") = EXECSQL(Favo, Nothing, "")
                ' Parcela 0 marks the settlement as covering several titles.
                rowT("Parcela") = 0
            End If
            rowT("Titulos") = Titulos
            ' Emissao takes the earliest non-blank issue date among the selected rows.
            Dim qE = From rw As DataGridViewRow In FGrade.SelectedRows
                     Where Not rw.Cells("Emissao").FormattedValue = ""
                     Select rw.Cells("Emissao").Value
            Dim dtE As String = CStr(qE.Min)
            rowT("Emissao") = CDate(dtE).ToShortDateString

            dtTeclado.Rows.Add(rowT.ItemArray)
            ' CRBaixa reads dtTeclado while it is open; it is disposed afterwards, and the grid is
            ' then reloaded.
            CRBaixa.ShowDialog(Me)
            CRBaixa.Dispose()

            getPesquisa(curVisao)
            If FGrade.DataSource IsNot Nothing Then
                FGrade.Focus()
            Else
                cmdAReceber.Focus()
            End If
        End If

        ' Runs on every path, including the skipped ones.
        vlReceber.Text = ""

    End Sub

    ''' <summary>
    ''' Writes the per-row results into grid cells and the totals into controls on F. The return
    ''' value is always True.
    ''' </summary>
    Private Function CalcNMultas(ByVal F As Form) As Boolean
        Dim C As Boolean = True
        Dim sValor As Double = 0
        Dim Multas As Double = 0
        Dim nJurosD As Double = 0
        Dim TotDesconto As Double = 0
        Dim PrazoJurosMulta As Integer = 0

        Dim RecebidoEm As Date = F.Controls("RecebidoEm").Text
        ' Text that does not parse leaves a grace period of 0 days.
        Decimal.TryParse(F.Controls("PrazoJurosMulta").Text, PrazoJurosMulta)

        For Each dRow As DataGridViewRow In FGrade.SelectedRows
            Dim Vencimento As Date = dRow.Cells("Vencimento").FormattedValue
            Dim vPrincipal As Double = dRow.Cells("Valor").Value
            Dim outros As Double = dRow.Cells("OutrosAcrescimos").Value
            Dim Desconto As Double = dRow.Cells("Abatimento").Value
            Dim CalcMulta As Double = dRow.Cells("Multa").Value
            Dim JuroDia As Double = dRow.Cells("Jurodia").Value
            Dim vDesconto As Double = dRow.Cells("DescontoPG").Value

            ' The base for fine, interest and discount is principal plus other additions minus
            ' abatement.
            Dim vlCalc = vPrincipal + outros - Desconto
            Dim vnMulta As Double = 0
            Dim vnjurosD As Double = 0
            Dim TDesconto As Double = 0

            ' Charges apply only if payment comes after the due date plus the grace days. For
            ' example, due on the 10th with 2 grace days and received on the 15th gives 3 days; on
            ' a base of 1000 with Multa 2 and JuroDia 0.1, that is a fine of 20 and interest of 3.
            If DateDiff("d", DateAdd("d", PrazoJurosMulta, Vencimento), RecebidoEm, vbSunday, vbJanuary1) > 0 Then
                vnMulta = Math.Round(vlCalc * CalcMulta / 100, SDec.Total)
                vnjurosD = Math.Round(vlCalc * (JuroDia / 100) * DateDiff("d", DateAdd("d", PrazoJurosMulta, Vencimento), RecebidoEm, vbSunday, vbJanuary1), SDec.Total)
            End If

            ' The discount applies when the number of days from receipt to the due date reaches
            ' DiasLimite. A blank DiasLimite evaluates to 0, so any payment on or before the due
            ' date qualifies.
            If DateDiff("d", RecebidoEm, Vencimento, vbSunday, vbJanuary1) >= Val(dRow.Cells("DiasLimite").FormattedValue) Then
                TDesconto = Math.Round(vlCalc * vDesconto / 100, SDec.Total)
            End If

            ' vlReceber includes the fine and the discount, but the daily interest is only stored
            ' in vJuroDia.
            dRow.Cells("vlReceber").Value = vlCalc + vnMulta - TDesconto
            dRow.Cells("vJuroDia").Value = vnjurosD
            dRow.Cells("vMulta").Value = vnMulta
            dRow.Cells("vDesconto").Value = TDesconto

            ' The ValorReajustado total is the sum of the bases alone, without fines, interest or
            ' discounts.
            sValor += vlCalc
            TotDesconto += TDesconto
            Multas += vnMulta
            nJurosD += vnjurosD
        Next

        F.Controls("ValorReajustado").Text = FormatNumber(sValor, SDec.Total)

        F.Controls("vDesconto").Text = FormatNumber(TotDesconto, SDec.Total)
        F.Controls("vMulta").Text = FormatNumber(Multas, SDec.Total)
        F.Controls("vJuroDia").Text = FormatNumber(nJurosD, SDec.Total)

        Return C
    End Function

    Private Sub cmdProtestar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdProtestar.Click
        Dim dRow As DataGridViewRow = FGrade.CurrentRow
        If clsDGV.ExistColumn(FGrade.Columns, {"EProtesto", "ReceberNr"}) Then
            Dim Sql = "UPDate RCTitulos Set EProtesto = "
            ' The new value is the inverse of the current flag.
            Dim noP As String = IIf(dRow.Cells("EProtesto").Value, "0", "1")
            ' Only rows with a null OPBancariaNr are updated, so a title already tied to one
            ' affects no rows and shows the message.
            Sql += noP & " Where OPBancariaNr Is Null And ReceberNr=" & DBNumber(dRow.Cells("ReceberNr").EditedFormattedValue) &
                        " And Parcela=" & DBNumber(dRow.Cells("Parcela").EditedFormattedValue)
            If moInsertSql(Sql, Nothing, Nothing) > 0 Then
                ' The grid cell changes only after the database update affects at least one row.
                dRow.Cells("EProtesto").Value = IIf(noP = "1", True, False)
            Else
                MsgBox("Não foi possível Protestar Título.", MsgBoxStyle.Information, "Cobrança")
            End If
        End If
        FGrade.Focus()
        dRow = Nothing
    End Sub

    Private Sub prnBoleto_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles prnBoleto.Click
        If Not VDBoleto() Then
            Controls("BancoNrb").Focus()

        ElseIf FGrade.CurrentRow.Cells("ReceberNr").FormattedValue <> "" Then
            If MsgBox("Confirma impressão do(s) boleto(s)?", vbQuestion + vbDefaultButton2 + vbYesNo, "Boletos") = vbYes Then
                ACExecuteBoleto("imprimir")
            End If
        End If
    End Sub

    Private Sub prnEmail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles prnEmail.Click
        ' A zero result from VDEMail ends the handler with no message, apart from refocusing the
        ' grid.
        If VDEMail() = 0 Then

        ElseIf Not VDBoleto() Then
            Controls("BancoNrb").Focus()

        ElseIf MsgBox("Confirma o envio do(s) boleto(s) por e-mail?", vbQuestion + vbDefaultButton2 + vbYesNo, "Boletos - e-mail") = vbYes Then
            Call ACExecuteBoleto("email")
        End If
        FGrade.Focus()
    End Sub

    Private Sub prnCnab_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles prnCnab.Click

        If Not VDBoleto() Then
            Controls("BancoNrb").Focus()
        ElseIf MsgBox("Confirma geração do CNAB?", vbQuestion + vbDefaultButton2 + vbYesNo, "Boletos - CNAB") = vbYes Then
            ' The grid is refocused only after a confirmed CNAB run.
            ACExecuteBoleto("cnab")
            FGrade.Focus()
        End If
    End Sub


End Class
