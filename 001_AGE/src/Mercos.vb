''' <summary>
''' Nests plain data classes under Mercos. All but one hold only auto-implemented properties with
''' lowercase or snake_case names and no behavior. MercosErro and MercosErros differ only in whether
''' erros is a list of strings or a list of Erros, each with campo and mensagem. MEURLs is the only
''' class with a constructor, which fills its MEProd and Token fields when an instance is created.
''' </summary>
Public Class Mercos
    Public Class CategoriaProduto
        Public Property nome As String
        Public Property excluido As Boolean
    End Class
    Public Class Mercosmsg
        Public Property mensagem As String
        Public Property campo As String
    End Class
    Public Class MercosErros
        Public Property mensagem As String
        Public Property erros As List(Of String)
    End Class
    Public Class MercosErro
        Public Property mensagem As String
        Public Property erros As List(Of Erros)
    End Class
    Public Class Erros

        Public Property campo As String
        Public Property mensagem As String
    End Class

    Public Class MercosLimite
        Public Property tempo_ate_permitir_novamente As Integer
        Public Property limite_de_requisicoes As Integer
    End Class

    Public Class MEPlanoPagto
        Public Property nome As String
        Public Property valor_minimo As Double
        Public Property excluido As Boolean
    End Class

    Public Class METBPreco
        Public Property nome As String
        Public Property tipo As String
        Public Property acrescimo As Double
        Public Property desconto As Double
        Public Property excluido As Boolean
    End Class

    Public Class MEURLs
        Public MEProd As String
        Public Token As String
        Public Sub New()
            ' The base address is read from application settings once, at construction, so a later
            ' settings change does not alter an existing instance.
            MEProd = My.Settings.URLMercos
            Token = "<MERCOS_API_TOKEN>"
        End Sub
    End Class
    Public Class ClientesResponse
        Public Property id As Integer
    End Class
End Class
