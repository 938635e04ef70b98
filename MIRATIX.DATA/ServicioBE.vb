''' <summary>
''' Ties a service to one voucher by type and id, with state, description and registration date.
''' </summary>
Public Class ServicioBE
	Public Property IDServicioComprobante As Integer
	Public Property IDServicio As Integer
	Public Property IDEstado As Integer
	Public Property TipoComprobante As String
	Public Property IDComprobante As Integer
	Public Property Descripcion As String
	Public Property FechaRegistro As Date
End Class
