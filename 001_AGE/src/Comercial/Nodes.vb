' Turns a field keyword or letter code into a count of decimal places. With Mov 1 it reads the
' SDec settings; with any other Mov it reads EDec. GetNodeDecimal matches whole names without
' regard to case, and its sdec./edec. prefixed names fix one set whatever Mov is. XGetNodeDecimal
' matches by the letters a code contains. Both give 9 for the factor key and 0 when nothing
' matches.
Imports System.Data.SqlClient
Namespace Comercial
Partial Public Class Nodes

    Public Function GetNodeDecimal(ByVal Mov As Integer, ByVal ArgDec As String) As Integer
        GetNodeDecimal = 0
        ' Names are matched after lowercasing. A Nothing argument throws before any case is tried.
        Select Case ArgDec.ToLower
            Case "unitario"
                ' Unprefixed names choose by Mov, so "total" with Mov 1 gives SDec.Total and with
                ' Mov 2 gives EDec.Total.
                GetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Unitario, AGEDeclares.EDec.Unitario)
            ' Only unitario, total and qtde have an sdec form, and qtde has no edec form. So
            ' "edec.qtde" falls through to the numeric parse and yields 0.
            Case "sdec.unitario"
                GetNodeDecimal = AGEDeclares.SDec.Unitario
            Case "edec.unitario"
                GetNodeDecimal = AGEDeclares.EDec.Unitario
            Case "total"
                GetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Total, AGEDeclares.EDec.Total)
            Case "sdec.total"
                GetNodeDecimal = AGEDeclares.SDec.Total
            Case "edec.total"
                GetNodeDecimal = AGEDeclares.EDec.Total
            Case "desconto"
                GetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Desconto, AGEDeclares.EDec.Desconto)
            Case "comissao"
                GetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Comissao, AGEDeclares.EDec.Comissao)
            Case "frete"
                GetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Frete, AGEDeclares.EDec.Frete)
            Case "tributo"
                GetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Tributo, AGEDeclares.EDec.Tributo)
            Case "sdec.qtde"
                GetNodeDecimal = AGEDeclares.SDec.Qtde
            Case "qtde"
                GetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Qtde, AGEDeclares.EDec.Qtde)
            Case "peso"
                GetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Peso, AGEDeclares.EDec.Peso)
            Case "decfator"
                ' The factor key is fixed at 9 places, the same count FatorUConsumo uses when
                ' dividing.
                GetNodeDecimal = 9
            Case Else
                ' Any other text is read as a place count, so "4" gives 4. Text that does not
                ' parse leaves 0, because TryParse sets its output to 0 on failure.
                Integer.TryParse(ArgDec, GetNodeDecimal)
        End Select
    End Function
    ''' <summary>
    ''' Letter codes are checked in this fixed order and the first match wins, so "QT" gives
    ''' quantity places. "T" alone, the tax key of drDecimal, gives tax places; "ST" or "ET" give
    ''' total places. Matching is case-sensitive, and no match gives 0.
    ''' </summary>
    Public Function XGetNodeDecimal(ByVal Mov As Integer, ByVal ArgDec As String) As Integer
        ' False converts to 0 in the Integer result.
        XGetNodeDecimal = False
        Select Case True
            ' Contains throws if ArgDec is Nothing.
            Case ArgDec.Contains("Q")
                XGetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Qtde, AGEDeclares.EDec.Qtde)
            Case ArgDec.Contains("P")
                XGetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Peso, AGEDeclares.EDec.Peso)
            Case ArgDec.Contains("U")
                XGetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Unitario, AGEDeclares.EDec.Unitario)
            Case ArgDec.Contains("T") And ArgDec <> "T"
                XGetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Total, AGEDeclares.EDec.Total)
            Case ArgDec.Contains("R")
                XGetNodeDecimal = 9
            Case ArgDec.Contains("D")
                XGetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Desconto, AGEDeclares.EDec.Desconto)
            Case ArgDec.Contains("C")
                XGetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Comissao, AGEDeclares.EDec.Comissao)
            Case ArgDec.Contains("F")
                XGetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Frete, AGEDeclares.EDec.Frete)
            Case ArgDec = "T"
                XGetNodeDecimal = IIf(Mov = 1, AGEDeclares.SDec.Tributo, AGEDeclares.EDec.Tributo)
            Case Else
                XGetNodeDecimal = 0
        End Select
    End Function

End Class
End Namespace
