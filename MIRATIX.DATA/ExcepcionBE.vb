''' <summary>
''' Carries five plain auto-implemented values, with no logic or validation of its own.
''' </summary>
Public Class ExcepcionBE
    Public Property IDComprobante As Integer
    Public Property Descripcion As String
    Public Property CodigoExcepcion As String
    Public Property IDEstado As Integer
    Public Property FechaHora As DateTime
End Class
