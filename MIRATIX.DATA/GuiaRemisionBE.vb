''' <summary>
''' Holds values only: every member is an auto-property with no validation, so quantities and dates
''' such as PesoBruto, TotalBultos and FecEmision stay strings, and any formatting or parsing is
''' left to the code that fills or reads them.
''' </summary>
Public Class GuiaRemisionBE
    Public Property IdGuiaRemision As Integer
    Public Property FecEmision As String
    Public Property HoraEmision As String
    ''' <summary>
    ''' The initializer runs at construction, so each new instance starts with "09"; a caller or
    ''' object initializer that sets the property replaces it.
    ''' </summary>
    Public Property CodTipoDocumentoSunat As String = "09"
    Public Property NumCorrelativo As String
    Public Property CodTipoDocIdentidadDestinatario As String
    Public Property NumDocIdentidadDestinatario As String
    Public Property RazonSocialDestinatario As String
    Public Property EmailDestinatario As String
    Public Property ObsGuiaRemision As String
    Public Property CodTipoDocumentoBajaSunat As String
    Public Property NumDocumentoBaja As String
    Public Property CodTipoDocumentoRelacionado As String
    Public Property NumDocumentoRelacionado As String
    Public Property CodDocIdentidadTercero As String
    Public Property NumDocIdentidadTercero As String
    Public Property RazonSocialTercero As String
    Public Property CodMotivoTraslado As String
    Public Property DesMotivoTraslado As String
    Public Property CodUnidadMedidaPesoBruto As String
    Public Property PesoBruto As String
    Public Property TotalBultos As String
    Public Property CodTipoMedioTransporte As String
    Public Property FecInicioTraslado As String
    Public Property CodTipoDocIdentidadTransportista As String
    Public Property NumDocIdentidadTransportista As String
    Public Property RazonSocialTransportista As String
    Public Property DesPlacaVehiculo As String
    Public Property CodDocIdentidadConductor As String
    Public Property NumDocIdentidadConductor As String
    Public Property UbigeoPuntoLlegada As String
    Public Property DireccionPuntoLlegada As String
    Public Property DesPlacaVehiculoPrincipal As String
    Public Property UbigeoPuntoPartida As String
    Public Property DireccionPuntoPartida As String
    Public Property CodAeropuertoDesembarque As String

    Public Property VersionUbl As String
    Public Property VersionDoc As String
    Public Property CodigoRespuesta As String
    Public Property Observacion As String
    ''' <summary>
    ''' Estado, EstadoGuiaRemision and EstadoWeb are plain Integers that read 0 until assigned, and
    ''' the class puts no limits on their values.
    ''' </summary>
    Public Property Estado As Integer
    Public Property EstadoGuiaRemision As Integer
    Public Property EstadoWeb As Integer
    Public Property ValorFirma As String
    Public Property DigestValue As String
    Public Property ArchivoXml As String
    Public Property RutaComprobanteXML As String
    Public Property RutaComprobanteZIP As String
    Public Property RutaComprobantePDF As String
    Public Property RutaRespuestaSunatXML As String
    Public Property RutaRespuestaSunatZIP As String
    Public Property SerieComprobante As String
    ''' <summary>
    ''' NumeroComprobante is an Integer while SerieComprobante and NumCorrelativo are strings, so
    ''' leading zeros are lost here: "00000123" parsed into it becomes 123.
    ''' </summary>
    Public Property NumeroComprobante As Integer
    Public Property Maquina As String
    Public Property IdUsuario As Integer
    ''' <summary>
    ''' FechaHoraSistemaExterno and FechaRegistro are non-nullable Dates that read Date.MinValue
    ''' until assigned, unlike the nullable Date? fields below.
    ''' </summary>
    Public Property FechaHoraSistemaExterno As Date
    ''' <summary>
    ''' As a Date?, Nothing means no value has been set, which a non-nullable Date cannot express.
    ''' </summary>
    Public Property FechaHoraSunat As Date?
    Public Property FechaHoraWeb As Date?
    Public Property FechaRegistro As Date
    ''' <summary>
    ''' The list is created with the instance, so items can be added at once; the public setter can
    ''' still replace it or set it to Nothing.
    ''' </summary>
    Public Property Detalle As New List(Of GuiaRemisionItem)
    Public Property NombreConductor As String
    Public Property NroLicenciaConductor As String
    Public Property NroTicket As String
    Public Property FechaHoraTicket As Date?

    Public Property CodEstablecimientoOrigen As String
    Public Property CodEstablecimientoDestino As String
    Public Property NomDepartamentoOrigen As String
    Public Property NomProvinciaOrigen As String
    Public Property NomDistritoOrigen As String
    Public Property FecEntregaTransportista As String

End Class
