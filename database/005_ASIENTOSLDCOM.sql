-- Journal entry tables (005_WELVAVEXASIENTOSLDCOM, TAsiento / TAsiento_Definicion / TAsiento_Detalle).
-- SQL Server script; one statement per batch. Columns as the code reads and writes them.
-- Entries themselves are made by the procedure Con_Asientos_Generar and sent by CON_Asiento_Enviar,
-- which are not in the sources (see the README).
CREATE TABLE CON_Asiento_Encabezado (
    Emp_Id int NULL,
    Cadena_id int NULL,
    Suc_Id int NULL,
    Asiento_Id int NULL,
    Asiento_Estado varchar(255) NULL,
    Asiento_Tipo varchar(255) NULL,
    Asiento_Usuario_Crea bigint NULL,
    Asiento_Fecha_Crea datetime NULL,
    Asiento_Debito_Total float NULL,
    Asiento_Credito_Total float NULL,
    Asiento_Diferencia_Total float NULL,
    Codigo_Interfaz varchar(255) NULL,
    Asiento_Fecha_Envia datetime NULL,
    Asiento_Usuario_Envia int NULL
)
GO
CREATE TABLE CON_Asiento_Detalle (
    Consecutivo bigint NULL,
    Emp_Id int NULL,
    Cadena_id int NULL,
    Suc_id int NULL,
    Asiento_Tipo varchar(255) NULL,
    Asiento_Id int NULL,
    Asiento_Cuenta_Conta varchar(255) NULL,
    Asiento_Cuenta_ID varchar(255) NULL,
    Asiento_CC_Conta varchar(255) NULL,
    Asiento_Documento varchar(255) NULL,
    Asiento_Fecha datetime NULL,
    Asiento_DEBCRE varchar(255) NULL,
    Asiento_Monto float NULL,
    Asiento_Cierre_id int NULL,
    Documento_id int NULL
)
GO
CREATE TABLE CON_Asiento_Definicion (
    Asiento_Cuenta_Conta varchar(255) NULL,
    Asiento_Cuenta_Conta_Nombre varchar(255) NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Asiento_Tipo varchar(255) NULL,
    Asiento_Cuenta_Id varchar(255) NULL,
    Asiento_TipoCTa bigint NULL,
    Asiento_DEBCRE varchar(255) NULL,
    Asiento_Usuario_Modifica bigint NULL,
    Asiento_Fecha_Modifica datetime NULL,
    Asiento_Usuario_Crea bigint NULL,
    Asiento_Fecha_Crea datetime NULL,
    Consecutivo bigint NULL
)
GO
