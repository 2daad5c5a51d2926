Namespace EComercial
    Public Class LoteMinimo
        Public Function LoteMin(nQtde As Decimal,
                                nLoteMinimo As Decimal,
                                nLoteMultiplo As Decimal) As (lRet As Boolean, Mensagem As String)
            LoteMin.lRet = True
            LoteMin.Mensagem = ""
            Dim nQtdeSugerida As Decimal = 0.00
            ' Zero fails, a minimum of 0 or 1 accepts any nonzero quantity, below the minimum
            ' fails, and exactly the minimum passes.
            Select Case True
                Case nQtde = 0
                    LoteMin.Mensagem = "Qtde deve ser maior que Zero"
                    LoteMin.lRet = False
                Case nLoteMinimo = 0 Or nLoteMinimo = 1
                Case nQtde < nLoteMinimo
                    LoteMin.Mensagem = $"Qtde mínima deve ser igual à {nLoteMinimo}"
                    LoteMin.lRet = False
                Case nQtde <> nLoteMinimo
                    ' Above the minimum, the quantity must be a multiple of nLoteMultiplo, which
                    ' must be nonzero. Convert.ToInt32 rounds half to even: 25 with a multiple of
                    ' 10 suggests 20 and 30, while 27 suggests 30 and 40.
                    If nQtde / nLoteMultiplo - Int(nQtde / nLoteMultiplo) > 0 Then
                        nQtdeSugerida = Convert.ToInt32(nQtde / nLoteMultiplo) * nLoteMultiplo
                        If nQtdeSugerida = 0 Then nQtdeSugerida = nLoteMinimo
                        LoteMin.Mensagem = "Qtdes sugeridas -: " & nQtdeSugerida & " - " & (Convert.ToInt32(nQtde / nLoteMultiplo) + 1) * nLoteMultiplo & IIf(CDec(nQtdeSugerida) = nLoteMinimo, Chr(13), " - " & nLoteMinimo & Chr(13)) & "Lote Mínimo.: " & nLoteMinimo & Chr(13) & "Lote Múltiplo.: " & nLoteMultiplo
                        LoteMin.lRet = False
                    End If
            End Select
            Return LoteMin
        End Function
    End Class
End Namespace
