' Checks a quantity against a minimum lot and a lot multiple, and returns whether it is accepted
' together with a message explaining any rejection.
Namespace Comercial
    Partial Public Class LoteMinimo
        Public Function LoteMinMensagem(nQtde As Decimal,
                                nLoteMinimo As Decimal,
                                nLoteMultiplo As Decimal) As (lRet As Boolean, Mensagem As String)
            LoteMinMensagem.lRet = True
            LoteMinMensagem.Mensagem = ""
            Dim nQtdeSugerida As Decimal = 0.00
            Select Case True
                Case nQtde = 0
                    LoteMinMensagem.Mensagem = "Qtde deve ser maior que Zero"
                    LoteMinMensagem.lRet = False
                ' A minimum of 0 or 1 accepts any non-zero quantity, and so does a quantity equal
                ' to the minimum.
                Case nLoteMinimo = 0 Or nLoteMinimo = 1
                Case nQtde < nLoteMinimo
                    LoteMinMensagem.Mensagem = $"Qtde mínima deve ser igual à {nLoteMinimo}"
                    LoteMinMensagem.lRet = False
                Case nQtde <> nLoteMinimo
                    ' Above the minimum, a quantity that is not a whole multiple is rejected; with
                    ' 23, minimum 10 and multiple 5, 23/5 rounds to 5, so the message suggests 25,
                    ' 30 and 10, joined by carriage returns.
                    If nQtde / nLoteMultiplo - Int(nQtde / nLoteMultiplo) > 0 Then
                        nQtdeSugerida = Convert.ToInt32(nQtde / nLoteMultiplo) * nLoteMultiplo
                        If nQtdeSugerida = 0 Then nQtdeSugerida = nLoteMinimo
                        LoteMinMensagem.Mensagem = "Qtdes sugeridas -: " & nQtdeSugerida & " - " & (Convert.ToInt32(nQtde / nLoteMultiplo) + 1) * nLoteMultiplo & IIf(CDec(nQtdeSugerida) = nLoteMinimo, Chr(13), " - " & nLoteMinimo & Chr(13)) & "Lote Mínimo.: " & nLoteMinimo & Chr(13) & "Lote Múltiplo.: " & nLoteMultiplo
                        LoteMinMensagem.lRet = False
                    End If
            End Select
            Return LoteMinMensagem
        End Function
    End Class
End Namespace
