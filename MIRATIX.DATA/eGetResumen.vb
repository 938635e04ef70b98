''' <summary>
''' Selects pending summaries to send (1) or tickets awaiting CDR (2).
''' </summary>
Public Enum eGetResumen
    ResumenPendientesEnvio = 1
    TicketsPendientesCDR = 2

End Enum
