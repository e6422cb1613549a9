-- Tables of the Facturacion, Preventa, Reportes and CuentasXCobrar services (007 over 015) that no part's
-- file creates. Report descriptions (029 TDescripciones): Insert writes ID, description, image and stamp
-- only, ListKey reads title and replica flag as they are (CStr/CBool), so those two have defaults.
CREATE TABLE Report_Descripciones (
    Report_ID bigint NOT NULL PRIMARY KEY,
    Report_Desc varchar(255) NULL,
    Report_Imagen varchar(max) NULL,
    Report_Titulo varchar(255) NOT NULL DEFAULT '',
    Report_Consulta_BD_Replica bit NOT NULL DEFAULT 0,
    Report_Fec_Actualizacion datetime NULL
)
GO
-- POS button bars (020 TBarra_Opcion): keyed by Nombre, BO_Padre is the parent option.
CREATE TABLE PV_Barra_Opcion (
    Nombre varchar(100) NOT NULL PRIMARY KEY,
    FX varchar(50) NULL,
    Barra varchar(50) NULL,
    Texto varchar(255) NULL,
    ImageIndex varchar(50) NULL,
    ToolTip varchar(255) NULL,
    Enabled bit NOT NULL DEFAULT 1,
    BO_Padre varchar(100) NULL,
    BO_Fec_Actualizacion datetime NULL
)
GO
-- Presale headers (020 TPreventa): the state the jobs read and write (2 invoiced, 3 cancelled, 0 once
-- unlocked) and the presale type (1 pro-forma).
CREATE TABLE PV_Preventa_Encabezado (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Preventa_Id bigint NOT NULL,
    Estado int NOT NULL DEFAULT 0,
    Preventa_Tipo int NOT NULL DEFAULT 0,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Preventa_Id)
)
GO
