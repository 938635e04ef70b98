''' <summary>
''' One receipt line: a related invoice, its payment and the amount withheld.
''' </summary>
Public Class RetencionItemBE

    Public Property IdRetencionItem As Integer
    Public Property IdRetencion As Integer

    ' Documento relacionado (factura origen)
    Public Property DocRelTipoCodigo As String
    Public Property DocRelNumero As String
    ''' <summary>
    ''' Non-nullable dates here default to Date.MinValue when unset.
    ''' </summary>
    Public Property DocRelFechaEmision As Date
    Public Property DocRelImporteTotal As Decimal
    Public Property DocRelMoneda As String

    ' Pago asociado
    Public Property PagoFecha As Date
    Public Property PagoNumero As String
    Public Property PagoImporte As Decimal
    Public Property PagoMoneda As String

    ' Importe retenido de este pago (en PEN)
    Public Property RetImportePEN As Decimal

    ' Fecha de la retención
    Public Property RetFecha As Date
    ' Neto pagado al proveedor (en PEN)
    Public Property NetoPagadoPEN As Decimal

    ' Información de tipo de cambio
    Public Property TcMonedaOrigen As String
    Public Property TcMonedaDestino As String
    ''' <summary>
    ''' Defaults to zero when no exchange rate is set.
    ''' </summary>
    Public Property TcFactor As Decimal
    Public Property TcFecha As Date?

    ''' <summary>
    ''' Nothing means no display order was assigned.
    ''' </summary>
    Public Property ItemOrden As Integer?

End Class
