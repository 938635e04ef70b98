''' <summary>
''' Voucher document kinds numbered 1 to 9, Factura first.
''' </summary>
Public Enum eTipoComprobante
    Factura = 1
    Boleta = 2
    NotaCredito = 3
    NotaDebito = 4
    Resumen = 5
    ComunicacionBaja = 6
    GuiaRemision = 7
    GuiaTransportista = 8
    Retencion = 9

End Enum
