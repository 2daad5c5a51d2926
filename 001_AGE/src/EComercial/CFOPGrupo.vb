' Sets Grupo and Destino from two country names and two state names, and always returns True.
Namespace Comercial
    Public Class CFOPGrupo
        Public Grupo As Integer
        Public Destino As Integer
        Public Function SETGrupo(Mov As Integer, Paisa As String, Paisr As String, UFA As String, UFR As String) As Boolean
            Dim nVlr As Integer = 0
            Dim ndest As Integer = 0
            Dim nRet As Boolean = True
            ' The first differing level wins, ignoring case: differing countries give Grupo 7 (Mov
            ' 1) or 3 with Destino 3, differing states give 6 or 2 with Destino 2, and otherwise 5
            ' or 1 with Destino 1.
            Select Case True
                Case Paisa.ToLower <> Paisr.ToLower
                    nVlr = IIf(Mov = 1, 7, 3)
                    ndest = 3
                Case UFA.ToLower <> UFR.ToLower
                    nVlr = IIf(Mov = 1, 6, 2)
                    ndest = 2
                Case Else
                    nVlr = IIf(Mov = 1, 5, 1)
                    ndest = 1
            End Select
            Me.Grupo = nVlr
            Me.Destino = ndest
            Return nRet
        End Function
    End Class
End Namespace
