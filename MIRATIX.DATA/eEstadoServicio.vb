''' <summary>
''' Service run outcome, numbered 1 to 4 from Pendiente.
''' </summary>
Public Enum eEstadoServicio
    Pendiente = 1
    EnProceso = 2
    Excepcion = 3
    Satifastorio = 4

End Enum
