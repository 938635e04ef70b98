''' <summary>
''' Submission states numbered 1 to 8, from FirmarXML through ErrorEnvio.
''' </summary>
Public Enum eEstadoSunat
    FirmarXML = 1
    PendienteEnvio = 2
    Aceptado = 3
    Rechazado = 4
    EnProceso = 5
    ControlInterno = 6
    PendienteCDR = 7
    ErrorEnvio = 8
End Enum
