-- Test data beside example/seed.sql (which the tests load first): catalogs, debit notes,
-- withholding certificates and the web database's locals.

INSERT INTO MIRATIX_DATA.miratix_intervalo_envio (IdIntervaloEnvio, IdServicio, IntervaloMinutos) VALUES
  (1, 1, 1),
  (2, 2, 5),
  (3, 3, 10);

INSERT INTO MIRATIX_DATA.miratix_proveedor_electronico (IdProveedor, DesProveedor, IsFE, IsGRE) VALUES
  (1, 'SUNAT - SEE DEL CONTRIBUYENTE', 1, 1),
  (2, 'OPERADOR DE SERVICIOS ELECTRONICOS', 1, 0),
  (3, 'PROVEEDOR API GRE', 0, 1);

-- Names with Ñ and accented vowels, which each document's XML and its zipped copy must keep.
UPDATE MIRATIX_DATA.miratix_guia_remision SET RazonSocialDestinatario = 'COMERCIAL MUÑOZ & HIJOS S.A.C.' WHERE IdGuiaRemision = 1;
UPDATE MIRATIX_DATA.miratix_guia_remision SET RazonSocialDestinatario = 'JOSÉ ÑAHUI QUISPE' WHERE IdGuiaRemision = 2;
UPDATE MIRATIX_DATA.miratix_guia_transportista SET RazonSocialDestinatario = 'FERRETERÍA SÁNCHEZ E.I.R.L.';
UPDATE MIRATIX_DATA.miratix_guia_transportista_detalle SET IdBienNormalizado = 1 WHERE IdGuiaTransportistaDetalle = 2;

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
   '6', '20500000003', 'COMERCIAL MUÑOZ & HIJOS S.A.C.', 'facturacion@limanorte.com.pe', 'AV. INDUSTRIAL 3500 - SAN MARTIN DE PORRES',
   '1001', 150.00, '1002', 0.00, '1003', 0.00,
   27.00, '1000', 'VAT', 'IGV',
   0.00, '2000', 'EXC', 'ISC',
   0.00, '9999', 'OTH', 'OTROS',
   0.00, '2005', 0.00, 177.00, 18.00,
   '1000', 'CIENTO SETENTA Y SIETE CON 00/100 SOLES', '2.1', '2.0', 1, 1, 1,
   'PC-CAJA', 1, '2026-12-01 11:00:00', '2026-12-01 11:00:00', '1000'),
  (2, '2026-12-10', '15:20:00', '08', 'FD01-00000002', 'PEN',
   '02', 'AUMENTO EN EL VALOR', 'AJUSTE DE PRECIO PACTADO EN LA FACTURA F001-00000123', '01', 'F001-00000123',
   '6', '20500000003', 'COMERCIAL MUÑOZ & HIJOS S.A.C.', 'facturacion@limanorte.com.pe', 'AV. INDUSTRIAL 3500 - SAN MARTIN DE PORRES',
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
  (2, 1, 2, 'NIU', 1000.00, 'SRV-GAS', 'GASTOS ADMINISTRATIVOS DE COBRANZA', '01',
   0.05, 0.06, '10', '1000', 'VAT', 'IGV', 0.01, 9.00, '2000', 'EXC', 'ISC', NULL, 0.00, 0.00, 50.00, 59.00, 0.00),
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
   '20600000004', '6', 'SUMINISTROS DEL SUR', 'JOSÉ ÑAHUI QUISPE', '040101', 'CAL. MERCADERES 410',
   'CERCADO', 'AREQUIPA', 'AREQUIPA', 'AREQUIPA', 'PE', 'cobranzas@suministrosdelsur.com.pe',
   '01', 3.00, 'RETENCION POR PAGO DE FACTURAS DE NOVIEMBRE', 106.20, 3433.80,
   1, 1, 1, '2026-12-01 12:00:00'),
  (2, 'R001-00000002', '2026-12-10',
   '20100000001', '6', 'ANDINA DEL PACIFICO', 'COMERCIALIZADORA ANDINA DEL PACIFICO S.A.C.', '150101',
   'AV. CENTRAL 1050', 'CERCADO DE LIMA', 'LIMA', 'LIMA', 'LIMA', 'PE',
   '20600000004', '6', 'SUMINISTROS DEL SUR', 'JOSÉ ÑAHUI QUISPE', '040101', 'CAL. MERCADERES 410',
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
