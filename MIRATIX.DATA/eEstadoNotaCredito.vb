''' <summary>
''' Credit note state where Anulado is 0 and Activo 1.
''' </summary>
Public Enum eEstadoNotaCredito
    Anulado = 0
    Activo = 1

End Enum
