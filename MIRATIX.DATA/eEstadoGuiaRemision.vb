''' <summary>
''' Shipping guide state where Anulado is 2 and Activo 1.
''' </summary>
Public Enum eEstadoGuiaRemision
    Anulado = 2
    Activo = 1

End Enum
