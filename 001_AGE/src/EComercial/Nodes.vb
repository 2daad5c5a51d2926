Imports AGE.AGEDeclares
Namespace Comercial
    Partial Public Class Nodes
        ''' <summary>
        ''' Numeric text is returned as is. Otherwise matching is case-sensitive by contained
        ''' letter, and the first hit in the order Q, P, U, T, D, C, F, R decides, so "QT" yields
        ''' the quantity count. "T" alone, the tax key of drDecimal, yields the tax count; "ST" or
        ''' "ET" the total count.
        ''' </summary>
        Public Function GetDecimal(Mov As Int32, ArgDec As String) As Int32
            If IsNumeric(ArgDec) Then Return Convert.ToInt32(ArgDec)
            Dim nDec As Int32 = 0
            Select Case True
                Case ArgDec.Contains("Q") : nDec = IIf(Mov = 1, SDec.Qtde, EDec.Qtde)
                Case ArgDec.Contains("P") : nDec = IIf(Mov = 1, SDec.Peso, EDec.Peso)
                Case ArgDec.Contains("U") : nDec = IIf(Mov = 1, SDec.Unitario, EDec.Unitario)
                Case ArgDec.Contains("T") And ArgDec <> "T" : nDec = IIf(Mov = 1, SDec.Total, EDec.Total)
                Case ArgDec.Contains("D") : nDec = IIf(Mov = 1, SDec.Desconto, EDec.Desconto)
                Case ArgDec.Contains("C") : nDec = IIf(Mov = 1, SDec.Comissao, EDec.Comissao)
                Case ArgDec.Contains("F") : nDec = IIf(Mov = 1, SDec.Frete, EDec.Frete)
                Case ArgDec = "T" : nDec = IIf(Mov = 1, SDec.Tributo, EDec.Tributo)
                Case ArgDec.Contains("R") : nDec = 9
                Case Else : nDec = 0
            End Select
            Return nDec
        End Function
    End Class
End Namespace
