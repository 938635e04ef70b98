-- Example data for MIRATIX_DATA and CE_DATA (MariaDB): the emitter (its certificate relative to the
-- project's root, where run.sh runs the example), the system folder and the waybills of each type.
-- Re-runnable: deletes, then inserts with fixed ids.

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
   'LIMA', 'AV. CENTRAL 1050 - CERCADO DE LIMA', '', 'example/emisor.p12', 'miratix');

INSERT INTO MIRATIX_DATA.miratix_sistema (IdSistema, RutaCarpetaSUNAT) VALUES (1, '/tmp/miratix-example');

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
   NULL, NULL, '0000', NULL,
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
