''' <summary>
''' Voucher processing outcome, numbered 1 to 4 from Pendiente.
''' </summary>
Public Enum eEstadoComprobante2
    Pendiente = 1
    Aceptado = 2
    Rechazado = 3
    EnProceso = 4

End Enum
