Imports System.Math
Imports System.Xml

Public Class Keyb
    Public Class Num
        Public Shared Tipo As String
        Public Shared Tam As Integer
        Public Shared Dec As Integer
        Public Shared Brw As Boolean
    End Class

    Public Class BoxText
        Public Shared Font As New Font("Microsoft Sans Serif", 10)
        Public Shared ColorBack As Color = Color.White
        Public Shared ColorFore As Color = Color.Black
    End Class

    Public Class BoxLabel
        Public Shared Font As New Font("Microsoft Sans Serif", 9.75)
        Public Shared ColorBack As Color = Color.White
        Public Shared ColorFore As Color = Color.Black
    End Class

    Public Class DGCellType
        Function CellType(ByRef EditValue As String, ByVal OldValue As String, ByVal Node As XmlNode) As Integer
            'Verifica se o EditValue é do tipo que foi lançado na Celula do Grid e retorna:
            'Nothing - 0
            'Invalid - 1
            'Nochanged - 2
            Const [Nothing] = 0
            Const Invalid = 1
            Const Nochanged = 2
            Dim ret As Integer = Invalid

            Select Case Node.Attributes("vbtype").InnerText.ToLower
                Case "decimal", "double", "integer"
                    Dim Number As Decimal = 0 : Decimal.TryParse(OldValue, Number)

                    Select Case True
                        Case Not IsNumeric(EditValue) : ret = [Nothing]
                        Case Convert.ToDecimal(EditValue) = 0 And Node.Attributes("defaultvalue").InnerText <> "0,00" : ret = [Nothing]
                        Case Convert.ToDecimal(EditValue) = Number : ret = Nochanged
                    End Select

                Case "date"
                    Dim fmt As String = Node.Attributes("formato").InnerText.ToString
                    Dim dta As String = Aplicacao.FormataDados(EditValue, fmt, "Date", 0)

                    If Not IsDate(dta) Then ret = [Nothing] Else EditValue = dta

                Case Else
                    If OldValue = EditValue Then ret = Nochanged

            End Select

            Return ret
        End Function

        Function CellNullEmpty(ByRef EditValue As String, ByVal Node As XmlNode) As Boolean
            'Quando o Celltype verifica se o lançamento é válido, porém tendo como valor >> Null
            'Com essa função deverá verificar se o valor a ser atribuido pode ser vazio
            'it's Ok é FALSE .Ou NOT, senão deve lançar o valor default da coluna

            Dim ok As Boolean = True

            Select Case Node.Attributes("nullvalue").InnerText
                Case "0", ""
                    If EditValue = "" Then ok = False
                Case "1"
                    Select Case Node.Attributes("defaultvalue").InnerText.ToLower
                        Case "null"
                        Case "empty" : EditValue = ""
                        Case "now", "now()" : EditValue = Now.ToShortDateString
                        Case Else : EditValue = Node.Attributes("defaultvalue").InnerText.TrimEnd("'"c)
                    End Select

            End Select

            Return ok
        End Function

    End Class

End Class
