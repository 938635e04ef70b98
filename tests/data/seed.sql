-- Test data for MIRATIX_DATA and CE_DATA (MariaDB). Re-runnable: deletes, then inserts with fixed ids.
-- Placeholders the tests replace: miratix_emisor.RutaCertificado / ClaveCertificado, miratix_sistema.RutaCarpetaSUNAT.

DELETE FROM MIRATIX_DATA.miratix_guia_remision_detalle;
DELETE FROM MIRATIX_DATA.miratix_guia_remision;
DELETE FROM MIRATIX_DATA.miratix_guia_transportista_detalle;
DELETE FROM MIRATIX_DATA.miratix_guia_transportista;
DELETE FROM MIRATIX_DATA.miratix_nota_debito_detalle;
DELETE FROM MIRATIX_DATA.miratix_nota_debito;
DELETE FROM MIRATIX_DATA.miratix_retencion_detalle;
DELETE FROM MIRATIX_DATA.miratix_retencion;
DELETE FROM MIRATIX_DATA.miratix_emisor;
DELETE FROM MIRATIX_DATA.miratix_sistema;
DELETE FROM MIRATIX_DATA.miratix_intervalo_envio;
DELETE FROM MIRATIX_DATA.miratix_proveedor_electronico;
DELETE FROM CE_DATA.miratix_comprobante_web;
ALTER TABLE CE_DATA.miratix_comprobante_web AUTO_INCREMENT = 1;
DELETE FROM CE_DATA.miratix_local;

INSERT INTO MIRATIX_DATA.miratix_emisor
  (IdEmisor, NumeroRUC, RazonSocial, TokenId, CodigoLocal, CodigoUbigeo, NombreDepartamento, NombreProvincia,
   NombreDistrito, NombreDireccion, ConexionStorageCloud, RutaCertificado, ClaveCertificado)
VALUES
  (1, '20100000001', 'COMERCIALIZADORA ANDINA DEL PACIFICO S.A.C.', 'token-emisor', '0000', '150101', 'LIMA', 'LIMA',
   'LIMA', 'AV. CENTRAL 1050 - CERCADO DE LIMA', '', '/tmp/miratix/certificado.p12', 'clave-certificado');

INSERT INTO MIRATIX_DATA.miratix_sistema (IdSistema, RutaCarpetaSUNAT) VALUES (1, '/tmp/miratix/sunat');

INSERT INTO MIRATIX_DATA.miratix_intervalo_envio (IdIntervaloEnvio, IdServicio, IntervaloMinutos) VALUES
  (1, 1, 1),
  (2, 2, 5),
  (3, 3, 10);

INSERT INTO MIRATIX_DATA.miratix_proveedor_electronico (IdProveedor, DesProveedor, IsFE, IsGRE) VALUES
  (1, 'SUNAT - SEE DEL CONTRIBUYENTE', 1, 1),
  (2, 'OPERADOR DE SERVICIOS ELECTRONICOS', 1, 0),
  (3, 'PROVEEDOR API GRE', 0, 1);

-- Sender's waybills (09): motive 01 by public transport, motive 08 (import) by private transport.
INSERT INTO MIRATIX_DATA.miratix_guia_remision
  (IdGuiaRemision, FecEmision, HoraEmision, CodTipoDocumentoSunat, NumCorrelativo,
   CodTipoDocIdentidadDestinatario, NumDocIdentidadDestinatario, RazonSocialDestinatario, EmailDestinatario,
   ObsGuiaRemision, CodTipoDocumentoBajaSunat, NumDocumentoBaja, CodTipoDocumentoRelacionado, NumDocumentoRelacionado,
   CodDocIdentidadTercero, NumDocIdentidadTercero, RazonSocialTercero,
   CodMotivoTraslado, DesMotivoTraslado, CodUnidadMedidaPesoBruto, PesoBruto, TotalBultos,
   CodTipoMedioTransporte, FecInicioTraslado,
   CodTipoDocIdentidadTransportista, NumDocIdentidadTransportista, RazonSocialTransportista,
   DesPlacaVehiculo, CodDocIdentidadConductor, NumDocIdentidadConductor,
   UbigeoPuntoLlegada, DireccionPuntoLlegada, DesPlacaVehiculoPrincipal, UbigeoPuntoPartida, DireccionPuntoPartida,
   CodAeropuertoDesembarque, VersionUbl, VersionDoc, Estado, EstadoGuiaRemision, EstadoWeb,
   Maquina, IdUsuario, FechaHoraSistemaExterno, FechaRegistro,
   NombreConductor, NroLicenciaConductor, CodEstablecimientoOrigen, CodEstablecimientoDestino,
   NomDepartamentoOrigen, NomProvinciaOrigen, NomDistritoOrigen, FecEntregaTransportista)
VALUES
  (1, '2026-12-01', '09:15:00', '09', 'T001-00000001',
   '6', '20500000003', 'DISTRIBUIDORA LIMA NORTE S.A.C.', 'logistica@limanorte.com.pe',
   'ENTREGA EN HORARIO DE 8:00 A 17:00', NULL, NULL, NULL, NULL,
   NULL, NULL, NULL,
   '01', 'VENTA', 'KGM', 1250.50, 25,
   '01', '2026-12-02',
   '6', '20600000002', 'TRANSPORTES RAPIDOS DEL CENTRO S.A.C.',
   NULL, '1', '45678912',
   '150135', 'AV. INDUSTRIAL 3500 - SAN MARTIN DE PORRES', NULL, '150101', 'AV. CENTRAL 1050 - CERCADO DE LIMA',
   NULL, '2.1', '2.0', 1, 1, 1,
   'PC-ALMACEN', 1, '2026-12-01 09:15:00', '2026-12-01 09:15:00',
   'TRANSPORTES RAPIDOS DEL CENTRO S.A.C.', NULL, '0000', NULL,
   'LIMA', 'LIMA', 'LIMA', '2026-12-02'),
  (2, '2026-12-10', '16:40:00', '09', 'T001-00000002',
   '6', '20100000001', 'COMERCIALIZADORA ANDINA DEL PACIFICO S.A.C.', 'almacen@andinapacifico.com.pe',
   NULL, NULL, NULL, '50', '118-2026-10-012345',
   NULL, NULL, NULL,
   '08', 'IMPORTACION', 'KGM', 480.00, 10,
   '02', '2026-12-11',
   NULL, NULL, NULL,
   'ABC123', '1', '41234567',
   '150101', 'AV. CENTRAL 1050 - CERCADO DE LIMA', 'ABC123', '070101', 'AV. AEROPUERTO S/N - TERMINAL DE CARGA - CALLAO',
   'LIM', '2.1', '2.0', 1, 1, 1,
   'PC-ALMACEN', 1, '2026-12-10 16:40:00', '2026-12-10 16:40:00',
   'CONDUCTOR DE PRUEBA', 'Q41234567', NULL, NULL,
   'CALLAO', 'CALLAO', 'CALLAO', NULL);

INSERT INTO MIRATIX_DATA.miratix_guia_remision_detalle
  (IdGuiaRemisionDetalle, IdGuiaRemision, NroOrdenItem, CodProducto, CodUnidadMedida, Cantidad, DescripcionProducto)
VALUES
  (1, 1, 1, 'PRD-0001', 'NIU', 20.00, 'CEMENTO PORTLAND TIPO I BOLSA 42.5 KG'),
  (2, 1, 2, 'PRD-0002', 'KGM', 400.50, 'FIERRO CORRUGADO 1/2" X 9 M'),
  (3, 2, 1, 'IMP-0101', 'NIU', 6.00, 'BOMBA CENTRIFUGA 2 HP 220 V'),
  (4, 2, 2, 'IMP-0102', 'NIU', 4.00, 'TABLERO ELECTRICO DE CONTROL TRIFASICO');

-- Carrier's waybills (31): the carrier is the emitter.
INSERT INTO MIRATIX_DATA.miratix_guia_transportista
  (IdGuiaTransportista, VersionUbl, VersionDoc, NumCorrelativo, FechaEmision, HoraEmision, CodTipoDocumentoSunat,
   ObsGuiaTransportista, CodTipoDocumentoIdentidadTransportista, NumDocumentoIdentidadTransportista, RazonSocialTransportista,
   EmailDestinatario, NumRegistroMtcTransportista, CodEntidadAutorizacionTransportista, NumAutorizacionTransportista,
   CodTipoDocumentoRelacionado, NumDocumentoRelacionado, NombreDocumentoRelacionado, RucEmisorDocumentoRelacionado,
   CodTipoDocumentoIdentidadRemitente, NumDocumentoIdentidadRemitente, RazonSocialRemitente,
   CodTipoDocumentoIdentidadDestinatario, NumDocumentoIdentidadDestinatario, RazonSocialDestinatario,
   UbigeoPuntoPartida, DireccionPuntoPartida, GeoReferenciaLongitudPuntoPartida, GeoReferenciaLatitudPuntoPartida,
   UbigeoPuntoLlegada, DireccionPuntoLlegada, GeoReferenciaLongitudPuntoLlegada, GeoReferenciaLatitudPuntoLlegada,
   NumPlacaVehiculoPrincipal, NumTarjetaCirculacionVehiculoPrincipal,
   NumPlacaVehiculoSecundarioUno, NumTarjetaCirculacionVehiculoSecundarioUno,
   CodTipoDocumentoIdentidadConductorPrincipal, NumDocumentoIdentidadConductorPrincipal,
   NombreConductorPrincipal, ApellidosConductorPrincipal, NumLicenciaConductorPrincipal,
   FechaInicioTraslado, CodUnidadMedidaPesoBruto, PesoBruto, TotalBultos,
   IdTrasladoTotalBienes, IdRetornoEnvasesVacios, IdRetornoVehiculoVacio, IdTransbordoProgramado, IdTransporteSubContratado,
   TipoFletePagado, CodMotivoTraslado, DesMotivoTraslado, CodTipoMedioTransporte,
   Estado, EstadoGuiaTransportista, EstadoWeb, Maquina, IdUsuario, FechaHoraSistemaExterno, FechaRegistro)
VALUES
  (1, '2.1', '2.0', 'V001-00000001', '2026-12-01', '10:30:00', '31',
   'MERCADERIA FRAGIL', '6', '20100000001', 'COMERCIALIZADORA ANDINA DEL PACIFICO S.A.C.',
   'recepcion@limanorte.com.pe', '15123456CNG', NULL, NULL,
   '01', 'F001-00000123', 'Factura', '20500000003',
   '6', '20500000003', 'DISTRIBUIDORA LIMA NORTE S.A.C.',
   '6', '20600000004', 'SUMINISTROS INDUSTRIALES DEL SUR S.A.C.',
   '150101', 'AV. CENTRAL 1050 - CERCADO DE LIMA', '-77.035625', '-12.050386',
   '040101', 'CAL. MERCADERES 410 - AREQUIPA', '-71.536950', '-16.398803',
   'ABC123', 'TUC15M26000123',
   NULL, NULL,
   '1', '45678912', 'CONDUCTOR', 'DE PRUEBA', 'Q45678912',
   '2026-12-02', 'KGM', 850.00, 12,
   1, 0, 0, 0, 0,
   'SUNAT_Envio_IndicadorPagadorFlete_Remitente', '01', 'VENTA', '01',
   1, 1, 1, 'PC-TRANSPORTE', 1, '2026-12-01 10:30:00', '2026-12-01 10:30:00'),
  (2, '2.1', '2.0', 'V001-00000002', '2026-12-10', '07:45:00', '31',
   NULL, '6', '20100000001', 'COMERCIALIZADORA ANDINA DEL PACIFICO S.A.C.',
   NULL, '15123456CNG', NULL, NULL,
   NULL, NULL, NULL, NULL,
   '6', '20600000004', 'SUMINISTROS INDUSTRIALES DEL SUR S.A.C.',
   '6', '20500000003', 'DISTRIBUIDORA LIMA NORTE S.A.C.',
   '040101', 'CAL. MERCADERES 410 - AREQUIPA', NULL, NULL,
   '150135', 'AV. INDUSTRIAL 3500 - SAN MARTIN DE PORRES', NULL, NULL,
   'XYZ987', 'TUC15M26000456',
   'T1Z456', 'TUC15M26000789',
   '1', '41234567', 'CONDUCTOR', 'SEGUNDO DE PRUEBA', 'Q41234567',
   '2026-12-10', 'KGM', 2300.75, 40,
   NULL, NULL, NULL, NULL, NULL,
   NULL, '01', 'VENTA', '01',
   1, 1, 1, 'PC-TRANSPORTE', 1, '2026-12-10 07:45:00', '2026-12-10 07:45:00');

INSERT INTO MIRATIX_DATA.miratix_guia_transportista_detalle
  (IdGuiaTransportistaDetalle, IdGuiaTransportista, NroOrdenItem, CodProducto, IdBienNormalizado,
   CodProductoSunat, CodPartidaArancelaria, CodUnidadMedida, Cantidad, DescripcionProducto)
VALUES
  (1, 1, 1, 'PRD-0101', NULL, '30111601', NULL, 'NIU', 30.00, 'CAJAS DE CERAMICA PARA PISO 60X60'),
  (2, 1, 2, 'PRD-0102', 0, NULL, NULL, 'KGM', 150.00, 'PEGAMENTO PARA CERAMICA EN POLVO'),
  (3, 2, 1, 'PRD-0201', NULL, NULL, '8413702000', 'NIU', 8.00, 'MOTOBOMBAS ELECTRICAS'),
  (4, 2, 2, 'PRD-0202', NULL, NULL, NULL, 'NIU', 32.00, 'TUBOS PVC 4" X 5 M');

-- Debit notes (08) on invoice F001-00000123, IGV 18%.
INSERT INTO MIRATIX_DATA.miratix_nota_debito
  (IdNotaDebito, FecEmisionNotaDebito, HoraEmisionNotaDebito, CodTipoDocumentoSunat, NumCorrelativo, CodMonedaNotaDebito,
   CodTipoNotaDebito, DesTipoNotaDebito, DesMotivoNotaDebito, CodTipoComprobanteReferencia, NroComprobanteReferencia,
   CodTipoDocIdentidadAdquiriente, NumDocIdentidadAdquiriente, RazonSocialAdquiriente, EmailAdquiriente, DireccionAdquiriente,
   CodVentasGravadas, TotalVentasGravadas, CodVentasInafectas, TotalVentasInafectas, CodVentasExoneradas, TotalVentasExoneradas,
   TotalIgvNotaDebito, CodTributoIgv, CodTributoInternacionalIgv, NomTributoIgv,
   TotalIsc, CodTributoIsc, CodTributoInternacionalIsc, NomTributoIsc,
   TotalOtrosTributos, CodOtrosTributos, CodInternacionalOtrosTributos, NomOtrosTributos,
   TotalOtrosCargos, CodTotalDescuentos, TotalDescuentos, ImporteTotalNotaDebito, PorcIgvNotaDebito,
   CodLeyendaNotaDebito, DesLeyendaNotaDebito, VersionUbl, VersionDoc, Estado, EstadoNotaDebito, EstadoWeb,
   Maquina, IdUsuario, FechaHoraSistemaExterno, FechaRegistro, CodTipoTributo_C05)
VALUES
  (1, '2026-12-01', '11:00:00', '08', 'FD01-00000001', 'PEN',
   '01', 'INTERESES POR MORA', 'PAGO FUERA DE PLAZO DE LA FACTURA F001-00000123', '01', 'F001-00000123',
   '6', '20500000003', 'DISTRIBUIDORA LIMA NORTE S.A.C.', 'facturacion@limanorte.com.pe', 'AV. INDUSTRIAL 3500 - SAN MARTIN DE PORRES',
   '1001', 150.00, '1002', 0.00, '1003', 0.00,
   27.00, '1000', 'VAT', 'IGV',
   0.00, '2000', 'EXC', 'ISC',
   0.00, '9999', 'OTH', 'OTROS',
   0.00, '2005', 0.00, 177.00, 18.00,
   '1000', 'CIENTO SETENTA Y SIETE CON 00/100 SOLES', '2.1', '2.0', 1, 1, 1,
   'PC-CAJA', 1, '2026-12-01 11:00:00', '2026-12-01 11:00:00', '1000'),
  (2, '2026-12-10', '15:20:00', '08', 'FD01-00000002', 'PEN',
   '02', 'AUMENTO EN EL VALOR', 'AJUSTE DE PRECIO PACTADO EN LA FACTURA F001-00000123', '01', 'F001-00000123',
   '6', '20500000003', 'DISTRIBUIDORA LIMA NORTE S.A.C.', 'facturacion@limanorte.com.pe', 'AV. INDUSTRIAL 3500 - SAN MARTIN DE PORRES',
   '1001', 280.00, '1002', 0.00, '1003', 0.00,
   50.40, '1000', 'VAT', 'IGV',
   0.00, '2000', 'EXC', 'ISC',
   0.00, '9999', 'OTH', 'OTROS',
   0.00, '2005', 0.00, 330.40, 18.00,
   '1000', 'TRESCIENTOS TREINTA CON 40/100 SOLES', '2.1', '2.0', 1, 1, 1,
   'PC-CAJA', 1, '2026-12-10 15:20:00', '2026-12-10 15:20:00', '1000');

INSERT INTO MIRATIX_DATA.miratix_nota_debito_detalle
  (IdNotaDebitoDetalle, IdNotaDebito, NumOrdenItem, CodUnidadMedida, Cantidad, CodProducto, Descripcion, TipoPrecio,
   ValorUnitario, PrecioUnitario, TipoAfectacion, CodTributoIgv, CodTributoInternacionalIgv, NomTributoIgv, ValorIgv, TotalIgv,
   CodTributoIsc, CodTributoInternacionalIsc, NomTributoIsc, TipoSistemaIsc, ValorIsc, TotalIsc,
   TotalValor, TotalPrecio, PrecioReferencialProducto)
VALUES
  (1, 1, 1, 'ZZ', 1.00, 'SRV-INT', 'INTERESES MORATORIOS DEL 01/11/2026 AL 30/11/2026', '01',
   100.00, 118.00, '10', '1000', 'VAT', 'IGV', 18.00, 18.00, '2000', 'EXC', 'ISC', NULL, 0.00, 0.00, 100.00, 118.00, 0.00),
  (2, 1, 2, 'NIU', 2.00, 'SRV-GAS', 'GASTOS ADMINISTRATIVOS DE COBRANZA', '01',
   25.00, 29.50, '10', '1000', 'VAT', 'IGV', 4.50, 9.00, '2000', 'EXC', 'ISC', NULL, 0.00, 0.00, 50.00, 59.00, 0.00),
  (3, 2, 1, 'NIU', 10.00, 'PRD-0001', 'AJUSTE DE PRECIO CEMENTO PORTLAND TIPO I', '01',
   20.00, 23.60, '10', '1000', 'VAT', 'IGV', 3.60, 36.00, '2000', 'EXC', 'ISC', NULL, 0.00, 0.00, 200.00, 236.00, 0.00),
  (4, 2, 2, 'KGM', 40.00, 'PRD-0002', 'AJUSTE DE PRECIO FIERRO CORRUGADO 1/2"', '01',
   2.00, 2.36, '10', '1000', 'VAT', 'IGV', 0.36, 14.40, '2000', 'EXC', 'ISC', NULL, 0.00, 0.00, 80.00, 94.40, 0.00);

-- Withholding certificates (20), regime 01 at 3%; the second has a USD invoice.
INSERT INTO MIRATIX_DATA.miratix_retencion
  (IdRetencion, SerieNumero, FechaEmision,
   EmisorRuc, EmisorTipoDoc, EmisorNombreComercial, EmisorRazonSocial, EmisorUbigeo, EmisorDireccion, EmisorUrbanizacion,
   EmisorProvincia, EmisorDepartamento, EmisorDistrito, EmisorPais,
   ProveedorRuc, ProveedorTipoDoc, ProveedorNombreComercial, ProveedorRazonSocial, ProveedorUbigeo, ProveedorDireccion,
   ProveedorUrbanizacion, ProveedorProvincia, ProveedorDepartamento, ProveedorDistrito, ProveedorPais, ProveedorEmail,
   RegimenRetencionCodigo, TasaRetencion, Observaciones, TotalRetenidoPEN, TotalPagadoPEN,
   IdEstadoSunat, IdEstadoWeb, IdEstadoRetencion, FecRegistro)
VALUES
  (1, 'R001-00000001', '2026-12-01',
   '20100000001', '6', 'ANDINA DEL PACIFICO', 'COMERCIALIZADORA ANDINA DEL PACIFICO S.A.C.', '150101',
   'AV. CENTRAL 1050', 'CERCADO DE LIMA', 'LIMA', 'LIMA', 'LIMA', 'PE',
   '20600000004', '6', 'SUMINISTROS DEL SUR', 'SUMINISTROS INDUSTRIALES DEL SUR S.A.C.', '040101', 'CAL. MERCADERES 410',
   'CERCADO', 'AREQUIPA', 'AREQUIPA', 'AREQUIPA', 'PE', 'cobranzas@suministrosdelsur.com.pe',
   '01', 3.00, 'RETENCION POR PAGO DE FACTURAS DE NOVIEMBRE', 106.20, 3433.80,
   1, 1, 1, '2026-12-01 12:00:00'),
  (2, 'R001-00000002', '2026-12-10',
   '20100000001', '6', 'ANDINA DEL PACIFICO', 'COMERCIALIZADORA ANDINA DEL PACIFICO S.A.C.', '150101',
   'AV. CENTRAL 1050', 'CERCADO DE LIMA', 'LIMA', 'LIMA', 'LIMA', 'PE',
   '20600000004', '6', 'SUMINISTROS DEL SUR', 'SUMINISTROS INDUSTRIALES DEL SUR S.A.C.', '040101', 'CAL. MERCADERES 410',
   'CERCADO', 'AREQUIPA', 'AREQUIPA', 'AREQUIPA', 'PE', 'cobranzas@suministrosdelsur.com.pe',
   '01', 3.00, NULL, 130.20, 4209.80,
   1, 1, 1, '2026-12-10 12:00:00');

INSERT INTO MIRATIX_DATA.miratix_retencion_detalle
  (IdRetencionItem, IdRetencion, ItemOrden, DocRelTipoCodigo, DocRelNumero, DocRelFechaEmision, DocRelImporteTotal, DocRelMoneda,
   PagoFecha, PagoNumero, PagoImporte, PagoMoneda, RetImportePEN, RetFecha, NetoPagadoPEN,
   TcMonedaOrigen, TcMonedaDestino, TcFactor, TcFecha)
VALUES
  (1, 1, 1, '01', 'F001-00000456', '2026-11-20', 1180.00, 'PEN', '2026-12-01', '1', 1180.00, 'PEN', 35.40, '2026-12-01', 1144.60,
   NULL, NULL, 1.000000, NULL),
  (2, 1, 2, '01', 'F001-00000457', '2026-11-25', 2360.00, 'PEN', '2026-12-01', '1', 2360.00, 'PEN', 70.80, '2026-12-01', 2289.20,
   NULL, NULL, 1.000000, NULL),
  (3, 2, 1, '01', 'F001-00000470', '2026-11-28', 590.00, 'PEN', '2026-12-10', '1', 590.00, 'PEN', 17.70, '2026-12-10', 572.30,
   NULL, NULL, 1.000000, NULL),
  (4, 2, 2, '01', 'F001-00000471', '2026-11-30', 1000.00, 'USD', '2026-12-10', '1', 1000.00, 'USD', 112.50, '2026-12-10', 3637.50,
   'USD', 'PEN', 3.750000, '2026-12-10');

INSERT INTO CE_DATA.miratix_local (IdLocal, CodLocal, NomLocal, DireccionLocal) VALUES
  (1, '0000', 'OFICINA PRINCIPAL', 'AV. CENTRAL 1050 - CERCADO DE LIMA'),
  (2, '0001', 'ALMACEN CALLAO', 'AV. AEROPUERTO 2850 - CALLAO');
