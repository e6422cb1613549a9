-- Accounting interface tables (024_WELVAVEXInterfazConta): the local chart of accounts and cost
-- centres (Catalogo, Catalogo_Centro_Costo, Tipo_Asientos) and the ones received from SAP.
-- SQL Server script; one statement per batch. Columns as the code reads and writes them.
CREATE TABLE Catalogo (
    Empresa bigint NULL,
    Cuenta varchar(255) NULL,
    Nombre varchar(255) NULL,
    Padres varchar(255) NULL,
    Tipo bigint NULL,
    Nivel bigint NULL,
    Estado bigint NULL,
    Fecha_Actualizacion datetime NULL,
    id int IDENTITY(1,1) NOT NULL,
    CuentaSAP varchar(255) NULL
)
GO
CREATE TABLE Catalogo_Centro_Costo (
    Empresa int NULL,
    ID int NULL,
    Centro_Costo varchar(6) NULL,
    Nombre varchar(255) NULL,
    Padres varchar(255) NULL,
    Nivel bigint NULL,
    Estado varchar(255) NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE SAP_Catalogo (
    Cuenta varchar(255) NULL,
    Nombre varchar(255) NULL,
    Nivel bigint NULL,
    Padres varchar(255) NULL,
    ID varchar(255) NULL,
    Emp_id bigint NULL,
    Cadena_id int NULL,
    Estado bit NULL DEFAULT 1,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE SAP_Catalogo_Centro_Costo (
    Emp_Id bigint NULL,
    ID varchar(255) NULL,
    Centro_Costo varchar(255) NULL,
    Nombre varchar(255) NULL,
    Padres varchar(255) NULL,
    Nivel bigint NULL,
    Cadena_Id int NULL,
    Dimension_ID int NULL,
    Estado int NULL,
    Dimension_Nombre varchar(255) NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE SAP_TipoAsiento (
    ID varchar(255) NULL,
    Nombre varchar(255) NULL,
    Emp_id bigint NULL,
    Cadena_id int NULL,
    Estado bit NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE Tipo_Asientos (
    Id int NULL,
    Nombre varchar(255) NULL,
    Empresa int NULL
)
GO
-- Part 014 (TContabilidad): TRegCentroCosto (002) names this column Actualizacion (datetime).
ALTER TABLE Catalogo_Centro_Costo ADD Actualizacion datetime NULL
GO
