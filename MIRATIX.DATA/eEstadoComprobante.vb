''' <summary>
''' Voucher active or voided flag, with Anulado equal to 0.
''' </summary>
Public Enum eEstadoComprobante
    Anulado = 0
    Activo = 1

End Enum
