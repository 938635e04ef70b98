''' <summary>
''' Holds one detail line (product code, unit, quantity as text, description), tied to its parent
''' record by IdGuiaRemision.
''' </summary>
Public Class GuiaRemisionItem
    Public Property IdGuiaRemisionDetalle As Integer
    Public Property IdGuiaRemision As Integer
    Public Property NroOrdenItem As String
    Public Property CodProducto As String
    Public Property CodUnidadMedida As String
    Public Property Cantidad As String
    Public Property DescripcionProducto As String

End Class
