-- MariaDB schema behind the SQL Server stand-in: databases, login, tables and the procedures the code calls.
-- Dates that the code writes verbatim into UBL XML are returned as text (YYYY-MM-DD, HH:MM:SS).
-- Update procedures end with their UPDATE, so the call reports the rows found for the id (1 or 0).

DROP DATABASE IF EXISTS MIRATIX_DATA;
DROP DATABASE IF EXISTS CE_DATA;
CREATE DATABASE MIRATIX_DATA CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE DATABASE CE_DATA CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;

CREATE USER IF NOT EXISTS 'miratix'@'localhost' IDENTIFIED BY 'miratix';
CREATE USER IF NOT EXISTS 'miratix'@'127.0.0.1' IDENTIFIED BY 'miratix';
CREATE USER IF NOT EXISTS 'miratix'@'%' IDENTIFIED BY 'miratix';
ALTER USER 'miratix'@'localhost' IDENTIFIED BY 'miratix';
ALTER USER 'miratix'@'127.0.0.1' IDENTIFIED BY 'miratix';
ALTER USER 'miratix'@'%' IDENTIFIED BY 'miratix';
GRANT ALL PRIVILEGES ON MIRATIX_DATA.* TO 'miratix'@'localhost', 'miratix'@'127.0.0.1', 'miratix'@'%';
GRANT ALL PRIVILEGES ON CE_DATA.* TO 'miratix'@'localhost', 'miratix'@'127.0.0.1', 'miratix'@'%';
FLUSH PRIVILEGES;

-- =====================================================================
-- MIRATIX_DATA: tables
-- =====================================================================
USE MIRATIX_DATA;

CREATE TABLE miratix_emisor (
  IdEmisor INT NOT NULL PRIMARY KEY,
  NumeroRUC VARCHAR(11) NOT NULL,
  RazonSocial VARCHAR(250) NOT NULL,
  TokenId VARCHAR(2000) NULL,
  CodigoLocal VARCHAR(10) NULL,
  CodigoUbigeo CHAR(6) NULL,
  NombreDepartamento VARCHAR(50) NULL,
  NombreProvincia VARCHAR(50) NULL,
  NombreDistrito VARCHAR(50) NULL,
  NombreDireccion VARCHAR(250) NULL,
  ConexionStorageCloud VARCHAR(1000) NULL,
  RutaCertificado VARCHAR(500) NULL,
  ClaveCertificado VARCHAR(100) NULL
);

CREATE TABLE miratix_sistema (
  IdSistema INT NOT NULL PRIMARY KEY,
  RutaCarpetaSUNAT VARCHAR(500) NOT NULL
);

CREATE TABLE miratix_intervalo_envio (
  IdIntervaloEnvio INT NOT NULL PRIMARY KEY,
  IdServicio INT NOT NULL,
  IntervaloMinutos INT NOT NULL
);

CREATE TABLE miratix_proveedor_electronico (
  IdProveedor INT NOT NULL PRIMARY KEY,
  DesProveedor VARCHAR(100) NOT NULL,
  IsFE TINYINT(1) NOT NULL DEFAULT 0,
  IsGRE TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE miratix_guia_remision (
  IdGuiaRemision INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  FecEmision DATE NOT NULL,
  HoraEmision TIME NOT NULL,
  CodTipoDocumentoSunat CHAR(2) NOT NULL DEFAULT '09',
  NumCorrelativo VARCHAR(13) NOT NULL,
  CodTipoDocIdentidadDestinatario VARCHAR(2) NULL,
  NumDocIdentidadDestinatario VARCHAR(15) NULL,
  RazonSocialDestinatario VARCHAR(250) NULL,
  EmailDestinatario VARCHAR(200) NULL,
  ObsGuiaRemision VARCHAR(500) NULL,
  CodTipoDocumentoBajaSunat VARCHAR(2) NULL,
  NumDocumentoBaja VARCHAR(20) NULL,
  CodTipoDocumentoRelacionado VARCHAR(2) NULL,
  NumDocumentoRelacionado VARCHAR(30) NULL,
  CodDocIdentidadTercero VARCHAR(2) NULL,
  NumDocIdentidadTercero VARCHAR(15) NULL,
  RazonSocialTercero VARCHAR(250) NULL,
  CodMotivoTraslado VARCHAR(2) NULL,
  DesMotivoTraslado VARCHAR(250) NULL,
  CodUnidadMedidaPesoBruto VARCHAR(3) NULL,
  PesoBruto DECIMAL(12,2) NOT NULL DEFAULT 0,
  TotalBultos INT NULL,
  CodTipoMedioTransporte VARCHAR(2) NULL,
  FecInicioTraslado DATE NULL,
  CodTipoDocIdentidadTransportista VARCHAR(2) NULL,
  NumDocIdentidadTransportista VARCHAR(15) NULL,
  RazonSocialTransportista VARCHAR(250) NULL,
  DesPlacaVehiculo VARCHAR(10) NULL,
  CodDocIdentidadConductor VARCHAR(2) NULL,
  NumDocIdentidadConductor VARCHAR(15) NULL,
  UbigeoPuntoLlegada CHAR(6) NULL,
  DireccionPuntoLlegada VARCHAR(250) NULL,
  DesPlacaVehiculoPrincipal VARCHAR(10) NULL,
  UbigeoPuntoPartida CHAR(6) NULL,
  DireccionPuntoPartida VARCHAR(250) NULL,
  CodAeropuertoDesembarque VARCHAR(10) NULL,
  VersionUbl VARCHAR(5) NOT NULL DEFAULT '2.1',
  VersionDoc VARCHAR(5) NOT NULL DEFAULT '2.0',
  CodigoRespuesta VARCHAR(4) NULL,
  Observacion TEXT NULL,
  Estado INT NOT NULL DEFAULT 1,
  EstadoGuiaRemision INT NOT NULL DEFAULT 1,
  EstadoWeb INT NOT NULL DEFAULT 1,
  ValorFirma VARCHAR(500) NULL,
  DigestValue VARCHAR(500) NULL,
  ArchivoXml VARCHAR(500) NULL,
  RutaRespuestaSunatXML VARCHAR(500) NULL,
  Maquina VARCHAR(50) NULL,
  IdUsuario INT NOT NULL DEFAULT 1,
  FechaHoraSistemaExterno DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  FechaHoraSunat DATETIME NULL,
  FechaHoraWeb DATETIME NULL,
  FechaRegistro DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  NombreConductor VARCHAR(250) NULL,
  NroLicenciaConductor VARCHAR(20) NULL,
  NroTicket VARCHAR(50) NULL,
  FechaHoraTicket DATETIME NULL,
  CodEstablecimientoOrigen VARCHAR(4) NULL,
  CodEstablecimientoDestino VARCHAR(4) NULL,
  NomDepartamentoOrigen VARCHAR(50) NULL,
  NomProvinciaOrigen VARCHAR(50) NULL,
  NomDistritoOrigen VARCHAR(50) NULL,
  FecEntregaTransportista DATE NULL,
  CodigoExcepcion VARCHAR(4) NULL,
  DescripcionExcepcion TEXT NULL,
  FechaHoraExcepcion DATETIME NULL,
  CdrCodigoRespuesta VARCHAR(10) NULL,
  CdrDescripcion TEXT NULL,
  CdrUrlQr VARCHAR(1000) NULL,
  CdrNombreArchivo VARCHAR(250) NULL,
  CdrFechaProceso DATETIME NULL,
  CdrObservacion TEXT NULL,
  UNIQUE KEY uq_guia_remision_numero (NumCorrelativo),
  KEY ix_guia_remision_fecha (FecEmision)
);

CREATE TABLE miratix_guia_remision_detalle (
  IdGuiaRemisionDetalle INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IdGuiaRemision INT NOT NULL,
  NroOrdenItem INT NOT NULL,
  CodProducto VARCHAR(30) NULL,
  CodUnidadMedida VARCHAR(3) NOT NULL,
  Cantidad DECIMAL(12,2) NOT NULL,
  DescripcionProducto VARCHAR(500) NOT NULL,
  CONSTRAINT fk_guia_remision_detalle FOREIGN KEY (IdGuiaRemision) REFERENCES miratix_guia_remision (IdGuiaRemision)
);

CREATE TABLE miratix_guia_transportista (
  IdGuiaTransportista INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  VersionUbl VARCHAR(5) NOT NULL DEFAULT '2.1',
  VersionDoc VARCHAR(5) NOT NULL DEFAULT '2.0',
  NumCorrelativo VARCHAR(13) NOT NULL,
  FechaEmision DATE NOT NULL,
  HoraEmision TIME NOT NULL,
  CodTipoDocumentoSunat CHAR(2) NOT NULL DEFAULT '31',
  ObsGuiaTransportista VARCHAR(500) NULL,
  CodTipoDocumentoIdentidadTransportista VARCHAR(2) NULL,
  NumDocumentoIdentidadTransportista VARCHAR(15) NULL,
  RazonSocialTransportista VARCHAR(250) NULL,
  EmailDestinatario VARCHAR(200) NULL,
  NumRegistroMtcTransportista VARCHAR(20) NULL,
  CodEntidadAutorizacionTransportista VARCHAR(2) NULL,
  NumAutorizacionTransportista VARCHAR(50) NULL,
  CodTipoDocumentoRelacionado VARCHAR(2) NULL,
  NumDocumentoRelacionado VARCHAR(30) NULL,
  NombreDocumentoRelacionado VARCHAR(100) NULL,
  RucEmisorDocumentoRelacionado VARCHAR(11) NULL,
  CodTipoDocumentoIdentidadRemitente VARCHAR(2) NULL,
  NumDocumentoIdentidadRemitente VARCHAR(15) NULL,
  RazonSocialRemitente VARCHAR(250) NULL,
  CodTipoDocumentoIdentidadDestinatario VARCHAR(2) NULL,
  NumDocumentoIdentidadDestinatario VARCHAR(15) NULL,
  RazonSocialDestinatario VARCHAR(250) NULL,
  UbigeoPuntoPartida CHAR(6) NULL,
  DireccionPuntoPartida VARCHAR(250) NULL,
  GeoReferenciaLongitudPuntoPartida VARCHAR(20) NULL,
  GeoReferenciaLatitudPuntoPartida VARCHAR(20) NULL,
  UbigeoPuntoLlegada CHAR(6) NULL,
  DireccionPuntoLlegada VARCHAR(250) NULL,
  GeoReferenciaLongitudPuntoLlegada VARCHAR(20) NULL,
  GeoReferenciaLatitudPuntoLlegada VARCHAR(20) NULL,
  NumPlacaVehiculoPrincipal VARCHAR(10) NULL,
  NumTarjetaCirculacionVehiculoPrincipal VARCHAR(20) NULL,
  CodEntidadAutorizacionVehiculoPrincipal VARCHAR(2) NULL,
  NumAutorizacionVehiculoPrincipal VARCHAR(50) NULL,
  NumPlacaVehiculoSecundarioUno VARCHAR(10) NULL,
  NumTarjetaCirculacionVehiculoSecundarioUno VARCHAR(20) NULL,
  CodEntidadAutorizacionVehiculoSecundarioUno VARCHAR(2) NULL,
  NumAutorizacionVehiculoSecundarioUno VARCHAR(50) NULL,
  NumPlacaVehiculoSecundarioDos VARCHAR(10) NULL,
  NumTarjetaCirculacionVehiculoSecundarioDos VARCHAR(20) NULL,
  CodEntidadAutorizacionVehiculoSecundarioDos VARCHAR(2) NULL,
  NumAutorizacionVehiculoSecundarioDos VARCHAR(50) NULL,
  CodTipoDocumentoIdentidadConductorPrincipal VARCHAR(2) NULL,
  NumDocumentoIdentidadConductorPrincipal VARCHAR(15) NULL,
  NombreConductorPrincipal VARCHAR(100) NULL,
  ApellidosConductorPrincipal VARCHAR(100) NULL,
  NumLicenciaConductorPrincipal VARCHAR(20) NULL,
  CodTipoDocumentoIdentidadConductorSecundarioUno VARCHAR(2) NULL,
  NumDocumentoIdentidadConductorSecundarioUno VARCHAR(15) NULL,
  NombreConductorSecundarioUno VARCHAR(100) NULL,
  ApellidosConductorSecundarioUno VARCHAR(100) NULL,
  NumLicenciaConductorSecundarioUno VARCHAR(20) NULL,
  CodTipoDocumentoIdentidadConductorSecundarioDos VARCHAR(2) NULL,
  NumDocumentoIdentidadConductorSecundarioDos VARCHAR(15) NULL,
  NombreConductorSecundarioDos VARCHAR(100) NULL,
  ApellidosConductorSecundarioDos VARCHAR(100) NULL,
  NumLicenciaConductorSecundarioDos VARCHAR(20) NULL,
  FechaInicioTraslado DATE NULL,
  CodUnidadMedidaPesoBruto VARCHAR(3) NULL,
  PesoBruto DECIMAL(12,2) NOT NULL DEFAULT 0,
  TotalBultos INT NULL,
  IdTrasladoTotalBienes TINYINT(1) NULL,
  IdRetornoEnvasesVacios TINYINT(1) NULL,
  IdRetornoVehiculoVacio TINYINT(1) NULL,
  IdTransbordoProgramado TINYINT(1) NULL,
  IdTransporteSubContratado TINYINT(1) NULL,
  CodTipoDocumentoIdentidadSubContratador VARCHAR(2) NULL,
  NumDocumentoIdentidadSubContratador VARCHAR(15) NULL,
  RazonSocialSubContratador VARCHAR(250) NULL,
  TipoFletePagado VARCHAR(60) NULL,
  CodTipoDocumentoIdentidadTercero VARCHAR(2) NULL,
  NumDocumentoIdentidadTercero VARCHAR(15) NULL,
  RazonSocialTercero VARCHAR(250) NULL,
  CodMotivoTraslado VARCHAR(2) NULL,
  DesMotivoTraslado VARCHAR(250) NULL,
  CodTipoMedioTransporte VARCHAR(2) NULL,
  CodigoRespuesta VARCHAR(4) NULL,
  Observacion TEXT NULL,
  Estado INT NOT NULL DEFAULT 1,
  EstadoGuiaTransportista INT NOT NULL DEFAULT 1,
  EstadoWeb INT NOT NULL DEFAULT 1,
  ValorFirma VARCHAR(500) NULL,
  DigestValue VARCHAR(500) NULL,
  ArchivoXml VARCHAR(500) NULL,
  RutaRespuestaSunatXML VARCHAR(500) NULL,
  Maquina VARCHAR(50) NULL,
  IdUsuario INT NOT NULL DEFAULT 1,
  FechaHoraSistemaExterno DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  FechaHoraSunat DATETIME NULL,
  FechaHoraWeb DATETIME NULL,
  FechaRegistro DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  NroTicket VARCHAR(50) NULL,
  FechaHoraTicket DATETIME NULL,
  CodigoExcepcion VARCHAR(4) NULL,
  DescripcionExcepcion TEXT NULL,
  FechaHoraExcepcion DATETIME NULL,
  CdrCodigoRespuesta VARCHAR(10) NULL,
  CdrDescripcion TEXT NULL,
  CdrUrlQr VARCHAR(1000) NULL,
  CdrNombreArchivo VARCHAR(250) NULL,
  CdrFechaProceso DATETIME NULL,
  CdrObservacion TEXT NULL,
  UNIQUE KEY uq_guia_transportista_numero (NumCorrelativo),
  KEY ix_guia_transportista_fecha (FechaEmision)
);

CREATE TABLE miratix_guia_transportista_detalle (
  IdGuiaTransportistaDetalle INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IdGuiaTransportista INT NOT NULL,
  NroOrdenItem INT NOT NULL,
  CodProducto VARCHAR(30) NULL,
  IdBienNormalizado TINYINT(1) NULL,
  CodProductoSunat VARCHAR(20) NULL,
  CodPartidaArancelaria VARCHAR(20) NULL,
  CodUnidadMedida VARCHAR(3) NOT NULL,
  Cantidad DECIMAL(12,2) NOT NULL,
  DescripcionProducto VARCHAR(500) NOT NULL,
  CONSTRAINT fk_guia_transportista_detalle FOREIGN KEY (IdGuiaTransportista) REFERENCES miratix_guia_transportista (IdGuiaTransportista)
);

CREATE TABLE miratix_nota_debito (
  IdNotaDebito INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  FecEmisionNotaDebito DATE NOT NULL,
  HoraEmisionNotaDebito TIME NOT NULL,
  CodTipoDocumentoSunat CHAR(2) NOT NULL DEFAULT '08',
  NumCorrelativo VARCHAR(13) NOT NULL,
  CodMonedaNotaDebito CHAR(3) NOT NULL DEFAULT 'PEN',
  CodTipoNotaDebito VARCHAR(2) NOT NULL,
  DesTipoNotaDebito VARCHAR(250) NULL,
  DesMotivoNotaDebito VARCHAR(500) NULL,
  CodTipoComprobanteReferencia VARCHAR(2) NOT NULL,
  NroComprobanteReferencia VARCHAR(13) NOT NULL,
  CodGuiaReferencia VARCHAR(2) NULL,
  SerieNroGuiaReferencia VARCHAR(20) NULL,
  CodTipoDocumentoAdicional VARCHAR(2) NULL,
  SerieNroDocumentoAdicional VARCHAR(30) NULL,
  CodTipoDocIdentidadAdquiriente VARCHAR(2) NULL,
  NumDocIdentidadAdquiriente VARCHAR(15) NULL,
  RazonSocialAdquiriente VARCHAR(250) NULL,
  EmailAdquiriente VARCHAR(200) NULL,
  DireccionAdquiriente VARCHAR(250) NULL,
  CodVentasGravadas VARCHAR(4) NULL,
  TotalVentasGravadas DECIMAL(12,2) NOT NULL DEFAULT 0,
  CodVentasInafectas VARCHAR(4) NULL,
  TotalVentasInafectas DECIMAL(12,2) NOT NULL DEFAULT 0,
  CodVentasExoneradas VARCHAR(4) NULL,
  TotalVentasExoneradas DECIMAL(12,2) NOT NULL DEFAULT 0,
  TotalIgvNotaDebito DECIMAL(12,2) NOT NULL DEFAULT 0,
  CodTributoIgv VARCHAR(4) NULL,
  CodTributoInternacionalIgv VARCHAR(3) NULL,
  NomTributoIgv VARCHAR(10) NULL,
  TotalIsc DECIMAL(12,2) NOT NULL DEFAULT 0,
  CodTributoIsc VARCHAR(4) NULL,
  CodTributoInternacionalIsc VARCHAR(3) NULL,
  NomTributoIsc VARCHAR(10) NULL,
  TotalOtrosTributos DECIMAL(12,2) NOT NULL DEFAULT 0,
  CodOtrosTributos VARCHAR(4) NULL,
  CodInternacionalOtrosTributos VARCHAR(3) NULL,
  NomOtrosTributos VARCHAR(10) NULL,
  TotalOtrosCargos DECIMAL(12,2) NOT NULL DEFAULT 0,
  CodTotalDescuentos VARCHAR(4) NULL,
  TotalDescuentos DECIMAL(12,2) NOT NULL DEFAULT 0,
  ImporteTotalNotaDebito DECIMAL(12,2) NOT NULL DEFAULT 0,
  PorcIgvNotaDebito DECIMAL(5,2) NOT NULL DEFAULT 18.00,
  CodLeyendaNotaDebito VARCHAR(4) NULL,
  DesLeyendaNotaDebito VARCHAR(250) NULL,
  VersionUbl VARCHAR(5) NOT NULL DEFAULT '2.1',
  VersionDoc VARCHAR(5) NOT NULL DEFAULT '2.0',
  CodigoRespuesta VARCHAR(4) NULL,
  Observacion TEXT NULL,
  Estado INT NOT NULL DEFAULT 1,
  EstadoNotaDebito INT NOT NULL DEFAULT 1,
  EstadoWeb INT NOT NULL DEFAULT 1,
  DigestValue VARCHAR(500) NULL,
  ArchivoXml VARCHAR(500) NULL,
  RutaRespuestaSunatXml VARCHAR(500) NULL,
  Maquina VARCHAR(50) NULL,
  IdUsuario INT NOT NULL DEFAULT 1,
  FechaHoraSistemaExterno DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  FechaHoraSunat DATETIME NULL,
  FechaHoraWeb DATETIME NULL,
  FechaRegistro DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  CodTipoTributo_C05 VARCHAR(4) NULL,
  CodigoExcepcion VARCHAR(4) NULL,
  DescripcionExcepcion TEXT NULL,
  FechaHoraExcepcion DATETIME NULL,
  UNIQUE KEY uq_nota_debito_numero (NumCorrelativo),
  KEY ix_nota_debito_fecha (FecEmisionNotaDebito)
);

CREATE TABLE miratix_nota_debito_detalle (
  IdNotaDebitoDetalle INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IdNotaDebito INT NOT NULL,
  NumOrdenItem INT NOT NULL,
  CodUnidadMedida VARCHAR(3) NOT NULL,
  Cantidad DECIMAL(12,2) NOT NULL,
  CodProducto VARCHAR(30) NULL,
  Descripcion VARCHAR(500) NOT NULL,
  TipoPrecio VARCHAR(2) NOT NULL DEFAULT '01',
  ValorUnitario DECIMAL(12,2) NOT NULL DEFAULT 0,
  PrecioUnitario DECIMAL(12,2) NOT NULL DEFAULT 0,
  TipoAfectacion VARCHAR(2) NOT NULL DEFAULT '10',
  CodTributoIgv VARCHAR(4) NULL,
  CodTributoInternacionalIgv VARCHAR(3) NULL,
  NomTributoIgv VARCHAR(10) NULL,
  ValorIgv DECIMAL(12,2) NOT NULL DEFAULT 0,
  TotalIgv DECIMAL(12,2) NOT NULL DEFAULT 0,
  CodTributoIsc VARCHAR(4) NULL,
  CodTributoInternacionalIsc VARCHAR(3) NULL,
  NomTributoIsc VARCHAR(10) NULL,
  TipoSistemaIsc VARCHAR(2) NULL,
  ValorIsc DECIMAL(12,2) NOT NULL DEFAULT 0,
  TotalIsc DECIMAL(12,2) NOT NULL DEFAULT 0,
  TotalValor DECIMAL(12,2) NOT NULL DEFAULT 0,
  TotalPrecio DECIMAL(12,2) NOT NULL DEFAULT 0,
  PrecioReferencialProducto DECIMAL(12,2) NOT NULL DEFAULT 0,
  CONSTRAINT fk_nota_debito_detalle FOREIGN KEY (IdNotaDebito) REFERENCES miratix_nota_debito (IdNotaDebito)
);

CREATE TABLE miratix_retencion (
  IdRetencion INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  SerieNumero VARCHAR(13) NOT NULL,
  FechaEmision DATE NOT NULL,
  EmisorRuc VARCHAR(11) NOT NULL,
  EmisorTipoDoc VARCHAR(2) NOT NULL DEFAULT '6',
  EmisorNombreComercial VARCHAR(250) NULL,
  EmisorRazonSocial VARCHAR(250) NOT NULL,
  EmisorUbigeo CHAR(6) NULL,
  EmisorDireccion VARCHAR(250) NULL,
  EmisorUrbanizacion VARCHAR(100) NULL,
  EmisorProvincia VARCHAR(50) NULL,
  EmisorDepartamento VARCHAR(50) NULL,
  EmisorDistrito VARCHAR(50) NULL,
  EmisorPais CHAR(2) NULL,
  ProveedorRuc VARCHAR(11) NOT NULL,
  ProveedorTipoDoc VARCHAR(2) NOT NULL DEFAULT '6',
  ProveedorNombreComercial VARCHAR(250) NULL,
  ProveedorRazonSocial VARCHAR(250) NOT NULL,
  ProveedorUbigeo CHAR(6) NULL,
  ProveedorDireccion VARCHAR(250) NULL,
  ProveedorUrbanizacion VARCHAR(100) NULL,
  ProveedorProvincia VARCHAR(50) NULL,
  ProveedorDepartamento VARCHAR(50) NULL,
  ProveedorDistrito VARCHAR(50) NULL,
  ProveedorPais CHAR(2) NULL,
  ProveedorEmail VARCHAR(200) NULL,
  RegimenRetencionCodigo VARCHAR(2) NOT NULL DEFAULT '01',
  TasaRetencion DECIMAL(5,2) NOT NULL DEFAULT 3.00,
  Observaciones TEXT NULL,
  ObservacionSunat VARCHAR(250) NULL,
  TotalRetenidoPEN DECIMAL(12,2) NOT NULL DEFAULT 0,
  TotalPagadoPEN DECIMAL(12,2) NOT NULL DEFAULT 0,
  XmlNombreArchivo VARCHAR(500) NULL,
  XmlNombreArchivoCDR VARCHAR(500) NULL,
  IdEstadoSunat INT NOT NULL DEFAULT 1,
  IdEstadoWeb INT NOT NULL DEFAULT 1,
  IdEstadoRetencion INT NOT NULL DEFAULT 1,
  FecSunat DATETIME NULL,
  FecWeb DATETIME NULL,
  FecRegistro DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  CodigoExcepcion VARCHAR(4) NULL,
  DescripcionExcepcion TEXT NULL,
  FechaHoraExcepcion DATETIME NULL,
  UNIQUE KEY uq_retencion_numero (SerieNumero),
  KEY ix_retencion_fecha (FechaEmision)
);

CREATE TABLE miratix_retencion_detalle (
  IdRetencionItem INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IdRetencion INT NOT NULL,
  ItemOrden INT NOT NULL,
  DocRelTipoCodigo VARCHAR(2) NOT NULL,
  DocRelNumero VARCHAR(20) NOT NULL,
  DocRelFechaEmision DATE NOT NULL,
  DocRelImporteTotal DECIMAL(12,2) NOT NULL,
  DocRelMoneda CHAR(3) NOT NULL,
  PagoFecha DATE NOT NULL,
  PagoNumero VARCHAR(20) NOT NULL,
  PagoImporte DECIMAL(12,2) NOT NULL,
  PagoMoneda CHAR(3) NOT NULL,
  RetImportePEN DECIMAL(12,2) NOT NULL,
  RetFecha DATE NOT NULL,
  NetoPagadoPEN DECIMAL(12,2) NOT NULL,
  TcMonedaOrigen CHAR(3) NULL,
  TcMonedaDestino CHAR(3) NULL,
  TcFactor DECIMAL(12,6) NOT NULL DEFAULT 1,
  TcFecha DATE NULL,
  CONSTRAINT fk_retencion_detalle FOREIGN KEY (IdRetencion) REFERENCES miratix_retencion (IdRetencion)
);

-- =====================================================================
-- MIRATIX_DATA: procedures
-- =====================================================================
DELIMITER $$

-- One XML attribute ( name="value") with &, <, >, " escaped; nothing for NULL, as FOR XML AUTO does.
CREATE FUNCTION miratix_xml_attr(nombre VARCHAR(64), valor TEXT) RETURNS TEXT DETERMINISTIC
BEGIN
  IF valor IS NULL THEN
    RETURN '';
  END IF;
  RETURN CONCAT(' ', nombre, '="',
    REPLACE(REPLACE(REPLACE(REPLACE(valor, '&', '&amp;'), '<', '&lt;'), '>', '&gt;'), '"', '&quot;'), '"');
END$$

CREATE PROCEDURE miratix_emisor_get_id(IN IdEmisor INT)
BEGIN
  SELECT e.IdEmisor, e.NumeroRUC, e.RazonSocial, e.TokenId, e.CodigoLocal, e.CodigoUbigeo,
         e.NombreDepartamento, e.NombreProvincia, e.NombreDistrito, e.NombreDireccion,
         e.ConexionStorageCloud, e.RutaCertificado, e.ClaveCertificado
  FROM miratix_emisor e
  WHERE e.IdEmisor = IdEmisor;
END$$

CREATE PROCEDURE miratix_sistema_get_ruta_sunat()
BEGIN
  SELECT s.RutaCarpetaSUNAT FROM miratix_sistema s ORDER BY s.IdSistema LIMIT 1;
END$$

CREATE PROCEDURE miratix_intervalo_envio_get_all()
BEGIN
  SELECT i.IdIntervaloEnvio, i.IdServicio, i.IntervaloMinutos
  FROM miratix_intervalo_envio i
  ORDER BY i.IdIntervaloEnvio;
END$$

-- TipoServicio 1: electronic invoicing (IsFE), 2: electronic waybills (IsGRE).
CREATE PROCEDURE MIRATIX_PROVEEDOR_ELECTRONICO_GET_ALL(IN TipoServicio INT)
BEGIN
  SELECT p.IdProveedor, p.DesProveedor, p.IsFE, p.IsGRE
  FROM miratix_proveedor_electronico p
  WHERE (TipoServicio = 1 AND p.IsFE = 1) OR (TipoServicio = 2 AND p.IsGRE = 1)
  ORDER BY p.IdProveedor;
END$$

-- ---------------------------------------------------------------------
-- Sender's waybill (09)
-- ---------------------------------------------------------------------
CREATE PROCEDURE miratix_guia_remision_get_id(IN IdGuiaRemision INT)
BEGIN
  SELECT g.IdGuiaRemision,
         DATE_FORMAT(g.FecEmision, '%Y-%m-%d') AS FecEmision,
         TIME_FORMAT(g.HoraEmision, '%H:%i:%s') AS HoraEmision,
         g.CodTipoDocumentoSunat, g.NumCorrelativo,
         g.CodTipoDocIdentidadDestinatario, g.NumDocIdentidadDestinatario, g.RazonSocialDestinatario,
         g.EmailDestinatario, g.ObsGuiaRemision, g.CodTipoDocumentoBajaSunat, g.NumDocumentoBaja,
         g.CodTipoDocumentoRelacionado, g.NumDocumentoRelacionado,
         g.CodDocIdentidadTercero, g.NumDocIdentidadTercero, g.RazonSocialTercero,
         g.CodMotivoTraslado, g.DesMotivoTraslado, g.CodUnidadMedidaPesoBruto, g.PesoBruto, g.TotalBultos,
         g.CodTipoMedioTransporte,
         DATE_FORMAT(g.FecInicioTraslado, '%Y-%m-%d') AS FecInicioTraslado,
         g.CodTipoDocIdentidadTransportista, g.NumDocIdentidadTransportista, g.RazonSocialTransportista,
         g.DesPlacaVehiculo, g.CodDocIdentidadConductor, g.NumDocIdentidadConductor,
         g.UbigeoPuntoLlegada, g.DireccionPuntoLlegada, g.DesPlacaVehiculoPrincipal,
         g.UbigeoPuntoPartida, g.DireccionPuntoPartida, g.CodAeropuertoDesembarque,
         g.VersionUbl, g.VersionDoc, g.CodigoRespuesta, g.Observacion,
         g.Estado, g.EstadoGuiaRemision, g.EstadoWeb, g.ValorFirma, g.DigestValue,
         g.ArchivoXml, g.RutaRespuestaSunatXML, g.Maquina, g.IdUsuario,
         g.FechaHoraSistemaExterno, g.FechaHoraSunat, g.FechaHoraWeb, g.FechaRegistro,
         g.NombreConductor, g.NroLicenciaConductor, g.NroTicket, g.FechaHoraTicket,
         g.CodEstablecimientoOrigen, g.CodEstablecimientoDestino,
         g.NomDepartamentoOrigen, g.NomProvinciaOrigen, g.NomDistritoOrigen,
         DATE_FORMAT(g.FecEntregaTransportista, '%Y-%m-%d') AS FecEntregaTransportista
  FROM miratix_guia_remision g
  WHERE g.IdGuiaRemision = IdGuiaRemision;

  SELECT d.IdGuiaRemisionDetalle, d.IdGuiaRemision, d.NroOrdenItem, d.CodProducto,
         d.CodUnidadMedida, d.Cantidad, d.DescripcionProducto
  FROM miratix_guia_remision_detalle d
  WHERE d.IdGuiaRemision = IdGuiaRemision
  ORDER BY d.NroOrdenItem;
END$$

CREATE PROCEDURE miratix_guia_remision_get_id_xml(IN IdGuiaRemision INT)
BEGIN
  SELECT CONCAT('<miratix_guia_remision',
           miratix_xml_attr('IdGuiaRemision', g.IdGuiaRemision),
           miratix_xml_attr('NumCorrelativo', g.NumCorrelativo),
           miratix_xml_attr('CodTipoDocumentoSunat', g.CodTipoDocumentoSunat),
           miratix_xml_attr('FecEmision', g.FecEmision),
           miratix_xml_attr('HoraEmision', g.HoraEmision),
           miratix_xml_attr('CodTipoDocIdentidadDestinatario', g.CodTipoDocIdentidadDestinatario),
           miratix_xml_attr('NumDocIdentidadDestinatario', g.NumDocIdentidadDestinatario),
           miratix_xml_attr('RazonSocialDestinatario', g.RazonSocialDestinatario),
           miratix_xml_attr('CodMotivoTraslado', g.CodMotivoTraslado),
           miratix_xml_attr('DesMotivoTraslado', g.DesMotivoTraslado),
           miratix_xml_attr('CodTipoMedioTransporte', g.CodTipoMedioTransporte),
           miratix_xml_attr('FecInicioTraslado', g.FecInicioTraslado),
           miratix_xml_attr('CodUnidadMedidaPesoBruto', g.CodUnidadMedidaPesoBruto),
           miratix_xml_attr('PesoBruto', g.PesoBruto),
           miratix_xml_attr('UbigeoPuntoPartida', g.UbigeoPuntoPartida),
           miratix_xml_attr('DireccionPuntoPartida', g.DireccionPuntoPartida),
           miratix_xml_attr('UbigeoPuntoLlegada', g.UbigeoPuntoLlegada),
           miratix_xml_attr('DireccionPuntoLlegada', g.DireccionPuntoLlegada),
           miratix_xml_attr('Estado', g.Estado),
           '>',
           IFNULL((SELECT GROUP_CONCAT(CONCAT('<miratix_guia_remision_detalle',
                      miratix_xml_attr('IdGuiaRemisionDetalle', d.IdGuiaRemisionDetalle),
                      miratix_xml_attr('NroOrdenItem', d.NroOrdenItem),
                      miratix_xml_attr('CodProducto', d.CodProducto),
                      miratix_xml_attr('CodUnidadMedida', d.CodUnidadMedida),
                      miratix_xml_attr('Cantidad', d.Cantidad),
                      miratix_xml_attr('DescripcionProducto', d.DescripcionProducto),
                      '/>') ORDER BY d.NroOrdenItem SEPARATOR '')
                   FROM miratix_guia_remision_detalle d
                   WHERE d.IdGuiaRemision = g.IdGuiaRemision), ''),
           '</miratix_guia_remision>') AS `XML_F52E2B61-18A1-11d1-B105-00805F49916B`
  FROM miratix_guia_remision g
  WHERE g.IdGuiaRemision = IdGuiaRemision;
END$$

CREATE PROCEDURE miratix_guia_remision_get_all(IN fechainicial DATE, IN fechafinal DATE)
BEGIN
  SELECT g.IdGuiaRemision, g.CodTipoDocumentoSunat, g.NumCorrelativo, g.FecEmision,
         TIME_FORMAT(g.HoraEmision, '%H:%i:%s') AS HoraEmision,
         g.NumDocIdentidadDestinatario, g.RazonSocialDestinatario, g.CodMotivoTraslado,
         g.Estado, g.EstadoGuiaRemision, g.EstadoWeb, g.ArchivoXml, g.NroTicket
  FROM miratix_guia_remision g
  WHERE g.FecEmision BETWEEN fechainicial AND fechafinal
  ORDER BY g.FecEmision, g.IdGuiaRemision;
END$$

CREATE PROCEDURE miratix_guia_remision_estado_sunat_upd(IN IdGuiaRemision INT, IN Estado INT)
BEGIN
  UPDATE miratix_guia_remision g SET g.Estado = Estado WHERE g.IdGuiaRemision = IdGuiaRemision;
END$$

CREATE PROCEDURE miratix_guia_remision_ruta_update(IN IdGuiaRemision INT, IN RutaArchivoXml VARCHAR(500), IN EstadoSunat INT)
BEGIN
  UPDATE miratix_guia_remision g
  SET g.ArchivoXml = RutaArchivoXml, g.Estado = EstadoSunat
  WHERE g.IdGuiaRemision = IdGuiaRemision;
END$$

CREATE PROCEDURE miratix_guia_remision_ruta_cdr_update(IN IdGuiaRemision INT, IN RutaArchivoCdrXml VARCHAR(500), IN EstadoSunat INT)
BEGIN
  UPDATE miratix_guia_remision g
  SET g.RutaRespuestaSunatXML = RutaArchivoCdrXml, g.Estado = EstadoSunat
  WHERE g.IdGuiaRemision = IdGuiaRemision;
END$$

CREATE PROCEDURE miratix_guia_remision_estado_update(IN IdGuiaRemision INT, IN Estado INT, IN CodigoRespuesta VARCHAR(4), IN Observacion VARCHAR(4000))
BEGIN
  UPDATE miratix_guia_remision g
  SET g.Estado = Estado, g.CodigoRespuesta = CodigoRespuesta, g.Observacion = Observacion
  WHERE g.IdGuiaRemision = IdGuiaRemision;
END$$

-- The exception is kept in its own columns and also shown where GetByID reads the SUNAT outcome.
CREATE PROCEDURE miratix_guia_remision_excepcion_upd(IN IdGuiaRemision INT, IN IdEstado INT, IN CodigoExcepcion VARCHAR(4), IN Descripcion VARCHAR(4000), IN FechaHora DATETIME)
BEGIN
  UPDATE miratix_guia_remision g
  SET g.Estado = IdEstado,
      g.CodigoExcepcion = CodigoExcepcion, g.DescripcionExcepcion = Descripcion, g.FechaHoraExcepcion = FechaHora,
      g.CodigoRespuesta = CodigoExcepcion, g.Observacion = Descripcion, g.FechaHoraSunat = FechaHora
  WHERE g.IdGuiaRemision = IdGuiaRemision;
END$$

CREATE PROCEDURE miratix_guia_remision_estado_web(IN IdGuiaRemision INT, IN IdEstadoWeb INT, IN FechaHoraWeb DATETIME)
BEGIN
  UPDATE miratix_guia_remision g
  SET g.EstadoWeb = IdEstadoWeb, g.FechaHoraWeb = FechaHoraWeb
  WHERE g.IdGuiaRemision = IdGuiaRemision;
END$$

CREATE PROCEDURE miratix_guia_remision_ticket_upd(IN IdGuiaRemision INT, IN FechaHoraTicket DATETIME, IN NroTicket VARCHAR(50))
BEGIN
  UPDATE miratix_guia_remision g
  SET g.NroTicket = NroTicket, g.FechaHoraTicket = FechaHoraTicket
  WHERE g.IdGuiaRemision = IdGuiaRemision;
END$$

-- ---------------------------------------------------------------------
-- Carrier's waybill (31)
-- ---------------------------------------------------------------------
CREATE PROCEDURE miratix_guia_transportista_get_id(IN IdGuiaTransportista INT)
BEGIN
  SELECT t.IdGuiaTransportista, t.VersionUbl, t.VersionDoc, t.NumCorrelativo,
         DATE_FORMAT(t.FechaEmision, '%Y-%m-%d') AS FechaEmision,
         TIME_FORMAT(t.HoraEmision, '%H:%i:%s') AS HoraEmision,
         t.CodTipoDocumentoSunat, t.ObsGuiaTransportista,
         t.CodTipoDocumentoIdentidadTransportista, t.NumDocumentoIdentidadTransportista, t.RazonSocialTransportista,
         t.EmailDestinatario, t.NumRegistroMtcTransportista, t.CodEntidadAutorizacionTransportista, t.NumAutorizacionTransportista,
         t.CodTipoDocumentoRelacionado, t.NumDocumentoRelacionado, t.NombreDocumentoRelacionado, t.RucEmisorDocumentoRelacionado,
         t.CodTipoDocumentoIdentidadRemitente, t.NumDocumentoIdentidadRemitente, t.RazonSocialRemitente,
         t.CodTipoDocumentoIdentidadDestinatario, t.NumDocumentoIdentidadDestinatario, t.RazonSocialDestinatario,
         t.UbigeoPuntoPartida, t.DireccionPuntoPartida, t.GeoReferenciaLongitudPuntoPartida, t.GeoReferenciaLatitudPuntoPartida,
         t.UbigeoPuntoLlegada, t.DireccionPuntoLlegada, t.GeoReferenciaLongitudPuntoLlegada, t.GeoReferenciaLatitudPuntoLlegada,
         t.NumPlacaVehiculoPrincipal, t.NumTarjetaCirculacionVehiculoPrincipal,
         t.CodEntidadAutorizacionVehiculoPrincipal, t.NumAutorizacionVehiculoPrincipal,
         t.NumPlacaVehiculoSecundarioUno, t.NumTarjetaCirculacionVehiculoSecundarioUno,
         t.CodEntidadAutorizacionVehiculoSecundarioUno, t.NumAutorizacionVehiculoSecundarioUno,
         t.NumPlacaVehiculoSecundarioDos, t.NumTarjetaCirculacionVehiculoSecundarioDos,
         t.CodEntidadAutorizacionVehiculoSecundarioDos, t.NumAutorizacionVehiculoSecundarioDos,
         t.CodTipoDocumentoIdentidadConductorPrincipal, t.NumDocumentoIdentidadConductorPrincipal,
         t.NombreConductorPrincipal, t.ApellidosConductorPrincipal, t.NumLicenciaConductorPrincipal,
         t.CodTipoDocumentoIdentidadConductorSecundarioUno, t.NumDocumentoIdentidadConductorSecundarioUno,
         t.NombreConductorSecundarioUno, t.ApellidosConductorSecundarioUno, t.NumLicenciaConductorSecundarioUno,
         t.CodTipoDocumentoIdentidadConductorSecundarioDos, t.NumDocumentoIdentidadConductorSecundarioDos,
         t.NombreConductorSecundarioDos, t.ApellidosConductorSecundarioDos, t.NumLicenciaConductorSecundarioDos,
         DATE_FORMAT(t.FechaInicioTraslado, '%Y-%m-%d') AS FechaInicioTraslado,
         t.CodUnidadMedidaPesoBruto, t.PesoBruto, t.TotalBultos,
         t.IdTrasladoTotalBienes, t.IdRetornoEnvasesVacios, t.IdRetornoVehiculoVacio,
         t.IdTransbordoProgramado, t.IdTransporteSubContratado,
         t.CodTipoDocumentoIdentidadSubContratador, t.NumDocumentoIdentidadSubContratador, t.RazonSocialSubContratador,
         t.TipoFletePagado, t.CodTipoDocumentoIdentidadTercero, t.NumDocumentoIdentidadTercero, t.RazonSocialTercero,
         t.CodMotivoTraslado, t.DesMotivoTraslado, t.CodTipoMedioTransporte,
         t.CodigoRespuesta, t.Observacion, t.Estado, t.EstadoGuiaTransportista, t.EstadoWeb,
         t.ValorFirma, t.DigestValue, t.ArchivoXml, t.RutaRespuestaSunatXML, t.Maquina, t.IdUsuario,
         t.FechaHoraSistemaExterno, t.FechaHoraSunat, t.FechaHoraWeb, t.FechaRegistro,
         t.NroTicket, t.FechaHoraTicket
  FROM miratix_guia_transportista t
  WHERE t.IdGuiaTransportista = IdGuiaTransportista;

  SELECT d.IdGuiaTransportistaDetalle, d.IdGuiaTransportista, d.NroOrdenItem, d.CodProducto,
         d.IdBienNormalizado, d.CodProductoSunat, d.CodPartidaArancelaria, d.CodUnidadMedida,
         d.Cantidad, d.DescripcionProducto
  FROM miratix_guia_transportista_detalle d
  WHERE d.IdGuiaTransportista = IdGuiaTransportista
  ORDER BY d.NroOrdenItem;
END$$

CREATE PROCEDURE miratix_guia_transportista_get_id_xml(IN IdGuiaTransportista INT)
BEGIN
  SELECT CONCAT('<miratix_guia_transportista',
           miratix_xml_attr('IdGuiaTransportista', t.IdGuiaTransportista),
           miratix_xml_attr('NumCorrelativo', t.NumCorrelativo),
           miratix_xml_attr('CodTipoDocumentoSunat', t.CodTipoDocumentoSunat),
           miratix_xml_attr('FechaEmision', t.FechaEmision),
           miratix_xml_attr('HoraEmision', t.HoraEmision),
           miratix_xml_attr('NumDocumentoIdentidadTransportista', t.NumDocumentoIdentidadTransportista),
           miratix_xml_attr('RazonSocialTransportista', t.RazonSocialTransportista),
           miratix_xml_attr('NumDocumentoIdentidadRemitente', t.NumDocumentoIdentidadRemitente),
           miratix_xml_attr('RazonSocialRemitente', t.RazonSocialRemitente),
           miratix_xml_attr('NumDocumentoIdentidadDestinatario', t.NumDocumentoIdentidadDestinatario),
           miratix_xml_attr('RazonSocialDestinatario', t.RazonSocialDestinatario),
           miratix_xml_attr('FechaInicioTraslado', t.FechaInicioTraslado),
           miratix_xml_attr('CodUnidadMedidaPesoBruto', t.CodUnidadMedidaPesoBruto),
           miratix_xml_attr('PesoBruto', t.PesoBruto),
           miratix_xml_attr('NumPlacaVehiculoPrincipal', t.NumPlacaVehiculoPrincipal),
           miratix_xml_attr('UbigeoPuntoPartida', t.UbigeoPuntoPartida),
           miratix_xml_attr('UbigeoPuntoLlegada', t.UbigeoPuntoLlegada),
           miratix_xml_attr('Estado', t.Estado),
           '>',
           IFNULL((SELECT GROUP_CONCAT(CONCAT('<miratix_guia_transportista_detalle',
                      miratix_xml_attr('IdGuiaTransportistaDetalle', d.IdGuiaTransportistaDetalle),
                      miratix_xml_attr('NroOrdenItem', d.NroOrdenItem),
                      miratix_xml_attr('CodProducto', d.CodProducto),
                      miratix_xml_attr('CodUnidadMedida', d.CodUnidadMedida),
                      miratix_xml_attr('Cantidad', d.Cantidad),
                      miratix_xml_attr('DescripcionProducto', d.DescripcionProducto),
                      '/>') ORDER BY d.NroOrdenItem SEPARATOR '')
                   FROM miratix_guia_transportista_detalle d
                   WHERE d.IdGuiaTransportista = t.IdGuiaTransportista), ''),
           '</miratix_guia_transportista>') AS `XML_F52E2B61-18A1-11d1-B105-00805F49916B`
  FROM miratix_guia_transportista t
  WHERE t.IdGuiaTransportista = IdGuiaTransportista;
END$$

CREATE PROCEDURE miratix_guia_transportista_get_all(IN fechainicial DATE, IN fechafinal DATE)
BEGIN
  SELECT t.IdGuiaTransportista, t.CodTipoDocumentoSunat, t.NumCorrelativo, t.FechaEmision,
         TIME_FORMAT(t.HoraEmision, '%H:%i:%s') AS HoraEmision,
         t.NumDocumentoIdentidadRemitente, t.RazonSocialRemitente,
         t.NumDocumentoIdentidadDestinatario, t.RazonSocialDestinatario,
         t.Estado, t.EstadoGuiaTransportista, t.EstadoWeb, t.ArchivoXml, t.NroTicket
  FROM miratix_guia_transportista t
  WHERE t.FechaEmision BETWEEN fechainicial AND fechafinal
  ORDER BY t.FechaEmision, t.IdGuiaTransportista;
END$$

CREATE PROCEDURE miratix_guia_transportista_estado_sunat_upd(IN IdGuiaTransportista INT, IN Estado INT)
BEGIN
  UPDATE miratix_guia_transportista t SET t.Estado = Estado WHERE t.IdGuiaTransportista = IdGuiaTransportista;
END$$

CREATE PROCEDURE miratix_guia_transportista_ruta_update(IN IdGuiaTransportista INT, IN RutaArchivoXml VARCHAR(500), IN EstadoSunat INT)
BEGIN
  UPDATE miratix_guia_transportista t
  SET t.ArchivoXml = RutaArchivoXml, t.Estado = EstadoSunat
  WHERE t.IdGuiaTransportista = IdGuiaTransportista;
END$$

CREATE PROCEDURE miratix_guia_transportista_ruta_cdr_update(IN IdGuiaTransportista INT, IN RutaArchivoCdrXml VARCHAR(500), IN EstadoSunat INT)
BEGIN
  UPDATE miratix_guia_transportista t
  SET t.RutaRespuestaSunatXML = RutaArchivoCdrXml, t.Estado = EstadoSunat
  WHERE t.IdGuiaTransportista = IdGuiaTransportista;
END$$

CREATE PROCEDURE miratix_guia_transportista_estado_update(IN IdGuiaTransportista INT, IN Estado INT, IN CodigoRespuesta VARCHAR(4), IN Observacion VARCHAR(4000))
BEGIN
  UPDATE miratix_guia_transportista t
  SET t.Estado = Estado, t.CodigoRespuesta = CodigoRespuesta, t.Observacion = Observacion
  WHERE t.IdGuiaTransportista = IdGuiaTransportista;
END$$

CREATE PROCEDURE miratix_guia_transportista_excepcion_upd(IN IdGuiaTransportista INT, IN IdEstado INT, IN CodigoExcepcion VARCHAR(4), IN Descripcion VARCHAR(4000), IN FechaHora DATETIME)
BEGIN
  UPDATE miratix_guia_transportista t
  SET t.Estado = IdEstado,
      t.CodigoExcepcion = CodigoExcepcion, t.DescripcionExcepcion = Descripcion, t.FechaHoraExcepcion = FechaHora,
      t.CodigoRespuesta = CodigoExcepcion, t.Observacion = Descripcion, t.FechaHoraSunat = FechaHora
  WHERE t.IdGuiaTransportista = IdGuiaTransportista;
END$$

CREATE PROCEDURE miratix_guia_transportista_estado_web(IN IdGuiaTransportista INT, IN IdEstadoWeb INT, IN FechaHoraWeb DATETIME)
BEGIN
  UPDATE miratix_guia_transportista t
  SET t.EstadoWeb = IdEstadoWeb, t.FechaHoraWeb = FechaHoraWeb
  WHERE t.IdGuiaTransportista = IdGuiaTransportista;
END$$

CREATE PROCEDURE miratix_guia_transportista_ticket_upd(IN IdGuiaTransportista INT, IN FechaHoraTicket DATETIME, IN NroTicket VARCHAR(50))
BEGIN
  UPDATE miratix_guia_transportista t
  SET t.NroTicket = NroTicket, t.FechaHoraTicket = FechaHoraTicket
  WHERE t.IdGuiaTransportista = IdGuiaTransportista;
END$$

-- ---------------------------------------------------------------------
-- Debit note (08)
-- ---------------------------------------------------------------------
CREATE PROCEDURE miratix_nota_debito_get_id(IN IdNotaDebito INT)
BEGIN
  SELECT n.IdNotaDebito,
         DATE_FORMAT(n.FecEmisionNotaDebito, '%Y-%m-%d') AS FecEmisionNotaDebito,
         TIME_FORMAT(n.HoraEmisionNotaDebito, '%H:%i:%s') AS HoraEmisionNotaDebito,
         n.CodTipoDocumentoSunat, n.NumCorrelativo, n.CodMonedaNotaDebito,
         n.CodTipoNotaDebito, n.DesTipoNotaDebito, n.DesMotivoNotaDebito,
         n.CodTipoComprobanteReferencia, n.NroComprobanteReferencia,
         n.CodGuiaReferencia, n.SerieNroGuiaReferencia, n.CodTipoDocumentoAdicional, n.SerieNroDocumentoAdicional,
         n.CodTipoDocIdentidadAdquiriente, n.NumDocIdentidadAdquiriente, n.RazonSocialAdquiriente,
         n.EmailAdquiriente, n.DireccionAdquiriente,
         n.CodVentasGravadas, n.TotalVentasGravadas, n.CodVentasInafectas, n.TotalVentasInafectas,
         n.CodVentasExoneradas, n.TotalVentasExoneradas, n.TotalIgvNotaDebito,
         n.CodTributoIgv, n.CodTributoInternacionalIgv, n.NomTributoIgv,
         n.TotalIsc, n.CodTributoIsc, n.CodTributoInternacionalIsc, n.NomTributoIsc,
         n.TotalOtrosTributos, n.CodOtrosTributos, n.CodInternacionalOtrosTributos, n.NomOtrosTributos,
         n.TotalOtrosCargos, n.CodTotalDescuentos, n.TotalDescuentos, n.ImporteTotalNotaDebito,
         n.PorcIgvNotaDebito, n.CodLeyendaNotaDebito, n.DesLeyendaNotaDebito,
         n.VersionUbl, n.VersionDoc, n.CodigoRespuesta, n.Observacion,
         n.Estado, n.EstadoNotaDebito, n.EstadoWeb, n.DigestValue, n.ArchivoXml, n.RutaRespuestaSunatXml,
         n.Maquina, n.IdUsuario, n.FechaHoraSistemaExterno, n.FechaHoraSunat, n.FechaHoraWeb, n.FechaRegistro,
         n.CodTipoTributo_C05
  FROM miratix_nota_debito n
  WHERE n.IdNotaDebito = IdNotaDebito;

  SELECT d.IdNotaDebitoDetalle, d.IdNotaDebito, d.NumOrdenItem, d.CodUnidadMedida, d.Cantidad,
         d.CodProducto, d.Descripcion, d.TipoPrecio, d.ValorUnitario, d.PrecioUnitario, d.TipoAfectacion,
         d.CodTributoIgv, d.CodTributoInternacionalIgv, d.NomTributoIgv, d.ValorIgv, d.TotalIgv,
         d.CodTributoIsc, d.CodTributoInternacionalIsc, d.NomTributoIsc, d.TipoSistemaIsc, d.ValorIsc, d.TotalIsc,
         d.TotalValor, d.TotalPrecio, d.PrecioReferencialProducto
  FROM miratix_nota_debito_detalle d
  WHERE d.IdNotaDebito = IdNotaDebito
  ORDER BY d.NumOrdenItem;
END$$

CREATE PROCEDURE miratix_nota_debito_get_id_xml(IN IdNotaDebito INT)
BEGIN
  SELECT CONCAT('<miratix_nota_debito',
           miratix_xml_attr('IdNotaDebito', n.IdNotaDebito),
           miratix_xml_attr('NumCorrelativo', n.NumCorrelativo),
           miratix_xml_attr('CodTipoDocumentoSunat', n.CodTipoDocumentoSunat),
           miratix_xml_attr('FecEmisionNotaDebito', n.FecEmisionNotaDebito),
           miratix_xml_attr('HoraEmisionNotaDebito', n.HoraEmisionNotaDebito),
           miratix_xml_attr('CodMonedaNotaDebito', n.CodMonedaNotaDebito),
           miratix_xml_attr('CodTipoNotaDebito', n.CodTipoNotaDebito),
           miratix_xml_attr('CodTipoComprobanteReferencia', n.CodTipoComprobanteReferencia),
           miratix_xml_attr('NroComprobanteReferencia', n.NroComprobanteReferencia),
           miratix_xml_attr('CodTipoDocIdentidadAdquiriente', n.CodTipoDocIdentidadAdquiriente),
           miratix_xml_attr('NumDocIdentidadAdquiriente', n.NumDocIdentidadAdquiriente),
           miratix_xml_attr('RazonSocialAdquiriente', n.RazonSocialAdquiriente),
           miratix_xml_attr('TotalVentasGravadas', n.TotalVentasGravadas),
           miratix_xml_attr('TotalIgvNotaDebito', n.TotalIgvNotaDebito),
           miratix_xml_attr('ImporteTotalNotaDebito', n.ImporteTotalNotaDebito),
           miratix_xml_attr('Estado', n.Estado),
           '>',
           IFNULL((SELECT GROUP_CONCAT(CONCAT('<miratix_nota_debito_detalle',
                      miratix_xml_attr('IdNotaDebitoDetalle', d.IdNotaDebitoDetalle),
                      miratix_xml_attr('NumOrdenItem', d.NumOrdenItem),
                      miratix_xml_attr('CodProducto', d.CodProducto),
                      miratix_xml_attr('CodUnidadMedida', d.CodUnidadMedida),
                      miratix_xml_attr('Cantidad', d.Cantidad),
                      miratix_xml_attr('Descripcion', d.Descripcion),
                      miratix_xml_attr('ValorUnitario', d.ValorUnitario),
                      miratix_xml_attr('TotalIgv', d.TotalIgv),
                      miratix_xml_attr('TotalPrecio', d.TotalPrecio),
                      '/>') ORDER BY d.NumOrdenItem SEPARATOR '')
                   FROM miratix_nota_debito_detalle d
                   WHERE d.IdNotaDebito = n.IdNotaDebito), ''),
           '</miratix_nota_debito>') AS `XML_F52E2B61-18A1-11d1-B105-00805F49916B`
  FROM miratix_nota_debito n
  WHERE n.IdNotaDebito = IdNotaDebito;
END$$

CREATE PROCEDURE miratix_nota_debito_get_all(IN FechaInicial DATE, IN FechaFinal DATE)
BEGIN
  SELECT n.IdNotaDebito, n.CodTipoDocumentoSunat, n.NumCorrelativo, n.FecEmisionNotaDebito,
         TIME_FORMAT(n.HoraEmisionNotaDebito, '%H:%i:%s') AS HoraEmisionNotaDebito,
         n.NroComprobanteReferencia, n.NumDocIdentidadAdquiriente, n.RazonSocialAdquiriente,
         n.CodMonedaNotaDebito, n.ImporteTotalNotaDebito,
         n.Estado, n.EstadoNotaDebito, n.EstadoWeb, n.ArchivoXml
  FROM miratix_nota_debito n
  WHERE n.FecEmisionNotaDebito BETWEEN FechaInicial AND FechaFinal
  ORDER BY n.FecEmisionNotaDebito, n.IdNotaDebito;
END$$

CREATE PROCEDURE miratix_nota_debito_upd_ruta(IN IdNotaDebito INT, IN RutaArchivoXml VARCHAR(500), IN EstadoSunat INT)
BEGIN
  UPDATE miratix_nota_debito n
  SET n.ArchivoXml = RutaArchivoXml, n.Estado = EstadoSunat
  WHERE n.IdNotaDebito = IdNotaDebito;
END$$

CREATE PROCEDURE miratix_nota_debito_upd_ruta_cdr(IN IdNotaDebito INT, IN RutaArchivoCdrXml VARCHAR(500), IN EstadoSunat INT)
BEGIN
  UPDATE miratix_nota_debito n
  SET n.RutaRespuestaSunatXml = RutaArchivoCdrXml, n.Estado = EstadoSunat
  WHERE n.IdNotaDebito = IdNotaDebito;
END$$

-- GetByID reads the signature value from DigestValue.
CREATE PROCEDURE miratix_nota_debito_upd_firma(IN IdNotaDebito INT, IN ValorFirma VARCHAR(500))
BEGIN
  UPDATE miratix_nota_debito n SET n.DigestValue = ValorFirma WHERE n.IdNotaDebito = IdNotaDebito;
END$$

CREATE PROCEDURE miratix_nota_debito_upd_estado(IN IdNotaDebito INT, IN CodigoRespuesta VARCHAR(4), IN Estado INT, IN Observacion VARCHAR(400))
BEGIN
  UPDATE miratix_nota_debito n
  SET n.Estado = Estado, n.CodigoRespuesta = CodigoRespuesta, n.Observacion = Observacion
  WHERE n.IdNotaDebito = IdNotaDebito;
END$$

CREATE PROCEDURE miratix_nota_debito_upd_excepcion(IN IdNotaDebito INT, IN IdEstado INT, IN CodigoExcepcion VARCHAR(4), IN Descripcion VARCHAR(4000), IN FechaHora DATETIME)
BEGIN
  UPDATE miratix_nota_debito n
  SET n.Estado = IdEstado,
      n.CodigoExcepcion = CodigoExcepcion, n.DescripcionExcepcion = Descripcion, n.FechaHoraExcepcion = FechaHora,
      n.CodigoRespuesta = CodigoExcepcion, n.Observacion = Descripcion, n.FechaHoraSunat = FechaHora
  WHERE n.IdNotaDebito = IdNotaDebito;
END$$

CREATE PROCEDURE miratix_nota_debito_estado_web(IN IdNotaDebito INT, IN IdEstadoWeb INT, IN FechaHoraWeb DATETIME)
BEGIN
  UPDATE miratix_nota_debito n
  SET n.EstadoWeb = IdEstadoWeb, n.FechaHoraWeb = FechaHoraWeb
  WHERE n.IdNotaDebito = IdNotaDebito;
END$$

-- ---------------------------------------------------------------------
-- Withholding certificate (20)
-- ---------------------------------------------------------------------
CREATE PROCEDURE MIRATIX_RETENCION_GET_ID(IN IdRetencion INT)
BEGIN
  SELECT r.IdRetencion, r.SerieNumero, r.FechaEmision,
         r.EmisorRuc, r.EmisorTipoDoc, r.EmisorNombreComercial, r.EmisorRazonSocial, r.EmisorUbigeo,
         r.EmisorDireccion, r.EmisorUrbanizacion, r.EmisorProvincia, r.EmisorDepartamento, r.EmisorDistrito, r.EmisorPais,
         r.ProveedorRuc, r.ProveedorTipoDoc, r.ProveedorNombreComercial, r.ProveedorRazonSocial, r.ProveedorUbigeo,
         r.ProveedorDireccion, r.ProveedorUrbanizacion, r.ProveedorProvincia, r.ProveedorDepartamento,
         r.ProveedorDistrito, r.ProveedorPais, r.ProveedorEmail,
         r.RegimenRetencionCodigo, r.TasaRetencion, r.Observaciones, r.TotalRetenidoPEN, r.TotalPagadoPEN,
         r.XmlNombreArchivo, r.XmlNombreArchivoCDR, r.IdEstadoSunat, r.IdEstadoWeb, r.IdEstadoRetencion,
         r.FecSunat, r.FecRegistro
  FROM miratix_retencion r
  WHERE r.IdRetencion = IdRetencion;

  SELECT d.IdRetencionItem, d.IdRetencion, d.DocRelTipoCodigo, d.DocRelNumero, d.DocRelFechaEmision,
         d.DocRelImporteTotal, d.DocRelMoneda, d.PagoFecha, d.PagoNumero, d.PagoImporte, d.PagoMoneda,
         d.RetImportePEN, d.RetFecha, d.NetoPagadoPEN, d.TcMonedaOrigen, d.TcMonedaDestino, d.TcFactor, d.TcFecha,
         d.ItemOrden
  FROM miratix_retencion_detalle d
  WHERE d.IdRetencion = IdRetencion
  ORDER BY d.ItemOrden;
END$$

CREATE PROCEDURE MIRATIX_RETENCION_GET_ID_XML(IN idRetencion INT)
BEGIN
  SELECT CONCAT('<miratix_retencion',
           miratix_xml_attr('IdRetencion', r.IdRetencion),
           miratix_xml_attr('SerieNumero', r.SerieNumero),
           miratix_xml_attr('FechaEmision', r.FechaEmision),
           miratix_xml_attr('EmisorRuc', r.EmisorRuc),
           miratix_xml_attr('EmisorRazonSocial', r.EmisorRazonSocial),
           miratix_xml_attr('ProveedorRuc', r.ProveedorRuc),
           miratix_xml_attr('ProveedorRazonSocial', r.ProveedorRazonSocial),
           miratix_xml_attr('RegimenRetencionCodigo', r.RegimenRetencionCodigo),
           miratix_xml_attr('TasaRetencion', r.TasaRetencion),
           miratix_xml_attr('TotalRetenidoPEN', r.TotalRetenidoPEN),
           miratix_xml_attr('TotalPagadoPEN', r.TotalPagadoPEN),
           miratix_xml_attr('IdEstadoSunat', r.IdEstadoSunat),
           '>',
           IFNULL((SELECT GROUP_CONCAT(CONCAT('<miratix_retencion_detalle',
                      miratix_xml_attr('IdRetencionItem', d.IdRetencionItem),
                      miratix_xml_attr('ItemOrden', d.ItemOrden),
                      miratix_xml_attr('DocRelTipoCodigo', d.DocRelTipoCodigo),
                      miratix_xml_attr('DocRelNumero', d.DocRelNumero),
                      miratix_xml_attr('DocRelFechaEmision', d.DocRelFechaEmision),
                      miratix_xml_attr('DocRelImporteTotal', d.DocRelImporteTotal),
                      miratix_xml_attr('DocRelMoneda', d.DocRelMoneda),
                      miratix_xml_attr('RetImportePEN', d.RetImportePEN),
                      miratix_xml_attr('NetoPagadoPEN', d.NetoPagadoPEN),
                      '/>') ORDER BY d.ItemOrden SEPARATOR '')
                   FROM miratix_retencion_detalle d
                   WHERE d.IdRetencion = r.IdRetencion), ''),
           '</miratix_retencion>') AS `XML_F52E2B61-18A1-11d1-B105-00805F49916B`
  FROM miratix_retencion r
  WHERE r.IdRetencion = idRetencion;
END$$

CREATE PROCEDURE MIRATIX_RETENCION_GET_ALL(IN fecInicial DATE, IN fecFinal DATE)
BEGIN
  SELECT r.IdRetencion, r.SerieNumero, r.FechaEmision, r.ProveedorRuc, r.ProveedorRazonSocial,
         r.TasaRetencion, r.TotalRetenidoPEN, r.TotalPagadoPEN,
         r.IdEstadoSunat, r.IdEstadoWeb, r.IdEstadoRetencion, r.XmlNombreArchivo
  FROM miratix_retencion r
  WHERE r.FechaEmision BETWEEN fecInicial AND fecFinal
  ORDER BY r.FechaEmision, r.IdRetencion;
END$$

CREATE PROCEDURE MIRATIX_RETENCION_ESTADO_SUNAT_UPD(IN idRetencion INT, IN idEstadoSunat INT, IN observacion VARCHAR(250), IN fecSunat DATETIME)
BEGIN
  UPDATE miratix_retencion r
  SET r.IdEstadoSunat = idEstadoSunat, r.ObservacionSunat = observacion, r.FecSunat = fecSunat
  WHERE r.IdRetencion = idRetencion;
END$$

CREATE PROCEDURE MIRATIX_RETENCION_NOMBRE_FILE_UPD(IN idRetencion INT, IN nomFileXml VARCHAR(500))
BEGIN
  UPDATE miratix_retencion r SET r.XmlNombreArchivo = nomFileXml WHERE r.IdRetencion = idRetencion;
END$$

CREATE PROCEDURE MIRATIX_RETENCION_EXCEPCION_UPD(IN idRetencion INT, IN idEstadoSunat INT, IN CodExcepcion VARCHAR(4), IN Descripcion VARCHAR(4000), IN FecHora DATETIME)
BEGIN
  UPDATE miratix_retencion r
  SET r.IdEstadoSunat = idEstadoSunat,
      r.CodigoExcepcion = CodExcepcion, r.DescripcionExcepcion = Descripcion, r.FechaHoraExcepcion = FecHora,
      r.FecSunat = FecHora
  WHERE r.IdRetencion = idRetencion;
END$$

CREATE PROCEDURE MIRATIX_RETENCION_CDR_FILE_UPD(IN idRetencion INT, IN nomFileCdrXml VARCHAR(500), IN idEstadoSunat INT)
BEGIN
  UPDATE miratix_retencion r
  SET r.XmlNombreArchivoCDR = nomFileCdrXml, r.IdEstadoSunat = idEstadoSunat
  WHERE r.IdRetencion = idRetencion;
END$$

CREATE PROCEDURE MIRATIX_RETENCION_ESTADO_WEB_UPD(IN idRetencion INT, IN IdEstadoWeb INT, IN FecWeb DATETIME)
BEGIN
  UPDATE miratix_retencion r
  SET r.IdEstadoWeb = IdEstadoWeb, r.FecWeb = FecWeb
  WHERE r.IdRetencion = idRetencion;
END$$

DELIMITER ;

-- =====================================================================
-- CE_DATA (web)
-- =====================================================================
USE CE_DATA;

CREATE TABLE miratix_local (
  IdLocal INT NOT NULL PRIMARY KEY,
  CodLocal VARCHAR(10) NOT NULL,
  NomLocal VARCHAR(100) NOT NULL,
  DireccionLocal VARCHAR(250) NULL,
  UNIQUE KEY uq_local_codigo (CodLocal)
);

CREATE TABLE miratix_comprobante_web (
  IDComprobanteWeb INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IDComprobante INT NOT NULL,
  Tipo CHAR(2) NOT NULL,
  NumeroRUC VARCHAR(15) NOT NULL,
  NumeroCorrelativo VARCHAR(20) NOT NULL,
  FechaEmision VARCHAR(10) NULL,
  Importe DECIMAL(12,2) NOT NULL DEFAULT 0,
  RutaArchivoPDF VARCHAR(500) NULL,
  RutaArchivoXML VARCHAR(500) NULL,
  FechaRegistro DATETIME NULL,
  CodLocal VARCHAR(10) NULL,
  UNIQUE KEY uq_comprobante_web (Tipo, NumeroRUC, NumeroCorrelativo)
);

DELIMITER $$

CREATE PROCEDURE miratix_local_get_all()
BEGIN
  SELECT l.IdLocal, l.CodLocal, l.NomLocal, l.DireccionLocal FROM miratix_local l ORDER BY l.IdLocal;
END$$

-- The INSERT's row count (1) is what the call reports: SET does not change it.
CREATE PROCEDURE miratix_comprobante_web_ins(OUT IDComprobanteWeb INT, IN IDComprobante INT, IN Tipo CHAR(2),
  IN NumeroRUC VARCHAR(15), IN NumeroCorrelativo VARCHAR(20), IN FechaEmision VARCHAR(10), IN Importe DECIMAL(12,2),
  IN RutaArchivoPDF VARCHAR(500), IN RutaArchivoXML VARCHAR(500), IN FechaRegistro DATETIME, IN CodLocal VARCHAR(10))
BEGIN
  INSERT INTO miratix_comprobante_web (IDComprobante, Tipo, NumeroRUC, NumeroCorrelativo, FechaEmision, Importe,
                                       RutaArchivoPDF, RutaArchivoXML, FechaRegistro, CodLocal)
  VALUES (IDComprobante, Tipo, NumeroRUC, NumeroCorrelativo, FechaEmision, Importe,
          RutaArchivoPDF, RutaArchivoXML, FechaRegistro, CodLocal);
  SET IDComprobanteWeb = LAST_INSERT_ID();
END$$

DELIMITER ;
