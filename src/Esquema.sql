-- Tablas y procedimientos de la base de datos contable que usan las clases de Migradores.
-- T-SQL para SQL Server; los lotes van separados por GO.

CREATE TABLE conTipoAnalisis (
    tipoAnalisis int NOT NULL PRIMARY KEY,
    descripcion varchar(100) NULL
)
GO
CREATE TABLE ConAnalisis (
    tipoAnalisis int NOT NULL,
    codigoAnalisis int NOT NULL,
    descripcion varchar(100) NULL,
    ctacontable varchar(20) NULL,
    PRIMARY KEY (tipoAnalisis, codigoAnalisis)
)
GO
CREATE TABLE conBancos (
    idBanco int NOT NULL PRIMARY KEY,
    nombre varchar(100) NULL,
    codsbif varchar(10) NULL
)
GO
CREATE TABLE conContactos (
    rutcte numeric(12, 0) NOT NULL,
    codsuc int NOT NULL,
    codcon int NOT NULL,
    dircon varchar(100) NULL,
    nomcon varchar(100) NULL,
    carcon varchar(50) NULL,
    emacon varchar(100) NULL,
    foncon1 varchar(20) NULL,
    foncon2 varchar(20) NULL,
    faxcon1 varchar(20) NULL,
    coment varchar(255) NULL,
    loging varchar(20) NULL,
    fecing datetime NULL,
    logmod varchar(20) NULL,
    fecmod datetime NULL,
    PRIMARY KEY (rutcte, codsuc, codcon)
)
GO
CREATE TABLE ConItem (
    codigo int NOT NULL PRIMARY KEY,
    descripcion varchar(100) NULL,
    cuenta varchar(20) NULL,
    fecmod datetime NULL
)
GO
CREATE TABLE ConMonedas (
    codmon int NOT NULL PRIMARY KEY,
    nommon varchar(50) NULL,
    sigmon varchar(10) NULL,
    mandec varchar(10) NULL
)
GO
CREATE TABLE conParidades (
    codmon int NOT NULL,
    fecpar datetime NOT NULL,
    monpar numeric(18, 4) NULL,
    loging varchar(20) NULL,
    fecing datetime NULL,
    logmod varchar(20) NULL,
    fecmod datetime NULL,
    PRIMARY KEY (codmon, fecpar)
)
GO
CREATE TABLE VenParidades (
    codmon int NOT NULL,
    año int NOT NULL,
    dia int NOT NULL,
    mes01 numeric(18, 4) NULL,
    mes02 numeric(18, 4) NULL,
    mes03 numeric(18, 4) NULL,
    mes04 numeric(18, 4) NULL,
    mes05 numeric(18, 4) NULL,
    mes06 numeric(18, 4) NULL,
    mes07 numeric(18, 4) NULL,
    mes08 numeric(18, 4) NULL,
    mes09 numeric(18, 4) NULL,
    mes10 numeric(18, 4) NULL,
    mes11 numeric(18, 4) NULL,
    mes12 numeric(18, 4) NULL,
    loging varchar(20) NULL,
    fecing datetime NULL,
    logmod varchar(20) NULL,
    fecmod datetime NULL,
    PRIMARY KEY (codmon, año, dia)
)
GO
CREATE TABLE VenPeriodos (
    año int NOT NULL PRIMARY KEY,
    mes01 bit NULL,
    mes02 bit NULL,
    mes03 bit NULL,
    mes04 bit NULL,
    mes05 bit NULL,
    mes06 bit NULL,
    mes07 bit NULL,
    mes08 bit NULL,
    mes09 bit NULL,
    mes10 bit NULL,
    mes11 bit NULL,
    mes12 bit NULL,
    loging varchar(20) NULL,
    fecing datetime NULL,
    logmod varchar(20) NULL,
    fecmod datetime NULL
)
GO
CREATE TABLE conPlanCuentas (
    periodo int NOT NULL,
    cuenta varchar(20) NOT NULL,
    descripcion varchar(100) NULL,
    marcaCtacte int NULL,
    marcaDocumento int NULL,
    marcaItem int NULL,
    marcaMoneda int NULL,
    marcaNegocio int NULL,
    marcaAnalisis int NULL,
    tipoAnalisis int NULL,
    Ifrs varchar(20) NULL,
    ClasForm1847 varchar(20) NULL,
    CodForm22 varchar(20) NULL,
    Naturaleza int NULL,
    Clase int NULL,
    Subclase int NULL,
    Imputacion int NULL,
    loging varchar(20) NULL,
    fecing datetime NULL,
    logmod varchar(20) NULL,
    fecmod datetime NULL,
    PRIMARY KEY (periodo, cuenta)
)
GO
CREATE TABLE conPlanIFRS (
    periodo int NOT NULL,
    cuenta varchar(20) NOT NULL,
    descripcion varchar(100) NULL,
    marcaCtacte int NULL,
    marcaDocumento int NULL,
    marcaItem int NULL,
    marcaMoneda int NULL,
    marcaNegocio int NULL,
    tipoAnalisis int NULL,
    Ifrs varchar(20) NULL,
    ClasForm1847 varchar(20) NULL,
    CodForm22 varchar(20) NULL,
    Naturaleza int NULL,
    Clase int NULL,
    Subclase int NULL,
    Imputacion int NULL,
    loging varchar(20) NULL,
    fecing datetime NULL,
    logmod varchar(20) NULL,
    fecmod datetime NULL,
    PRIMARY KEY (periodo, cuenta)
)
GO
CREATE TABLE VenCondicionPago (
    codpag int NOT NULL PRIMARY KEY,
    nompag varchar(100) NULL,
    candia int NULL,
    tippag int NULL,
    coment varchar(255) NULL,
    loging varchar(20) NULL,
    fecing datetime NULL,
    logmod varchar(20) NULL,
    fecmod datetime NULL,
    cuentacontable varchar(20) NULL,
    cuentacontable2 varchar(20) NULL
)
GO
CREATE TABLE conTipoComprobante (
    codigo int NOT NULL PRIMARY KEY,
    descripcion varchar(100) NULL
)
GO
CREATE TABLE conUnidadNegocio (
    idunineg int NOT NULL PRIMARY KEY,
    descripcion varchar(100) NULL
)
GO
-- Una fila por línea de comprobante.
CREATE TABLE conComprobantes (
    tipo int NOT NULL,
    clasificacion int NULL,
    numero int NOT NULL,
    fecha datetime NOT NULL,
    glosa varchar(255) NULL,
    linea int NOT NULL,
    cuenta varchar(20) NULL,
    debe numeric(18, 2) NULL,
    haber numeric(18, 2) NULL,
    glosa_linea varchar(255) NULL,
    ctacte numeric(12, 0) NULL,
    item int NULL,
    tipo_docto int NULL,
    num_docto numeric(12, 0) NULL,
    vencimiento datetime NULL,
    analisis int NULL,
    uni_negocio int NULL,
    moneda int NULL,
    tasa_cambio numeric(18, 4) NULL,
    grupo int NULL,
    flujo int NULL,
    loging varchar(20) NULL,
    fecing datetime NULL,
    origen varchar(10) NULL
)
GO
CREATE PROCEDURE sp_conComprobante_Ins
    @tipo int, @clasificacion int, @numero int, @fecha datetime, @glosa varchar(255), @linea int,
    @cuenta varchar(20), @debe numeric(18, 2), @haber numeric(18, 2), @glosa_linea varchar(255),
    @ctacte numeric(12, 0), @item int, @tipo_docto int, @num_docto numeric(12, 0),
    @vencimiento datetime, @analisis int, @uni_negocio int, @moneda int,
    @tasa_cambio numeric(18, 4), @grupo int, @flujo int, @loging varchar(20), @origen varchar(10)
AS
INSERT INTO conComprobantes (tipo, clasificacion, numero, fecha, glosa, linea, cuenta, debe, haber,
    glosa_linea, ctacte, item, tipo_docto, num_docto, vencimiento, analisis, uni_negocio, moneda,
    tasa_cambio, grupo, flujo, loging, fecing, origen)
VALUES (@tipo, @clasificacion, @numero, @fecha, @glosa, @linea, @cuenta, @debe, @haber,
    @glosa_linea, @ctacte, @item, @tipo_docto, @num_docto, @vencimiento, @analisis, @uni_negocio,
    @moneda, @tasa_cambio, @grupo, @flujo, @loging, GETDATE(), @origen)
GO
-- Registro de empresas; las clases lo leen en la base peldarex del mismo servidor.
CREATE TABLE Empresas (
    rut numeric(12, 0) NOT NULL PRIMARY KEY,
    empresa varchar(100) NULL,
    dv varchar(1) NULL
)
GO
-- Documentos de los sistemas de ventas, cotizaciones e inventario: sólo las columnas que cuentan
-- los procedimientos de uso.
CREATE TABLE venDocumentos (
    rutcte numeric(12, 0) NULL,
    codsuc int NULL,
    codcon int NULL,
    codpag int NULL,
    codmon int NULL,
    codana int NULL,
    idunineg int NULL
)
GO
CREATE TABLE cotCotizaciones (
    rutcte numeric(12, 0) NULL,
    codsuc int NULL,
    codcon int NULL,
    codpag int NULL,
    codmon int NULL,
    codana int NULL,
    idunineg int NULL
)
GO
CREATE TABLE invDocumentos (
    rutcte numeric(12, 0) NULL,
    codsuc int NULL,
    codcon int NULL,
    codpag int NULL,
    codmon int NULL,
    codana int NULL,
    idunineg int NULL
)
GO
CREATE PROCEDURE sp_ConAnalisis_uso @codana numeric(18, 0)
AS
SELECT (SELECT COUNT(*) FROM venDocumentos WHERE codana = @codana) AS TOTVEN,
       (SELECT COUNT(*) FROM cotCotizaciones WHERE codana = @codana) AS TOTCOT,
       (SELECT COUNT(*) FROM invDocumentos WHERE codana = @codana) AS TOTINV
GO
CREATE PROCEDURE sp_solContacto_uso @rutcte numeric(12, 0), @codsuc numeric(18, 0), @codcon numeric(18, 0)
AS
SELECT (SELECT COUNT(*) FROM venDocumentos WHERE rutcte = @rutcte AND codsuc = @codsuc AND codcon = @codcon) AS TOTVEN,
       (SELECT COUNT(*) FROM cotCotizaciones WHERE rutcte = @rutcte AND codsuc = @codsuc AND codcon = @codcon) AS TOTCOT,
       (SELECT COUNT(*) FROM invDocumentos WHERE rutcte = @rutcte AND codsuc = @codsuc AND codcon = @codcon) AS TOTINV
GO
CREATE PROCEDURE sp_conMoneda_uso @codmon numeric(18, 0)
AS
SELECT (SELECT COUNT(*) FROM venDocumentos WHERE codmon = @codmon) AS TOTVEN,
       (SELECT COUNT(*) FROM cotCotizaciones WHERE codmon = @codmon) AS TOTCOT,
       (SELECT COUNT(*) FROM invDocumentos WHERE codmon = @codmon) AS TOTINV
GO
CREATE PROCEDURE sp_venPago_uso @codpag numeric(18, 0)
AS
SELECT (SELECT COUNT(*) FROM venDocumentos WHERE codpag = @codpag) AS TOTVEN,
       (SELECT COUNT(*) FROM cotCotizaciones WHERE codpag = @codpag) AS TOTCOT,
       (SELECT COUNT(*) FROM invDocumentos WHERE codpag = @codpag) AS TOTINV
GO
CREATE PROCEDURE sp_conUnidadNegocio_uso @idunineg numeric(18, 0)
AS
SELECT (SELECT COUNT(*) FROM venDocumentos WHERE idunineg = @idunineg) AS TOTVEN,
       (SELECT COUNT(*) FROM cotCotizaciones WHERE idunineg = @idunineg) AS TOTCOT,
       (SELECT COUNT(*) FROM invDocumentos WHERE idunineg = @idunineg) AS TOTINV
GO
CREATE PROCEDURE sp_conComprobantes_Sel @tipo int, @numero int, @año int
AS
SELECT * FROM conComprobantes
WHERE tipo = @tipo AND numero = @numero AND YEAR(fecha) = @año
ORDER BY linea
GO
CREATE PROCEDURE sp_cotPlantilla_Empresa @rut numeric(12, 0)
AS
SELECT rut, empresa, dv FROM peldarex.dbo.Empresas WHERE rut = @rut
GO
CREATE PROCEDURE sp_conPlantillaComprobante @tipo int, @numero int
AS
SELECT c.*, p.descripcion AS descripcion_cuenta
FROM conComprobantes c
LEFT JOIN conPlanCuentas p ON p.cuenta = c.cuenta AND p.periodo = YEAR(c.fecha)
WHERE c.tipo = @tipo AND c.numero = @numero
ORDER BY c.linea
GO
