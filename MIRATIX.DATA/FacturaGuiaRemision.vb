''' <summary>
''' Holds three String fields only, so FecEmision carries no Date typing or validation.
''' </summary>
Public Class FacturaGuiaRemision
    Public Property CodTipoDocumentoSunat As String
    Public Property NumCorrelativo As String
    Public Property FecEmision As String
End Class
