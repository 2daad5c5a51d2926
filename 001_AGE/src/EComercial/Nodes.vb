Imports AGE.AGEDeclares
Namespace EComercial
    Public Class Nodes
        ''' <summary>
        ''' Case-insensitive. Short names use the SDec set when Mov = 1 and EDec otherwise;
        ''' "sdec."/"edec." names force one set; "decfator"/"r" is always 9. Other text is read as a
        ''' number, and 0 if it is not one.
        ''' </summary>
        Public Function GetNodeDecimal(Mov As Int32, ArgDec As String) As Int32
            Dim nDec As Int32 = 0
            Select Case ArgDec.ToLower
                Case "unitario", "u" : nDec = IIf(Mov = 1, SDec.Unitario, EDec.Unitario)
                Case "sdec.unitario" : nDec = SDec.Unitario
                Case "edec.unitario" : nDec = EDec.Unitario
                Case "total", "t" : nDec = IIf(Mov = 1, SDec.Total, EDec.Total)
                Case "sdec.total" : nDec = SDec.Total
                Case "edec.total" : nDec = EDec.Total
                Case "desconto", "d" : nDec = IIf(Mov = 1, SDec.Desconto, EDec.Desconto)
                Case "comissao", "c" : nDec = IIf(Mov = 1, SDec.Comissao, EDec.Comissao)
                Case "frete", "f" : nDec = IIf(Mov = 1, SDec.Frete, EDec.Frete)
                Case "tributo" : nDec = IIf(Mov = 1, SDec.Tributo, EDec.Tributo)
                Case "sdec.qtde" : nDec = SDec.Qtde
                Case "qtde", "q" : nDec = IIf(Mov = 1, SDec.Qtde, EDec.Qtde)
                Case "peso", "p" : nDec = IIf(Mov = 1, SDec.Peso, EDec.Peso)
                Case "decfator", "r" : nDec = 9
                Case Else : Int32.TryParse(ArgDec, nDec)
            End Select
            Return nDec
        End Function
        ''' <summary>
        ''' Numeric text is returned as is. Otherwise matching is case-sensitive by contained
        ''' letter, and the first hit in the order Q, P, U, T, D, C, F, R decides, so "QT" yields
        ''' the quantity count.
        ''' </summary>
        Public Function GetDecimal(Mov As Int32, ArgDec As String) As Int32
            If IsNumeric(ArgDec) Then Return Convert.ToInt32(ArgDec)
            Dim nDec As Int32 = 0
            Select Case True
                Case ArgDec.Contains("Q") : nDec = IIf(Mov = 1, SDec.Qtde, EDec.Qtde)
                Case ArgDec.Contains("P") : nDec = IIf(Mov = 1, SDec.Peso, EDec.Peso)
                Case ArgDec.Contains("U") : nDec = IIf(Mov = 1, SDec.Unitario, EDec.Unitario)
                Case ArgDec.Contains("T") : nDec = IIf(Mov = 1, SDec.Total, EDec.Total)
                Case ArgDec.Contains("D") : nDec = IIf(Mov = 1, SDec.Desconto, EDec.Desconto)
                Case ArgDec.Contains("C") : nDec = IIf(Mov = 1, SDec.Comissao, EDec.Comissao)
                Case ArgDec.Contains("F") : nDec = IIf(Mov = 1, SDec.Frete, EDec.Frete)
                Case ArgDec.Contains("U") : nDec = IIf(Mov = 1, SDec.Tributo, EDec.Tributo)
                Case ArgDec.Contains("R") : nDec = 9
                Case Else : nDec = 0
            End Select
            Return nDec
        End Function
    End Class
End Namespace
