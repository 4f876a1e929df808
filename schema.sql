-- The database of AuditaNETConsumoZ: plain SQL that SQL Server and SQLite both accept.

-- Books catalogue: the header and detail table of each book.
CREATE TABLE eBOOK (
    BookName NVARCHAR(100) NOT NULL PRIMARY KEY,
    HeaderTableName NVARCHAR(100) NULL,
    DetailTableName NVARCHAR(100) NULL
);
INSERT INTO eBOOK (BookName, HeaderTableName, DetailTableName) VALUES ('gMaestraSAT', 'gMaestraSAT', NULL);
INSERT INTO eBOOK (BookName, HeaderTableName, DetailTableName) VALUES ('gComprobanteSATENC', 'gComprobanteSATENC', 'gComprobanteSATDET');

-- Ledger header of book gMaestraSAT: one row a document.
CREATE TABLE gMaestraSAT (
    NUM_DOC NUMERIC(9, 0) NOT NULL PRIMARY KEY,
    AgrupacionId INT NULL,
    Año INT NULL,
    Mes NVARCHAR(255) NULL,
    Origen NVARCHAR(100) NULL,
    TipoComprobante NVARCHAR(255) NULL,
    Serie NVARCHAR(100) NULL,
    Folio NVARCHAR(100) NULL,
    uuid NVARCHAR(300) NULL,
    Sucursal NVARCHAR(100) NULL,
    RFCEmisor NVARCHAR(300) NULL,
    RazonSocialEmisor NVARCHAR(500) NULL,
    RFCReceptor NVARCHAR(300) NULL,
    RazonSocialReceptor NVARCHAR(500) NULL,
    Subtotal FLOAT NULL,
    Descuento FLOAT NULL,
    Iva FLOAT NULL,
    Total FLOAT NULL,
    Moneda NVARCHAR(500) NULL,
    TipoDeCambio FLOAT NULL,
    Cancelado BIT NULL,
    CanceladoContabilizado BIT NULL,
    AcuseCancelado NVARCHAR(4000) NULL,
    FechaCancelacion DATETIME NULL,
    FechaCambioEstatus DATETIME NULL,
    Informacion NVARCHAR(4000) NULL,
    IsValid BIT NULL,
    XML NVARCHAR(4000) NULL,
    IdPDF INT NULL,
    ClaveNomina NVARCHAR(300) NULL,
    TipoNomina NVARCHAR(300) NULL,
    PeriodicidadPago NVARCHAR(300) NULL,
    FechaTimbrado DATETIME NULL,
    FechaPago DATETIME NULL,
    FechaFacturacion DATETIME NULL,
    FechaGeneracionPoliza DATETIME NULL,
    PolizaGenerada BIT NULL,
    ISHPorcentaje FLOAT NULL,
    ISHImporte FLOAT NULL,
    MontoPago FLOAT NULL,
    VersionCFDI NVARCHAR(100) NULL,
    FormaDePago NVARCHAR(500) NULL,
    MetodoDePago NVARCHAR(500) NULL,
    EstatusSAT NVARCHAR(50) NULL,
    FechaIniSAT NVARCHAR(50) NULL,
    FechaUltSAT NVARCHAR(50) NULL,
    LugarExpedicion NVARCHAR(500) NULL,
    Observaciones1 NVARCHAR(500) NULL,
    Observaciones2 NVARCHAR(500) NULL,
    Observaciones3 NVARCHAR(500) NULL,
    Observaciones4 NVARCHAR(500) NULL,
    Observaciones5 NVARCHAR(500) NULL
);

-- Voucher header and detail of book gComprobanteSATENC.
CREATE TABLE gComprobanteSATENC (
    NUM_DOC INT NOT NULL PRIMARY KEY,
    idgmaestrasat INT NULL
);
CREATE TABLE gComprobanteSATDET (
    NUM_DOC INT NOT NULL,
    ClaveProdServ NVARCHAR(50) NULL
);

-- Locks: des_bloq 'aud_userserie' or 'aud_usersucursal', active with Estatus 'A'.
CREATE TABLE dbconf_bloq (
    cve_bloq INT NOT NULL PRIMARY KEY,
    des_bloq NVARCHAR(100) NULL,
    Estatus NVARCHAR(1) NULL
);
CREATE TABLE Aud_UserSerie (
    num_doc INT NOT NULL PRIMARY KEY,
    AsignadoAUsuario NVARCHAR(50) NULL,
    Serie NVARCHAR(100) NULL
);
CREATE TABLE Aud_UserSucursal (
    num_doc INT NOT NULL PRIMARY KEY,
    AsignadoAUsuario NVARCHAR(50) NULL,
    Sucursal NVARCHAR(100) NULL
);

-- Taxes per document: each tax (IMP) of a ledger document and its amount in the document's currency.
CREATE TABLE gMaestraSAT_Impuestos (
    NUM_DOC NUMERIC(9, 0) NOT NULL,
    IMP NVARCHAR(50) NOT NULL,
    Importe FLOAT NULL
);

-- The log that CLS_BitacoraBAL writes.
CREATE TABLE Aud_Bitacora (
    Fecha DATETIME NULL,
    Usuario NVARCHAR(50) NULL,
    Proceso NVARCHAR(100) NULL,
    Archivo NVARCHAR(500) NULL,
    Ruta NVARCHAR(500) NULL,
    Numero INT NULL,
    Mensaje NVARCHAR(4000) NULL,
    Origen NVARCHAR(100) NULL,
    Observaciones NVARCHAR(4000) NULL
);
