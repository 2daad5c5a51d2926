Namespace Financeira
    ''' <summary>
    ''' Instalments of a document after its payment plan (PlanoPagto): Ocorrencias instalments,
    ''' Qtde times Unidade apart, the first on DTPrimeira (or ParcelaP times UnidadePP after the
    ''' document date). Unidade is read by its first letter: S/W week, M month, A/Y year, else day.
    ''' </summary>
    Public Class Parcelas
        ''' <summary>
        ''' Adds to dt one row per instalment, carrying the document's values of the columns dt shares
        ''' with it (account, rates, title kind…), then its own Parcela, Vencimento, Valor, Emissao,
        ''' VLReceber, Saldo and ValorReajustado where dt has them; when VLEntrada is above 0, a Parcela 0 due on
        ''' the document date. The total is VLReceber, or else vFinanceiro/ComprovanteVL with the
        ''' plan's compound Juros over the part after the entry. Rateio holds the percentages of the
        ''' first instalments ("30,30" of 3 gives 30%, 30%, 40%); the others share the rest and the
        ''' last takes the rounding.
        ''' </summary>
        Public Sub BoomParcelas(dt As DataTable, drDoc As DataRow, drPlano As DataRow)
            Dim nParc As Integer = Math.Max(1, CInt(Campo("Ocorrencias", drPlano, drDoc)))
            Dim vEntrada As Decimal = CDec(Campo("VLEntrada", drDoc, drPlano))
            Dim vTotal As Decimal = CDec(Campo("VLReceber", drDoc, drPlano))
            If vTotal = 0 Then
                Dim vDoc As Decimal = CDec(If(Campo("vFinanceiro", drDoc), Campo("ComprovanteVL", drDoc, drPlano)))
                vTotal = vEntrada + Decimal.Round(CDec((vDoc - vEntrada) * (1 + CDec(Campo("Juros", drPlano, drDoc)) / 100) ^ nParc), 2, MidpointRounding.AwayFromZero) - CDec(Campo("TributoRetido", drDoc, drPlano))
            End If
            Dim dEmissao As Date = CDate(If(Campo("ComprovanteDT", drDoc, drPlano), Today))
            Dim oPrimeira = Campo("DTPrimeira", drDoc, drPlano)
            Dim dPrimeira As Date = If(IsDate(oPrimeira), CDate(oPrimeira), DiaPrimeira(dEmissao, CStr(Campo("UnidadePP", drPlano, drDoc)), CInt(Campo("ParcelaP", drPlano, drDoc))))
            Dim nFDS As Integer = CInt(Val(CStr(Campo("FDS", drPlano, drDoc))))
            Dim nIntervalo As Integer = CInt(Campo("Qtde", drPlano, drDoc))
            Dim sUnidade As String = CStr(Campo("Unidade", drPlano, drDoc))
            Dim aRateio() As String = CStr(If(Campo("Rateio", drPlano, drDoc), "")).Split({","c}, StringSplitOptions.RemoveEmptyEntries)

            If vEntrada > 0 Then NovaParcela(dt, drDoc, 0, dEmissao, vEntrada, dEmissao)
            Dim vFinanciado As Decimal = vTotal - vEntrada
            Dim vLancado As Decimal = 0
            Dim nRateado As Decimal = 0
            For Each p In aRateio
                nRateado += CDec(Val(p))
            Next
            For i As Integer = 1 To nParc
                Dim vParcela As Decimal
                If i = nParc Then
                    vParcela = vFinanciado - vLancado
                ElseIf i <= aRateio.Length Then
                    vParcela = Decimal.Round(vFinanciado * CDec(Val(aRateio(i - 1))) / 100, 2, MidpointRounding.AwayFromZero)
                Else
                    vParcela = Decimal.Round(vFinanciado * (100 - nRateado) / 100 / (nParc - aRateio.Length), 2, MidpointRounding.AwayFromZero)
                End If
                vLancado += vParcela
                Dim dVencimento As Date = dPrimeira
                If i > 1 Then
                    dVencimento = DateAdd(Intervalo(sUnidade), nIntervalo * (i - 1), dPrimeira)
                    If nFDS <> 0 Then dVencimento = FinalSemana(dVencimento, nFDS)
                End If
                NovaParcela(dt, drDoc, i, dVencimento, vParcela, dEmissao)
            Next
        End Sub
        ''' <summary>
        ''' The first due date: Qtde times Unidade after the date.
        ''' </summary>
        Public Function DiaPrimeira(Data As Date, Unidade As String, Qtde As Integer) As Date
            Return DateAdd(Intervalo(Unidade), Qtde, Data)
        End Function
        ''' <summary>
        ''' A date on a weekend moves to Monday with FDS 1 and back to Friday with FDS 2; other
        ''' values leave it.
        ''' </summary>
        Public Function FinalSemana(Data As Date, FDS As Integer) As Date
            Select Case True
                Case Data.DayOfWeek = DayOfWeek.Saturday And FDS = 1
                    Return Data.AddDays(2)
                Case Data.DayOfWeek = DayOfWeek.Sunday And FDS = 1
                    Return Data.AddDays(1)
                Case Data.DayOfWeek = DayOfWeek.Saturday And FDS = 2
                    Return Data.AddDays(-1)
                Case Data.DayOfWeek = DayOfWeek.Sunday And FDS = 2
                    Return Data.AddDays(-2)
            End Select
            Return Data
        End Function
        ''' <summary>
        ''' The count starts "fora" the period of the date: Skip 1 the week (its Saturday), 2 the
        ''' fortnight (day 15 or the month's last day), 3 the month (its last day); other values
        ''' keep the date.
        ''' </summary>
        Public Function ForaTempo(Data As Date, Skip As String) As Date
            Dim FimMes As Date = New Date(Data.Year, Data.Month, Date.DaysInMonth(Data.Year, Data.Month))
            Select Case CInt(Val(Skip))
                Case 1
                    Return Data.AddDays(DayOfWeek.Saturday - Data.DayOfWeek)
                Case 2
                    Return If(Data.Day <= 15, New Date(Data.Year, Data.Month, 15), FimMes)
                Case 3
                    Return FimMes
            End Select
            Return Data
        End Function

        Private Shared Function Intervalo(Unidade As String) As DateInterval
            Select Case UCase(Left(Trim(Unidade & ""), 1))
                Case "S", "W" : Return DateInterval.WeekOfYear
                Case "M" : Return DateInterval.Month
                Case "A", "Y" : Return DateInterval.Year
            End Select
            Return DateInterval.Day
        End Function
        ''' <summary>
        ''' The first non-empty value of the column in the rows, or Nothing.
        ''' </summary>
        Private Shared Function Campo(Nome As String, ParamArray Rows() As DataRow) As Object
            For Each r In Rows
                If r.Table.Columns.Contains(Nome) AndAlso Not IsDBNull(r(Nome)) AndAlso r(Nome).ToString <> "" Then Return r(Nome)
            Next
            Return Nothing
        End Function
        Private Shared Sub NovaParcela(dt As DataTable, drDoc As DataRow, Parcela As Integer, Vencimento As Date, Valor As Decimal, Emissao As Date)
            Dim r = dt.NewRow
            For Each c As DataColumn In dt.Columns
                If drDoc.Table.Columns.Contains(c.ColumnName) AndAlso Not IsDBNull(drDoc(c.ColumnName)) Then r(c) = drDoc(c.ColumnName)
            Next
            For Each c In {("Parcela", CObj(Parcela)), ("Vencimento", Vencimento), ("Valor", Valor), ("Emissao", Emissao),
                           ("VLReceber", Valor), ("Saldo", Valor), ("ValorReajustado", Valor)}
                If dt.Columns.Contains(c.Item1) Then r(c.Item1) = c.Item2
            Next
            dt.Rows.Add(r)
        End Sub
    End Class
End Namespace
