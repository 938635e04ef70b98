''' <summary>
''' Invoice state where Anulado is 2 and Activo 1.
''' </summary>
Public Enum eEstadoFactura
    Anulado = 2
    Activo = 1

End Enum
