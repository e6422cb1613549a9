-- Part 020 (Facturacion): the tables its jobs TEnvioCorreo.ProcesaColaCorreo and
-- TEnvioWhatsApp.ProcesaColaWhatsApp read and write, and the general settings they load
-- (TParametrosGeneral.Load).

CREATE TABLE Parametro_Generales (
    Parametro_Nombre varchar(100) NOT NULL PRIMARY KEY,
    Parametro_Valor varchar(max) NULL
)
GO
-- Consecutivo is supplied by the table: the queue's writer (011 TcolaEnviaCorreo.Insert) leaves it out.
CREATE TABLE PV_Cola_Envio_Correo (
    Consecutivo bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id int NOT NULL,
    Cola_Monto float NULL,
    Cola_Detalle varchar(max) NULL,
    Cola_Fecha datetime NULL,
    Cola_Ultimo_Envio datetime NULL,
    Cola_Correo varchar(500) NULL,
    Cola_Intento int NOT NULL DEFAULT 0,
    Cola_MSG_Error varchar(max) NULL,
    FacturaTipo_Id int NULL,
    Cola_Telefono varchar(50) NULL
)
GO
CREATE TABLE PV_Cola_Envio_Correo_Histo (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id int NOT NULL,
    Cola_Monto float NULL,
    Cola_Fecha datetime NULL,
    Cola_Ultimo_Envio datetime NULL,
    Cola_Fecha_Procesado datetime NULL,
    Cola_Correo varchar(500) NULL,
    FacturaTipo_Id int NULL,
    Cola_Telefono varchar(50) NULL
)
GO
