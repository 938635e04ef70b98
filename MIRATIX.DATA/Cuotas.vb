''' <summary>
''' Plain data holder with no logic, tying an installment's NumCuota, currency code, Decimal amount
''' and due Date to comprobante keys.
''' </summary>
Public Class Cuotas
    Public Property IdComprobantePago As Integer
    Public Property IdComprobante As Integer
    Public Property TipoComprobante As String
    Public Property NumCuota As Integer
    Public Property CodMoneda As String
    Public Property ImporteCuota As Decimal
    Public Property FecVencimiento As Date
End Class
