' Looks up a stock operation by movement number and operation name, and converts a consumption
' quantity through a factor. A successful lookup fills OperacaoNr and DocsNr. A failed one puts a
' message in OPMsg.
Imports System.Data.SqlClient
Namespace Comercial
Public Class Estoque
    Public OperacaoNr As Integer
    Public DocsNr As Array = New Object() {}
    Public OPMsg As String = ""
    Public Function GETOPEstoque(ByVal Mov As Integer, ByVal Op As String) As Boolean
        GETOPEstoque = True
        Dim tSQL As String = "Select OperacaoNr,DocsNr From Operacaocvp " _
                        & "Where MovimentoNr=" & Mov & " And Operacao='" & Replace(Op, "'", "''") & "'"
        Dim tDtT As DataTable = AUTIOSQL.RetDataTable(tSQL, Nothing, Nothing, 0, False, False)
        ' Success depends only on whether a table comes back. The first row then supplies the
        ' number and the comma-separated document list.
        GETOPEstoque = tDtT IsNot Nothing
        If GETOPEstoque Then
            OperacaoNr = tDtT.Rows(0).Item(0)
            DocsNr = tDtT.Rows(0).Item(1).ToString.Split(",")
        Else
            OPMsg = "Não encontrada Operação de Estoque.: " & Op
        End If
    End Function

    Public Function FatorUConsumo(ByVal Fator As Decimal, ByVal Qtde As Decimal, ByVal Conteudo As Decimal, ByVal Acao As Integer) As Decimal
        'Converte Qtde Consumo
        Select Case True
            ' A factor of -1 returns the quantity unchanged.
            Case Fator = -1
                FatorUConsumo = Qtde
            Case Else
                Select Case Acao
                    Case 1 '01=Dividir
                        ' Dividing keeps 9 places. For example, Qtde 10, Conteudo 2 and Fator 5
                        ' give 10/(2*5) = 1.
                        FatorUConsumo = Math.Round((Qtde * 1) / (Conteudo * Fator), 9, MidpointRounding.AwayFromZero)
                    Case Else '02=Multiplicar
                        ' Any Acao other than 1 multiplies and rounds to the places set in
                        ' curDec.Qtde.
                        FatorUConsumo = Math.Round((Qtde * (Conteudo * Fator)) / 1, AGEDeclares.curDec.Qtde, MidpointRounding.AwayFromZero)
                End Select
        End Select
    End Function
End Class
End Namespace
