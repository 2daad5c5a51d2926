' Declares a calculation contract made of subs that work on item DataRows and functions that
' derive a Decimal from two Decimal inputs.
Imports System.Data

Public Interface ICalcs
    ''' <summary>
    ''' These subs return nothing, so their effects reach callers only through the DataRows passed
    ''' in or other shared state.
    ''' </summary>
    Sub ItemComercial(dri As DataRow, dre As DataRow)
    Sub ItemFiscal(dri As DataRow, dre As DataRow)
    Function ValorMercadoria(qtde As Decimal, precoVendido As Decimal) As Decimal
    Function PesoLiquido(qtde As Decimal, liquido As Decimal) As Decimal
    Function PesoBruto(qtde As Decimal, bruto As Decimal) As Decimal
    Function FreteItem(nFrete As Decimal, vMercadoria As Decimal) As Decimal
    Function ComissaoItem(nComissao As Decimal, vMercadoria As Decimal) As Decimal
    Sub ComissaoItemRegra(dri As DataRow, drc As DataRow)
    Sub ComissoesItem(dri As DataRow)
End Interface
