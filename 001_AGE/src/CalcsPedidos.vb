Imports System.Math

''' <summary>
''' Computes an order item's totals from the values in its DataRow and writes each result back into
''' the same row, rounding with the curDec precisions.
''' </summary>
Public Class CalcsPedidos : Implements ICalcs

    Public Class ColsChangedEventArgs : Inherits EventArgs
        Public Property ChangedCols As List(Of String)
    End Class
    ''' <summary>
    ''' Raised by ItemComercial, and so also by ItemFiscal, once all four computed columns have been
    ''' written; ChangedCols names those columns.
    ''' </summary>
    Public Event ColsChanged As EventHandler(Of ColsChangedEventArgs)

    Sub ItemComercial(dri As DataRow, dre As DataRow) Implements ICalcs.ItemComercial
        dri("VMercadoria") = ValorMercadoria(dri("Qtde"), dri("PrecoVendido"))
        dri("GPesoLiquido") = PesoLiquido(dri("Qtde"), dri("PesoLiquido"))
        dri("GPesoBruto") = PesoBruto(dri("Qtde"), dri("PesoBruto"))
        ' Reads the merchandise value written at the start of this method, so this line must stay
        ' after that assignment.
        dri("VFrete") = FreteItem(dri("Frete"), dri("vMercadoria"))

        Dim changedCols As New List(Of String)({
                                               "VMercadoria", "GPesoLiquido", "GPesoBruto", "VFrete"
                                               })
        RaiseEvent ColsChanged(Me, New ColsChangedEventArgs With {.ChangedCols = changedCols})
    End Sub

    Sub ItemFiscal(dri As DataRow, dre As DataRow) Implements ICalcs.ItemFiscal
        ItemComercial(dri, dre)
    End Sub

    Function ValorMercadoria(qtde As Decimal, precoVendido As Decimal) As Decimal Implements ICalcs.ValorMercadoria
        ' Math.Round without a mode rounds midpoints to even: with two decimals, 3 × 10.005 =
        ' 30.015 becomes 30.02, and 30.025 also becomes 30.02.
        Return Round(qtde * precoVendido, curDec.Total)
    End Function
    Function PesoLiquido(qtde As Decimal, liquido As Decimal) As Decimal Implements ICalcs.PesoLiquido
        Return Round(qtde * liquido, curDec.Peso)
    End Function
    Function PesoBruto(qtde As Decimal, bruto As Decimal) As Decimal Implements ICalcs.PesoBruto
        Return Round(qtde * bruto, curDec.Peso)
    End Function
    ''' <summary>
    ''' nFrete is a percentage of the merchandise value: 5 on 200.00 gives 10.00.
    ''' </summary>
    Function FreteItem(nFrete As Decimal, vMercadoria As Decimal) As Decimal Implements ICalcs.FreteItem
        Return Round((vMercadoria * nFrete) / 100, curDec.Total)
    End Function
    Function ComissaoItem(nComissao As Decimal, vMercadoria As Decimal) As Decimal Implements ICalcs.ComissaoItem
        Return Round((vMercadoria * nComissao) / 100, curDec.Total)
    End Function

    ''' <summary>
    ''' Copies only the commission percentages that are not null in drc; a null leaves the item's
    ''' current value in place.
    ''' </summary>
    Sub ComissaoItemRegra(dri As DataRow, drc As DataRow) Implements ICalcs.ComissaoItemRegra
        If Not IsDBNull(drc("Comissao")) Then dri("Comissao") = drc("Comissao")
        If Not IsDBNull(drc("ComissaoGerente")) Then dri("Comissaog") = drc("ComissaoGerente")
        If Not IsDBNull(drc("ComissaoPromotor")) Then dri("Comissaop") = drc("ComissaoPromotor")
    End Sub
    ''' <summary>
    ''' Uses VMercadoria and the three percentage columns, so it gives current results only after
    ''' ItemComercial and ComissaoItemRegra have filled them.
    ''' </summary>
    Sub ComissoesItem(dri As DataRow) Implements ICalcs.ComissoesItem
        dri("VComissao") = ComissaoItem(dri("Comissao"), dri("VMercadoria"))
        dri("VComissaog") = ComissaoItem(dri("Comissaog"), dri("VMercadoria"))
        dri("VComissaop") = ComissaoItem(dri("Comissaop"), dri("VMercadoria"))
    End Sub

    ''' <summary>
    ''' Returns ok True only when PrecoVendido has been set; otherwise the row is left unchanged and
    ''' msg holds the reason.
    ''' </summary>
    Function DescontoItemRegra(dri As DataRow, validaMargem As Boolean) As (ok As Boolean, msg As String)
        Dim ret As (ok As Boolean, msg As String) = (False, "")

        ' A null discount counts as zero, which restores the list price.
        Dim Desconto As Decimal = dri.Field(Of Decimal?)("Desconto").GetValueOrDefault

        Select Case True
            Case Desconto = 0
                dri("PrecoVendido") = dri("PrecoVenda")
                ret.ok = True
            Case Desconto >= 100
                ret.msg = "Desconto deve ser inferior a 100%"
            Case Else
                Dim ValorUnitario As Decimal = dri.Field(Of Decimal?)("PrecoVenda").GetValueOrDefault
                Dim Comissao As Decimal = dri.Field(Of Decimal?)("Comissao").GetValueOrDefault
                Dim Limite As Decimal = dri.Field(Of Decimal?)("DescontoLimite").GetValueOrDefault
                Dim FatComissao As Decimal = dri.Field(Of Decimal?)("CoefReducao").GetValueOrDefault

                If FatComissao > 0 Then
                    ' The limit widens by the commission divided by the coefficient:
                    ' DescontoLimite 10, Comissao 5 and CoefReducao 2.5 give 12; a zero or
                    ' negative coefficient keeps the plain limit.
                    Limite = Round(Limite + (Abs(Comissao) / FatComissao), curDec.Comissao, MidpointRounding.AwayFromZero)
                End If

                ' When validaMargem is True the limit is not checked, so any discount under 100 is
                ' applied.
                If Desconto > Limite And Not validaMargem Then
                    ' Only the minimum allowed price is computed, for the message: PrecoVenda 50
                    ' with limit 12 gives 44.00.
                    ValorUnitario = Round(ValorUnitario * (100 - Limite) / 100, curDec.Unitario, MidpointRounding.AwayFromZero)
                    ret.msg = $"Desconto acima do permitido{Chr(13)}Preço Mínimo = R${FormatNumber(ValorUnitario, curDec.Unitario)}"
                Else
                    ' PrecoVenda 50 with Desconto 8 gives 46.00; midpoints round away from zero
                    ' here, unlike the item totals above.
                    Dim nValTotal As Decimal = Round(ValorUnitario - (ValorUnitario * Desconto / 100), curDec.Unitario, MidpointRounding.AwayFromZero)
                    dri("PrecoVendido") = nValTotal
                    ret.ok = True
                End If

        End Select

        Return ret

    End Function

End Class
