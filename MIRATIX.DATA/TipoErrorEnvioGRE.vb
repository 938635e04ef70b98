''' <summary>
''' One error of a GRE send reply.
''' </summary>
Public Class TipoErrorEnvioGRE
    Public Property cod As String
    Public Property msg As String
End Class
