''' <summary>
''' Service task kinds, numbered 1 to 6 from CrearXMLFirmar.
''' </summary>
Public Enum eServicio
    CrearXMLFirmar = 1
    EnviarSunat = 2
    EnviarWeb = 3
    EnviarCorreo = 4
    ImprimirComprobante = 5
    Alertas = 6

End Enum
