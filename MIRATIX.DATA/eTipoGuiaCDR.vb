''' <summary>
''' Selects which table RegistrarCDR updates; any other value is rejected.
''' </summary>
Public Enum eTipoGuiaCDR

    GuiaRemision = 1
    GuiaTransportista = 2

End Enum
