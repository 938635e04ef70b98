''' <summary>
''' Holds one carrier transport guide as a plain mutable object with no behaviour of its own. It
''' covers header data, the parties, the start and end points, up to three vehicles and three
''' drivers, the transport flags, and processing results such as file paths, signature values,
''' status codes and timestamps. Every member is an auto-implemented property, so the code that
''' fills or reads the object decides all validation and formatting. Line items live in Detalle.
''' Only CodTipoDocumentoSunat and Detalle get initial values; every other member starts at its
''' type's default.
''' </summary>
Public Class GuiaTransportistaBE
    Public Property IdGuiaTransportista As Integer
    Public Property VersionUbl As String
    Public Property VersionDoc As String
    Public Property NumCorrelativo As String
    ''' <summary>
    ''' Issue date and time are kept as strings, so nothing here parses or checks them, and the
    ''' stored format is whatever the caller writes.
    ''' </summary>
    Public Property FechaEmision As String
    Public Property HoraEmision As String
    ''' <summary>
    ''' Each new instance starts with "31", and an object initializer or a later assignment can
    ''' overwrite it.
    ''' </summary>
    Public Property CodTipoDocumentoSunat As String = "31"
    Public Property ObsGuiaTransportista As String
    Public Property CodTipoDocumentoIdentidadTransportista As String
    Public Property NumDocumentoIdentidadTransportista As String
    Public Property RazonSocialTransportista As String
    Public Property NumRegistroMtcTransportista As String
    Public Property CodEntidadAutorizacionTransportista As String
    Public Property NumAutorizacionTransportista As String
    Public Property CodTipoDocumentoRelacionado As String
    Public Property NumDocumentoRelacionado As String
    Public Property NombreDocumentoRelacionado As String
    Public Property RucEmisorDocumentoRelacionado As String
    Public Property CodTipoDocumentoIdentidadRemitente As String
    Public Property NumDocumentoIdentidadRemitente As String
    Public Property RazonSocialRemitente As String
    Public Property CodTipoDocumentoIdentidadDestinatario As String
    Public Property NumDocumentoIdentidadDestinatario As String
    Public Property RazonSocialDestinatario As String
    Public Property EmailDestinatario As String
    Public Property UbigeoPuntoPartida As String
    Public Property DireccionPuntoPartida As String
    Public Property GeoReferenciaLongitudPuntoPartida As String
    Public Property GeoReferenciaLatitudPuntoPartida As String
    Public Property UbigeoPuntoLlegada As String
    Public Property DireccionPuntoLlegada As String
    Public Property GeoReferenciaLongitudPuntoLlegada As String
    Public Property GeoReferenciaLatitudPuntoLlegada As String
    Public Property NumPlacaVehiculoPrincipal As String
    Public Property NumTarjetaCirculacionVehiculoPrincipal As String
    Public Property CodEntidadAutorizacionVehiculoPrincipal As String
    Public Property NumAutorizacionVehiculoPrincipal As String
    ''' <summary>
    ''' The vehicle and driver data is flattened into fixed Principal, SecundarioUno and
    ''' SecundarioDos groups rather than a collection, so holding a fourth vehicle or driver means
    ''' adding properties.
    ''' </summary>
    Public Property NumPlacaVehiculoSecundarioUno As String
    Public Property NumTarjetaCirculacionVehiculoSecundarioUno As String
    Public Property CodEntidadAutorizacionVehiculoSecundarioUno As String
    Public Property NumAutorizacionVehiculoSecundarioUno As String
    Public Property NumPlacaVehiculoSecundarioDos As String
    Public Property NumTarjetaCirculacionVehiculoSecundarioDos As String
    Public Property CodEntidadAutorizacionVehiculoSecundarioDos As String
    Public Property NumAutorizacionVehiculoSecundarioDos As String
    Public Property CodTipoDocumentoIdentidadConductorPrincipal As String
    Public Property NumDocumentoIdentidadConductorPrincipal As String
    Public Property NombreConductorPrincipal As String
    Public Property ApellidosConductorPrincipal As String
    Public Property NumLicenciaConductorPrincipal As String
    Public Property CodTipoDocumentoIdentidadConductorSecundarioUno As String
    Public Property NumDocumentoIdentidadConductorSecundarioUno As String
    Public Property NombreConductorSecundarioUno As String
    Public Property ApellidosConductorSecundarioUno As String
    Public Property NumLicenciaConductorSecundarioUno As String
    Public Property CodTipoDocumentoIdentidadConductorSecundarioDos As String
    Public Property NumDocumentoIdentidadConductorSecundarioDos As String
    Public Property NombreConductorSecundarioDos As String
    Public Property NumLicenciaConductorSecundarioDos As String
    Public Property ApellidosConductorSecundarioDos As String
    Public Property FechaInicioTraslado As String
    Public Property CodUnidadMedidaPesoBruto As String
    ''' <summary>
    ''' As a non-nullable Decimal, PesoBruto reads 0 when never set, so an unset weight looks the
    ''' same as a zero weight. TotalBultos, by contrast, is a string.
    ''' </summary>
    Public Property PesoBruto As Decimal
    Public Property TotalBultos As String
    ''' <summary>
    ''' These flags are nullable, so Nothing ("not stated") stays distinct from False. Callers must
    ''' handle all three states when they read them.
    ''' </summary>
    Public Property IdTrasladoTotalBienes As Boolean?
    Public Property IdRetornoEnvasesVacios As Boolean?
    Public Property IdRetornoVehiculoVacio As Boolean?
    Public Property IdTransbordoProgramado As Boolean?
    Public Property IdTransporteSubContratado As Boolean?
    Public Property CodTipoDocumentoIdentidadSubContratador As String
    Public Property NumDocumentoIdentidadSubContratador As String
    Public Property RazonSocialSubContratador As String
    Public Property TipoFletePagado As String
    Public Property CodTipoDocumentoIdentidadTercero As String
    Public Property NumDocumentoIdentidadTercero As String
    Public Property RazonSocialTercero As String
    Public Property CodMotivoTraslado As String
    Public Property DesMotivoTraslado As String
    Public Property CodTipoMedioTransporte As String
    Public Property CodigoRespuesta As String
    Public Property Observacion As String
    ''' <summary>
    ''' The three integer state fields default to 0 when unset, so 0 cannot be told apart from an
    ''' explicitly assigned zero.
    ''' </summary>
    Public Property Estado As Integer
    Public Property EstadoGuiaTransportista As Integer
    Public Property EstadoWeb As Integer
    Public Property ValorFirma As String
    Public Property DigestValue As String
    Public Property ArchivoXml As String
    Public Property RutaRespuestaSunatXML As String
    Public Property RutaComprobanteXML As String
    Public Property RutaComprobanteZIP As String
    Public Property RutaComprobantePDF As String
    Public Property RutaRespuestaSunatZIP As String
    Public Property SerieComprobante As String
    ''' <summary>
    ''' The numeric part is an Integer, unlike the string NumCorrelativo, so leading zeros are not
    ''' kept here.
    ''' </summary>
    Public Property NumeroComprobante As Integer
    Public Property Maquina As String
    Public Property IdUsuario As Integer
    ''' <summary>
    ''' FechaHoraSistemaExterno and FechaRegistro are non-nullable and default to Date.MinValue when
    ''' unset. The Sunat, Web and ticket timestamps are nullable and can stay Nothing until those
    ''' steps occur.
    ''' </summary>
    Public Property FechaHoraSistemaExterno As Date
    Public Property FechaHoraSunat As Date?
    Public Property FechaHoraWeb As Date?
    Public Property FechaRegistro As Date
    Public Property NroTicket As String
    Public Property FechaHoraTicket As Date?

    ''' <summary>
    ''' Each instance builds its own empty list, so items can be added right away without a null
    ''' check. The setter is public, though, so a caller can still replace the list or set it to
    ''' Nothing.
    ''' </summary>
    Public Property Detalle As List(Of GuiaTransportistaItem) = New List(Of GuiaTransportistaItem)
End Class
