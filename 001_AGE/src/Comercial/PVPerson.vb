' Holds public order settings with starting defaults, such as one delivery day and a zero order
' value.
Imports System.Data.SqlClient
Namespace Comercial
Public Class PVPerson
    Public DiasEntrega As Integer = 1
    Public VMC As Decimal = 0.00
    Public FormaRateio As Integer = 0
    Public DIFALDestino As Integer = 0

    Public VPedido As Decimal = 0.00 'Valor do Pedido

    Public ModoInsert As Integer = 0
    Public PedidoSaldo As Boolean = False
    Public SobTabela As Boolean = False
End Class
End Namespace
