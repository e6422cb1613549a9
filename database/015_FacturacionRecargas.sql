-- Local log of top-up services sold at the till (020 TFactura.38.vb Insertar_Bitacora_Local_Recarga /
-- Obtiene_Estado_Bitacora_Local_Linea, TFactura.41.vb Obtiene_Transacciones_ServicioExterno).
CREATE TABLE Autorizador_Servicio_Bitacora_Local (
    Bitacora_Id bigint IDENTITY(1,1) NOT NULL,
    Emp_Id int NULL,
    TipoDoc_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    BitacoraLocal_Id bigint NULL,
    Autorizador_Id int NULL,
    Servicio_Id int NULL,
    Referencia varchar(255) NULL,
    Servicio_Referencia varchar(255) NULL,
    Factura_Servicio_Externo varchar(255) NULL,
    Monto decimal(19,4) NULL,
    Estado varchar(10) NULL,
    Servicio_Proceso varchar(10) NULL,
    Bitacora_Fecha datetime NULL
)
