''' <summary>
''' Shared routines that adjust an ACBrLib boleto Titulo in place: instruction codes,
''' payment-location text, interest settings, guarantor person type and an informative line. Each
''' takes a DataRow that its body never reads. DACBarCode341 is independent of the others: it
''' computes a modulo-11 check digit over a 43-digit barcode and inserts it to give the full
''' barcode.
''' </summary>
Public Class AGEBanco
    Public Shared Sub Detalhe131(Titulo As ACBrLib.Boleto.Titulo, dr As DataRow)
        ' Appends one informative line of exactly 78 spaces.
        Titulo.Informativo.Add(New String(CChar(" "), 78))
    End Sub
    Public Shared Sub Detalhe21(Titulo As ACBrLib.Boleto.Titulo, dr As DataRow)
        If Titulo.DiasDeProtesto > 0 Then
            Titulo.Instrucao1 = "P6"
            ' CStr adds no padding, so 5 protest days gives "5", not "05".
            Titulo.Instrucao2 = CStr(Titulo.DiasDeProtesto)
        Else
            Titulo.Instrucao1 = "P7"
            Titulo.Instrucao2 = "00"
        End If

        Titulo.LocalPagamento = "Pagável Preferencialmente na Rede Banestes."
    End Sub
    Public Shared Sub Detalhe33(Titulo As ACBrLib.Boleto.Titulo, dr As DataRow)
        Titulo.Instrucao1 = ""
        If Titulo.CodigoNegativacao = ACBrLib.Boleto.CodigoNegativacao.cnNenhum Then
            Titulo.Instrucao2 = "3"
        Else
            Titulo.Instrucao2 = ""
        End If
    End Sub
    Public Shared Sub Detalhe422(Titulo As ACBrLib.Boleto.Titulo, dr As DataRow)
        Titulo.LocalPagamento = "Pagável em qualquer Banco do sistema de compensação"
    End Sub
    Public Shared Sub Detalhe336(Titulo As ACBrLib.Boleto.Titulo, dr As DataRow)
        Titulo.CodigoMora = CStr(0)
        Titulo.CodigoMoraJuros = ACBrLib.Boleto.CodigoJuros.cjValorDia

        ' A zero interest value clears both the interest date and the fine date.
        If Titulo.ValorMoraJuros = 0 Then
            Titulo.DataMoraJuros = Nothing
            Titulo.DataMulta = Nothing
        End If
    End Sub
    Public Shared Sub Detalhe756(Titulo As ACBrLib.Boleto.Titulo, dr As DataRow)
        If Titulo.Sacado.Avalista.CNPJCPF = "00000000000000" Then
            Titulo.Sacado.Avalista.Pessoa = ACBrLib.Core.Boleto.ACBrPessoa.pNenhum
        End If
    End Sub

    Public Shared Function DACBarCode341(CodBar As String) As String
        Dim mult As String, total As Integer, i As Integer, r As Integer, dv As Integer, dvs As String, resto As Integer

        DACBarCode341 = ""
        ' On a wrong length, a message box is shown and the empty string is returned.
        If CodBar.Length <> 43 Then
            MessageBox.Show("Não possuí 43 digitos.", "Código de Barra", MessageBoxButtons.OK, MessageBoxIcon.None)
            Exit Function
        End If

        ' Each digit is multiplied by the weight at the same index; read from the right, the
        ' weights cycle 2 to 9.
        mult = "4329876543298765432987654329876543298765432"
        i = CodBar.Length - 1
        total = 0
        For r = i To 0 Step -1
            total += CInt(CDbl(mult.Substring(r, 1)) * CInt(CodBar.Substring(r, 1)))
        Next
        ' Example: total 95 gives remainder 7 and digit 4. Total 100 gives remainder 1 and dv 10,
        ' which becomes "1".
        resto = total Mod 11
        dv = 11 - resto
        ' REGRA 3
        If dv <> 0 AndAlso dv <> 1 AndAlso dv <> 10 AndAlso dv <> 11 Then
            dvs = CStr(dv)
        Else
            dvs = "1"
        End If
        ' The digit goes in after the first four characters, giving 44 characters.
        DACBarCode341 = CodBar.Substring(0, 4) & dvs & CodBar.Substring(4)
    End Function

End Class
