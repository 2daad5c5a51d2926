' Plain data holder of public fields; DiasEntrega starts at 1 and every other field at zero or
' False.
Namespace EComercial
    Public Class PVPerson
        Public DiasEntrega As Int32 = 1
        Public VMC As Decimal = 0.00
        Public FormaRateio As Int32 = 0
        Public DIFALDestino As Int32 = 0
        Public VPedido As Decimal = 0.00
        Public ModoInsert As Int32 = 0
        Public PedidoSaldo As Boolean = False
        Public SobTabela As Boolean = False
    End Class
End Namespace
