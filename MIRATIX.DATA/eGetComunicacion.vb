''' <summary>
''' Selects pending communications to send (1) or tickets awaiting CDR (2).
''' </summary>
Public Enum eGetComunicacion
    ComunicacionPendientesEnvio = 1
    TicketsPendientesCDR = 2

End Enum
