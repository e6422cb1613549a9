-- PlanLealtad tables (027_WELVAVEXPlanLealtad), read from the columns the code inserts, updates and selects.
-- SQL Server script; one statement per batch.
-- Monedero_Tarjeta_X_Laboratorio: the laboratories of a wallet card (TMonederoTarjetaXLaboratorio).
CREATE TABLE Monedero_Tarjeta_X_Laboratorio (
    Emp_Id int NOT NULL,
    MonederoTarj_Id varchar(30) NOT NULL,
    Laboratorio_Id int NOT NULL,
    MTXL_Tarjeta varchar(30) NULL,
    MTXL_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, MonederoTarj_Id, Laboratorio_Id)
)
GO

-- Tables the code of this part (and its 015 facade methods) reads or writes.
-- TLealtad.vb:405 (first seen in 015)
CREATE TABLE Exp_Orden_Pago_Par (
    Pago_Id int NULL,
    Pago_Fecha datetime NULL,
    Pago_Numero varchar(255) NULL,
    Pago_Descripcion varchar(255) NULL,
    Pago_Aprovacion varchar(255) NULL,
    Moneda_Id int NULL,
    MonederoTarj_Id varchar(255) NULL,
    Tarjeta_id int NULL,
    Pago_Total_Moneda decimal(18,4) NULL,
    Pago_Total_Tipo_Cambio decimal(18,4) NULL,
    Pago_Orden_Id_Interfaz varchar(255) NULL,
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Suc_Id smallint NULL,
    Orden_Id int NULL,
    Tipo_Id int NULL,
    Pago_Total float NULL
)
GO

-- TNivel4_PL.vb:100 (first seen in 011)
CREATE TABLE Nivel4 (
    Emp_id int NULL,
    Nivel1_id int NULL,
    Nivel2_id int NULL,
    Nivel3_id int NULL,
    Nivel4_id int NULL,
    Nivel4_Nombre varchar(255) NULL,
    Nivel4_Fec_Actualizacion datetime NULL
)
GO

-- TSocioFrecuenteFavoritos.vb:119
CREATE TABLE Socio_Frecuente_Favorito (
    Emp_Id int NULL,
    Socio_Id int NULL,
    Servicio_Id int NULL,
    Favorito_Referencia varchar(255) NULL,
    Favorito_Mes int NULL,
    Favorito_Dia int NULL,
    Favorito_Fec_Actualizacion datetime NULL
)
GO

-- TUbicacion_PL.vb:302
CREATE TABLE Ubicacion (
    Ubicacion_Id int NULL,
    Ubicacion_Nombre varchar(255) NULL
)
GO
