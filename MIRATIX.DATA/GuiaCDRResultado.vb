''' <summary>
''' Holds the values read from one CDR XML file; EsAceptado is true only when CodigoRespuesta is
''' exactly "0", and TieneQR is true when UrlQR is not blank.
''' </summary>
Public Class GuiaCDRResultado

    Public Property CodigoRespuesta As String

    Public Property Descripcion As String

    Public Property UrlQR As String

    Public Property NombreArchivo As String

    Public Property FechaProceso As DateTime

    Public Property Observacion As String

    ReadOnly Property EsAceptado As Boolean
        Get
            Return CodigoRespuesta = "0"
        End Get
    End Property

    ReadOnly Property TieneQR As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(UrlQR)
        End Get
    End Property

End Class
