Imports System.Net.Http

''' <summary>
''' Web integrations: the stored tokens are ciphered by AUTIOSQL.Codpwds with the key material
''' AGEMDI puts in Mula.var when its CallFunctions text changes.
''' </summary>
Public Class AGEWEB
    ''' <summary>
    ''' The key material of the main window hwnd, as AUTIOSQL.Codpwds/DeCodpwds read it.
    ''' </summary>
    Public Shared Function PermissaoAcesso(hwnd As IntPtr) As String
        Mula.var = ""
        Control.FromHandle(hwnd).Controls("CallFunctions").Text = hwnd.ToString
        PermissaoAcesso = Mula.var
        Mula.var = ""
    End Function
    Public Shared Function DeCodpwds(Mensagem As String, Chave As String) As String
        Mula.var = Chave
        Return AUTIOSQL.DeCodpwds(Mensagem)
    End Function
    ''' <summary>
    ''' Sets the headers the Mercos API asks for: ApplicationToken and CompanyToken, deciphered.
    ''' </summary>
    Public Shared Sub SetHTTPClient(client As HttpClient, hwnd As IntPtr, AToken As String, CToken As String)
        Dim Chave = PermissaoAcesso(hwnd)
        With client.DefaultRequestHeaders
            .Clear()
            .Add("cache-control", "no-cache")
            .Add("ApplicationToken", DeCodpwds(AToken, Chave))
            .Add("CompanyToken", DeCodpwds(CToken, Chave))
        End With
    End Sub
    ''' <summary>
    ''' Its first public field names the WebAPI row of the mobile sales integration.
    ''' </summary>
    Public Class Mobile
        Public Mercos As String
    End Class
    ''' <summary>
    ''' Its public fields are the applications a WebAPI row can name.
    ''' </summary>
    Public Class Sites
        Public Mercos As String
    End Class
End Class
