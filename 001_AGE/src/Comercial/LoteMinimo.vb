Imports System.Data.SqlClient
Namespace Comercial
Partial Public Class LoteMinimo
    ''' <summary>
    ''' Zero quantity always fails. A minimum of 0 or 1 accepts any other quantity without checking
    ''' the multiple. Each rejection after that shows a message and returns False.
    ''' </summary>
    Public Function LoteMin(ByVal nQtde As Decimal, ByVal nLoteMinimo As Decimal, ByVal nLoteMultiplo As Decimal) As Boolean
        LoteMin = True
        Dim tQtde As Decimal = 0.00
        Select Case True
            Case nQtde = 0
                LoteMin = False
            Case nLoteMinimo = 0 Or nLoteMinimo = 1
                LoteMin = True
            Case nQtde < nLoteMinimo
                MessageBox.Show("Qtde mínima deve ser igual à " & nLoteMinimo, "Validação Lote Mínimo", MessageBoxButtons.OK, MessageBoxIcon.None)
                LoteMin = False
            ' A quantity equal to the minimum passes. Above it, the quantity must be a whole
            ' multiple of nLoteMultiplo, and a zero multiple throws.
            Case nQtde <> nLoteMinimo
                If (nQtde / nLoteMultiplo) - Int(nQtde / nLoteMultiplo) > 0 Then
                    ' Suggests the multiple below and the one above the truncated quotient.
                    ' Quantity 14 with multiple 6 gives 12 and 18.
                    tQtde = Int(nQtde / nLoteMultiplo) * nLoteMultiplo
                    ' Falls back to the minimum when truncation gives zero, and the minimum is then
                    ' not listed twice.
                    If tQtde = 0 Then tQtde = nLoteMinimo
                    MessageBox.Show("Qtdes sugeridas -: " & tQtde & " - " _
                    & (Int(nQtde / nLoteMultiplo) + 1) * nLoteMultiplo _
                    & IIf(tQtde = nLoteMinimo, ControlChars.Cr, " - " & nLoteMinimo & vbCr) _
                    & "Lote Mínimo.: " & nLoteMinimo & ControlChars.Cr _
                    & "Lote Múltiplo.: " & nLoteMultiplo,
                    "Validação de Lotes de Venda", MessageBoxButtons.OK, MessageBoxIcon.None)
                    LoteMin = False
                    Exit Function
                End If

        End Select
    End Function
End Class
End Namespace
