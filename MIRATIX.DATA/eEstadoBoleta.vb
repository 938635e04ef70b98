''' <summary>
''' Receipt states, where Anulado is 0, unlike eEstadoFactura's 2.
''' </summary>
Public Enum eEstadoBoleta
    Anulado = 0
    Activo = 1

End Enum
