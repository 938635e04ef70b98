Imports RalroMex.Framework.Helper

Public Class RespuestaSunatBE
    Public Property IDComprobante As Integer
    Public Property CodRespuesta As String
    Public Property CodComprobante As String
    Public Property Descripcion As String
    Public Property DigestValue As String
    ''' <summary>
    ''' The status type comes from the imported RalroMex.Framework.Helper namespace.
    ''' </summary>
    Public Property Estado As eEstadoComprobante2
    Public Property RutaRespuestaSunatXML As String
End Class
