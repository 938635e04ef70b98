' Holds one withholding voucher as plain properties with no logic: issue data, issuer and supplier
' identity and address, the fiscal regime and rate, totals in PEN, generated file names, process
' states and dates. Its detail lines live in Items as RetencionItemBE objects, each with its own
' IdRetencion, and the list starts empty on construction, so callers can add lines without
' creating it.
Imports System.Collections.Generic

Public Class RetencionBE

    Public Property IdRetencion As Integer

    ' Datos de emisión
    Public Property SerieNumero As String
    Public Property FechaEmision As Date

    ' Emisor (CPE)
    Public Property EmisorRuc As String
    Public Property EmisorTipoDoc As String
    Public Property EmisorNombreComercial As String
    Public Property EmisorRazonSocial As String
    Public Property EmisorUbigeo As String
    Public Property EmisorDireccion As String
    Public Property EmisorUrbanizacion As String
    Public Property EmisorProvincia As String
    Public Property EmisorDepartamento As String
    Public Property EmisorDistrito As String
    Public Property EmisorPais As String

    ' Proveedor
    Public Property ProveedorRuc As String
    Public Property ProveedorTipoDoc As String
    Public Property ProveedorNombreComercial As String
    Public Property ProveedorRazonSocial As String
    Public Property ProveedorUbigeo As String
    Public Property ProveedorDireccion As String
    Public Property ProveedorUrbanizacion As String
    Public Property ProveedorProvincia As String
    Public Property ProveedorDepartamento As String
    Public Property ProveedorDistrito As String
    Public Property ProveedorPais As String
    Public Property ProveedorEmail As String

    ' Datos fiscales de la retención
    Public Property RegimenRetencionCodigo As String
    ''' <summary>
    ''' Stored as given; nothing here checks its range or applies it to the totals.
    ''' </summary>
    Public Property TasaRetencion As Decimal
    Public Property Observaciones As String

    ' Totales en PEN
    Public Property TotalRetenidoPEN As Decimal
    ''' <summary>
    ''' Nothing here recomputes this total or TotalRetenidoPEN from Items.
    ''' </summary>
    Public Property TotalPagadoPEN As Decimal

    ' Archivos
    Public Property XmlNombreArchivo As String
    Public Property XmlNombreArchivoCDR As String
    ''' <summary>
    ''' Nullable, unlike IdRetencion, so each of these three states can be left as Nothing instead
    ''' of a code.
    ''' </summary>
    Public Property IdEstadoSunat As Integer?
    Public Property IdEstadoWeb As Integer?
    Public Property IdEstadoRetencion As Integer?

    ' Fechas de proceso
    Public Property FecSunat As Date?
    Public Property FecRegistro As Date?

    ' Detalle
    Public Property Items As New List(Of RetencionItemBE)

End Class
