-- Tables the Seguridad jobs use that 001_Seguridad.sql does not hold.
-- PV_Bitacora_OnLine: the online log of each register (004 TPVBitacoraOnLine, TRegPVBitacoraOnLine).
CREATE TABLE PV_Bitacora_OnLine (
    Emp_id int NOT NULL,
    Suc_id int NOT NULL,
    Caja_id int NOT NULL,
    Usuario_id int NULL,
    Cierre_id bigint NULL,
    Cierre_Estado varchar(10) NULL,
    Bit_MacAddress varchar(50) NULL,
    Bit_IpAddress varchar(50) NULL,
    Bit_ComputerName varchar(100) NULL,
    Bit_Fecha datetime NULL,
    PRIMARY KEY (Emp_id, Suc_id, Caja_id)
)
GO
-- LDCODE, the two-factor app (004 TSegUsuario.17.vb): the user's PIN (EncriptarAES) and registered device.
ALTER TABLE Seg_Usuario ADD Usuario_PIN_DF varchar(255) NULL
GO
ALTER TABLE Seg_Usuario ADD Usuario_DF_Dispositivo varchar(100) NULL
GO
ALTER TABLE Seg_Usuario ADD Usuario_DF_Dispositivo_Nombre varchar(100) NULL
GO
ALTER TABLE Seg_Usuario ADD Usuario_DF_Dispositivo_OS varchar(50) NULL
GO
ALTER TABLE Seg_Usuario ADD Usuario_DF_Fecha_Autentica datetime NULL
GO
-- Seg_Codigo_Doble_Factor: the codes the app issues (DF_Id is the code), used once before DF_Fecha_Expira.
CREATE TABLE Seg_Codigo_Doble_Factor (
    DF_Id int NOT NULL,
    Usuario_Id int NOT NULL,
    DF_Fecha_Genera datetime NOT NULL,
    DF_Fecha_Expira datetime NOT NULL,
    DF_Usado bit NOT NULL,
    DF_Fecha_Uso datetime NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Usuario_Id_Solicita int NULL,
    Modulo_Id int NULL,
    Menu_Id int NULL,
    Opcion_Id int NULL,
    Tipo_Aprobacion_Uso int NULL,
    Documento_Id varchar(50) NULL
)
GO

-- 004_WELVAVEXSeguridad/src/TSegMenuOpcionesXPerfil.cs:38
CREATE TABLE Seg_MenuOpciones (
    Opcion_Nombre varchar(255) NULL,
    Opcion_Imagen varchar(255) NULL,
    Opcion_Validar bit NULL,
    Consecutivo int NULL,
    Modulo_Id int NULL,
    Menu_Id int NULL,
    Opcion_Id int NULL
)
GO
