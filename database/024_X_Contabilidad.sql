-- Part 014 (TContabilidad): the accounting catalogues beside the chart of accounts. The names
-- are ours (README: "Tables of 014 that no line of the sources names"); the columns are those of
-- the 002 records the table classes of 014/src/WELVAVEX/Contabilidad read and write.
-- Entry types: Tipo_Asientos (024_InterfazConta.sql) with the rest of TRegTipoAsientos.
ALTER TABLE Tipo_Asientos ADD Mensual bit NULL
GO
ALTER TABLE Tipo_Asientos ADD Auxiliar bit NULL
GO
ALTER TABLE Tipo_Asientos ADD Fecha_Actualizacion datetime NULL
GO
ALTER TABLE Tipo_Asientos ADD Usuario_Modifica varchar(50) NULL
GO
ALTER TABLE Tipo_Asientos ADD Usuario_Fecha_Actualiza datetime NULL
GO
CREATE TABLE CB_TipoCambio (
    Empresa int NOT NULL,
    Moneda int NOT NULL,
    TipoCambio float NULL,
    Fecha_Actualizacion datetime NULL,
    Fecha datetime NULL,
    Compra bit NULL,
    Venta float NULL
)
GO
CREATE TABLE CB_Parametros (
    Empresa int NOT NULL,
    TipoAsiento int NOT NULL,
    EstadAsienInterface int NULL,
    CaractReport varchar(50) NULL,
    RepAsientos varchar(50) NULL,
    Fecha_Actualizacion datetime NULL,
    Rep_BalanceSit varchar(255) NULL,
    Rep_DiarioGral varchar(255) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Rep_AsientoDiario varchar(255) NULL,
    Rep_EstadoResult varchar(255) NULL
)
GO
CREATE TABLE CB_EmpresasImagen (
    Consecutivo int NULL,
    Empresa int NOT NULL,
    Nombre varchar(255) NULL,
    Fecha_Ultima_Actualizacion datetime NULL
)
GO
CREATE TABLE CB_SAPDimensiones (
    Empresa int NOT NULL,
    Dimension_ID int NOT NULL,
    Dimension_Nombre varchar(100) NULL,
    Dimension_Activa bit NULL
)
GO
CREATE TABLE CB_CatalogoRestriccionFAS (
    Empresa int NOT NULL,
    Usuario_Id smallint NOT NULL,
    Rol_Id smallint NOT NULL,
    Cuenta int NOT NULL,
    Nombre varchar(255) NULL
)
GO
CREATE TABLE CB_CentrosCost (
    ID int NOT NULL,
    Empresa int NOT NULL,
    Numero int NULL,
    Nombre varchar(100) NULL,
    Titulo varchar(100) NULL,
    Descripcion varchar(255) NULL,
    Fecha_Actualizacion datetime NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE CB_DetalleCentroCostos (
    Centro int NOT NULL,
    Cuenta int NOT NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE CB_CentrosUtilidad (
    ID int NOT NULL,
    Empresa int NOT NULL,
    Numero int NULL,
    Nombre varchar(100) NULL,
    Titulo varchar(100) NULL,
    Descripcion varchar(255) NULL,
    Fecha_Actualizacion datetime NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE CB_DetalleCentroUtilidad (
    Centro int NOT NULL,
    TipoRef int NOT NULL,
    Referencia int NOT NULL,
    Porcentaje int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE CB_ModulosConcilia (
    Modulo_Nombre varchar(100) NOT NULL,
    Modulo_Constante int NOT NULL,
    Modulo_Despliegue varchar(255) NULL
)
GO
