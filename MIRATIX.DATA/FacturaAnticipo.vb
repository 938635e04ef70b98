''' <summary>
''' Carries no logic: it links IDAnticipo to IDFactura and holds three Decimal totals, each set
''' independently, while FecComprobante is kept as a String rather than a Date.
''' </summary>
Public Class FacturaAnticipo
    Public Property IDAnticipo As Integer
    Public Property IDFactura As Integer
    Public Property CodCatalogo12 As String
    Public Property NumComprobante As String
    Public Property TotalVentaConImpuesto As Decimal
    Public Property TotalVentaSinImpuesto As Decimal
    Public Property TotalVentaSoloImpuesto As Decimal
    Public Property FecComprobante As String
    Public Property CodCatalogo53 As String
End Class
