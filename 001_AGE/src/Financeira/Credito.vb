Imports System.Data.SqlClient


Namespace Financeira
    Public Class Credito

        ''' <summary>
        ''' Sums, for one ColaboradorNr, every receivable title that is not compensated, not in an
        ''' agreement and whose receivable is not cancelled, with interest, fine and early-payment
        ''' discount worked out as of the server's current date.
        ''' </summary>
        Public Shared Function GetCliCredUtilizado(ColaboradorNr As Integer) As Decimal
            Dim credUtilizado As New Decimal
            credUtilizado = 0
            ' Interest and fine start only once the due date is more than PrazoJurosMulta days
            ' past, 1 when no bank account matches; for example, base 1000, JuroDia 0.1, 5 days
            ' late and grace 1 give 1000 × 0.001 × 4 = 4.00. The discount applies when at least
            ' DiasLimite days remain before the due date.
            Dim sql = ("select isnull(sum(X.Valor+X.OutrosAcrescimos-X.Abatimento+X.vJuroDia+X.vMulta-X.vDesconto),0.00) vUtilizado
from(
	select RC.ReceberNr,RCT.Parcela,RCT.Valor,
	case when DATEDIFF(d,Vencimento,convert(date,GETDATE()))>isnull(CC.PrazoJurosMulta,1) 
		then round((RCT.Valor+isnull(RCT.OutrosAcrescimos,0.00)-isnull(RCT.Abatimento,0.00)) * (RCT.JuroDia /100) * (datediff(d,Vencimento,convert(date,GETDATE()))-isnull(CC.PrazoJurosMulta,1)),2)
	else 0 End AS vJuroDia,
	case when DATEDIFF(d,Vencimento,convert(date,GETDATE()))>isnull(CC.PrazoJurosMulta,1) 
		then round((RCT.Valor+isnull(RCT.OutrosAcrescimos,0.00)-isnull(RCT.Abatimento,0.00)) * (RCT.Multa /100),2) 
	else 0 End AS vMulta,
	case when DATEDIFF(d,convert(date,GETDATE()),Vencimento)>=RCT.DiasLimite 
		then round((RCT.Valor+isnull(RCT.OutrosAcrescimos,0.00)-isnull(RCT.Abatimento,0.00)) * (RCT.Descontopg/100),2) 
	else 0 End AS vDesconto,isnull(RCT.OutrosAcrescimos,0.00) OutrosAcrescimos,isnull(RCT.Abatimento,0.00) Abatimento
	from RCTitulos RCT INNER JOIN Receber RC ON RCT.ReceberNr = RC.ReceberNr
		 Left JOIN BancoConta CC on CC.BancoContaNr=RCT.BancoContaNr
	WHERE isnull(RCT.Compensado,0)=0 And IsNull(RCT.AcordoNr,0)=0 And IsNull(RC.cancelado,0)=0 and RC.ColaboradorNr=@ColaboradorNr
) X")
            Dim custcmd As New SqlCommand
            custcmd.CommandText = sql
            ' ExecuteReader needs this shared connection to be open already; the method neither
            ' opens nor closes it.
            custcmd.Connection = ETL.Global.SQLConnect
            Using cmd As SqlCommand = custcmd
                With cmd
                    .Parameters.AddWithValue("@ColaboradorNr", ColaboradorNr)
                    Using dr As SqlDataReader = .ExecuteReader
                        If dr.HasRows Then
                            While dr.Read()
                                ' The aggregate yields a single row, 0.00 when no title matches;
                                ' if parsing fails, TryParse leaves zero.
                                Decimal.TryParse(dr.Item(0), credUtilizado)
                            End While
                        End If
                    End Using
                End With
            End Using
            Return credUtilizado
        End Function
    End Class

End Namespace
