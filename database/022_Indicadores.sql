-- Indicadores tables (022_WELVAVEXIndicadores). Sucursal_Indicador and
-- Sucursal_Indicador_Notificacion take their key from @@identity after the insert;
-- Sucursal_Indicador_Control gets its key from the code (MAX + 1). Lista reads Menu_Id, which
-- Insert does not write: it starts at 0.
CREATE TABLE Sucursal_Indicador (
    Indicador_Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Indicador_Nombre varchar(255) NULL,
    Indicador_TipoValor varchar(50) NULL,
    Indicador_Valor float NULL,
    Indicador_Notificacion_SMS bit NULL,
    Indicador_Notificacion_EMail bit NULL,
    Indicador_Notificacion_WhatSap bit NULL,
    Usuario_Id int NULL,
    Menu_Id int NOT NULL DEFAULT 0,
    Indicador_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Sucursal_Indicador_Control (
    Indicador_Id int NOT NULL,
    Indicador_Tipo varchar(50) NULL,
    Fecha_Envio datetime NULL
)
GO
CREATE TABLE Sucursal_Indicador_Notificacion (
    Notificacion_Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Indicador_Id int NOT NULL,
    Notificacion_Tipo varchar(50) NULL,
    Notificacion_Valor varchar(255) NULL,
    Usuario_Id int NULL,
    Notificacion_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Sucursal_DashBoard_Detalle (
    Detalle_Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DashBoard_Id int NULL,
    Detalle_Descripcion varchar(255) NULL,
    Detalle_Cantidad int NULL,
    Detalle_Fecha datetime NULL
)
GO

-- Tables the code of this part (and its 015 facade methods) reads or writes.
-- TSucursalDashBoard.vb:24
CREATE TABLE Sucursal_DashBoard (
    DashBoard_Id int NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    DashBoard_Proceso varchar(255) NULL,
    DashBoard_Estado varchar(255) NULL,
    DashBoard_Cantidad float NULL,
    DashBoard_Mensaje varchar(255) NULL,
    DashBoard_Fec_Actualizacion datetime NULL,
    Modulo_Id int NULL,
    Menu_Id int NULL
)
GO
