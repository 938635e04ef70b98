''' <summary>
''' Like the other classes, this only holds values; Cantidad and NroOrdenItem are strings, so
''' numeric handling happens outside.
''' </summary>
Public Class GuiaTransportistaItem
    Public Property IdGuiaTransportistaDetalle As Integer
    Public Property IdGuiaTransportista As Integer
    Public Property NroOrdenItem As String
    Public Property CodProducto As String
    ''' <summary>
    ''' Boolean? has three states (True, False, Nothing when unset), despite the Id prefix.
    ''' </summary>
    Public Property IdBienNormalizado As Boolean?
    Public Property CodProductoSunat As String
    Public Property CodPartidaArancelaria As String
    Public Property CodUnidadMedida As String
    Public Property Cantidad As String
    Public Property DescripcionProducto As String
End Class
