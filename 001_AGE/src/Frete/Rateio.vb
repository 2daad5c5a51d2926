Namespace Frete
    Public Class Rateio

        ''' <summary>
        ''' Args must hold, in order, freight, insurance, other charges, the merchandise total used
        ''' as denominator, and the total weight. Rateio 0 splits freight by each row's GPesoBruto
        ''' share of the weight; any other value splits it by merchandise share. Returns False if
        ''' any exception occurs.
        ''' </summary>
        Public Function Ratear(ByVal dtItens As DataTable, ByVal Args() As Decimal, ByVal Rateio As Integer) As Boolean
            Dim vFrete As Decimal = Args(0)
            Dim vSeguro As Decimal = Args(1)
            Dim vOutros As Decimal = Args(2)
            Dim sDen As Decimal = Args(3)
            Dim pesoTotal As Decimal = Args(4)

            Dim valMercadoria As Decimal = 0
            Dim pesoBruto As Decimal = 0

            Dim Percentual As Decimal = 0

            Dim vfrt As Decimal = 0
            Dim vfrs As Decimal = 0
            Dim vfac As Decimal = 0

            Dim val_rateio_frt As Decimal = 0
            Dim val_rateio_seg As Decimal = 0
            Dim val_rateio_out As Decimal = 0

            Dim ok As Boolean = True

            Try
                ' A zero total becomes 1 to avoid dividing by zero, so shares are then computed as
                ' the raw value times 100.
                If pesoTotal = 0 Then pesoTotal = 1
                If sDen = 0 Then sDen = 1
                Dim ind As Integer = -1


                For Each dri As DataRow In dtItens.Rows
                    ' Rows with a null Item get no share and keep their current values.
                    If dri("Item") Is DBNull.Value Then Continue For
                    vfrt = 0 : vfrs = 0 : vfac = 0

                    valMercadoria = dri("vMercadoria")
                    pesoBruto = dri("GPesoBruto")

                    Select Case Rateio
                        Case 0
                            Percentual = Math.Round(((pesoBruto * 100) / pesoTotal), AGEDeclares.curDec.Frete, MidpointRounding.AwayFromZero)
                        Case Else
                            Percentual = Math.Round(((valMercadoria * 100) / sDen), AGEDeclares.curDec.Unitario, MidpointRounding.AwayFromZero)
                    End Select

                    vfrt = Math.Round(((vFrete * Percentual) / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                    ' Insurance and other charges are always split by merchandise share, whatever
                    ' Rateio is.
                    Percentual = Math.Round(((valMercadoria * 100) / sDen), AGEDeclares.curDec.Unitario, MidpointRounding.AwayFromZero)
                    vfrs = Math.Round(((vSeguro * Percentual) / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                    vfac = Math.Round(((vOutros * Percentual) / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)


                    val_rateio_frt += vfrt
                    val_rateio_seg += vfrs
                    val_rateio_out += vfac

                    dri("vfFrete") = vfrt
                    dri("vfSeguro") = vfrs
                    dri("vfAcrescimos") = vfac
                    If (vfrt + vfrs + vfac) > 0 Then
                        ' Remembers the last row that received a positive share; the rounding
                        ' leftovers are added to that row.
                        ind = dtItens.Rows.IndexOf(dri)
                    End If

                Next

                If ind >= 0 Then
                    ' Freight 100 over three equal items gives 33.33 each with two-decimal
                    ' precisions; the 0.01 left over is added here, making the last row 33.34.
                    vfrt = (vFrete - val_rateio_frt)
                    dtItens.Rows(ind)("vffrete") = Math.Round(CDec(dtItens.Rows(ind)("vffrete") + vfrt), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                    vfrs = (vSeguro - val_rateio_seg)
                    dtItens.Rows(ind)("vfseguro") = Math.Round(CDec(dtItens.Rows(ind)("vfseguro") + vfrs), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                    vfac = (vOutros - val_rateio_out)
                    dtItens.Rows(ind)("vfacrescimos") = Math.Round(CDec(dtItens.Rows(ind)("vfacrescimos") + vfac), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                End If

            Catch ex As Exception
                ' Reverts every pending change in the table, including edits made before this call
                ' since the last AcceptChanges.
                dtItens.RejectChanges()
                DGCodes.AGESaveLog("Ratear Frete", ex.Message, "")
                ok = False
            End Try

            Return ok
        End Function

    End Class
End Namespace
