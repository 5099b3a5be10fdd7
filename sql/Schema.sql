-- For an empty Facturak or archive database, as one batch. MAESTRA maps book keys to tables.
CREATE TABLE MAESTRA (BOOK NVARCHAR(50) PRIMARY KEY, TABLA_ENC NVARCHAR(128), TABLA_DET NVARCHAR(128))
CREATE TABLE dbconf_bloq (des_bloq NVARCHAR(50), fol_act INT, estatus NVARCHAR(1))
CREATE TABLE FK_Maestra (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, UUID NVARCHAR(50), Cancelado BIT)
CREATE TABLE FK_ComprobanteENC (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, IDGMAESTRA INT)
CREATE TABLE FK_ComprobanteDET (IDDET INT IDENTITY(1,1) PRIMARY KEY, NUM_DOC INT, CLAVEGUIDDET NVARCHAR(50))
CREATE TABLE FK_ImpuestoProducto (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, IDDETALLE INT, CLAVEGUIDDET NVARCHAR(50))
CREATE TABLE FK_Traslados (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, IDCOMPROBANTE INT)
CREATE TABLE FK_Retenciones (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, IDCOMPROBANTE INT)
CREATE TABLE FK_PagosPago (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, OPERACIONID INT)
CREATE TABLE FK_PagosDoctoRelacionado (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, OPERACIONID INT)
CREATE TABLE FK_PagosImpuestos (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, OPERACIONID INT)
CREATE TABLE FK_PagosTraslado (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, OPERACIONID INT)
CREATE TABLE FK_PagosRetencion (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, OPERACIONID INT)
CREATE TABLE FK_PagosTotales (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, OperacionId INT)
CREATE TABLE FK_Recibos (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, COMPROBANTEID INT)
CREATE TABLE FK_ComercioExterior (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, OPERACIONID INT)
CREATE TABLE FK_ComercioExteriorMercancia (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, OPERACIONID INT)
CREATE TABLE FK_MercanciaDescripcionEspecifica (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, OPERACIONID INT)
CREATE TABLE FK_AddendaNumOrden (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, UUID NVARCHAR(50))
CREATE TABLE FK_EstadoDeCuentaCombustible (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, UUID NVARCHAR(50))
CREATE TABLE FK_ValesDeDespensa (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, UUID NVARCHAR(50))
CREATE TABLE FK_ValesDeDespensaDET (IDDET INT IDENTITY(1,1) PRIMARY KEY, NUM_DOC INT)
CREATE TABLE FK_CuentaTerceros (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, MAESTRAID INT)
CREATE TABLE FK_TipoRelacionCFDI (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, IdOperacion INT, UUIDMaestra NVARCHAR(50))
CREATE TABLE FK_UUIDRelacionadoCFDI (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, IdOperacion INT, UUIDMaestra NVARCHAR(50))
CREATE TABLE FK_ReceivedCFD (NUM_DOC INT IDENTITY(1,1) PRIMARY KEY, UUID NVARCHAR(50), IsCancelledSAT BIT, IsCancelledInGuardata BIT)
INSERT INTO MAESTRA (BOOK, TABLA_ENC) VALUES
('gMaestra', 'FK_Maestra'),
('gImpuestoProducto', 'FK_ImpuestoProducto'),
('gTraslados', 'FK_Traslados'),
('gRetenciones', 'FK_Retenciones'),
('ComplementosPagosPago', 'FK_PagosPago'),
('ComplementosPagosDoctoRelacionado', 'FK_PagosDoctoRelacionado'),
('ComplementosPagosImpuestos', 'FK_PagosImpuestos'),
('ComplementosPagosTraslado', 'FK_PagosTraslado'),
('ComplementosPagosRetencion', 'FK_PagosRetencion'),
('ComplementosPagosTotales', 'FK_PagosTotales'),
('gRecibos', 'FK_Recibos'),
('gComercioExterior', 'FK_ComercioExterior'),
('gComercioExteriorMercancia', 'FK_ComercioExteriorMercancia'),
('gMercanciaDescripcionEspecifica', 'FK_MercanciaDescripcionEspecifica'),
('AddendaNumOrden', 'FK_AddendaNumOrden'),
('EstadoDeCuentaCombustible', 'FK_EstadoDeCuentaCombustible'),
('ACuentaTerceros', 'FK_CuentaTerceros'),
('TipoRelacionCFDI', 'FK_TipoRelacionCFDI'),
('UUIDRelacionadoCFDI', 'FK_UUIDRelacionadoCFDI'),
('eFact_ReceivedCFD', 'FK_ReceivedCFD')
INSERT INTO MAESTRA VALUES ('gComprobanteENC', 'FK_ComprobanteENC', 'FK_ComprobanteDET'), ('ValesDeDespensa', 'FK_ValesDeDespensa', 'FK_ValesDeDespensaDET')
