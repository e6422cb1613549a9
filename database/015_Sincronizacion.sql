-- Tables of the synchronisation services (007 WCFSincServertoLocal, WCFSincLocalToServer over 015
-- TSincronizacion and 020 TSincronizacion). Sincronizacion_Encabezado/_Detalle (WCFSincronizar)
-- are in 001_Comunicaciones.sql, Msg_Mensaje (ManejoErrores) in 010_Mensajes.sql.
-- The tables a register downloads: Tabla_Filtros is a comma list of columns of the table (keys or
-- a date compared with the register's last sync); Tabla_Prioridad is A, B or C (the intervals
-- Intervalo_Sinc_ServertoLocal_Prioridad_* of the general parameters).
CREATE TABLE PV_Sincroniza_Tablas (
    Tabla_Nombre varchar(100) NOT NULL PRIMARY KEY,
    Tabla_Orden int NULL,
    Tabla_Filtros varchar(500) NOT NULL DEFAULT '',
    Tabla_Maximo int NOT NULL DEFAULT 0,
    Tabla_Nombre_Consecutivo varchar(100) NOT NULL DEFAULT '',
    Tabla_Prioridad varchar(1) NULL
)
GO
-- What each register last took of each table.
CREATE TABLE PV_Sincroniza_Tablas_Caja (
    Emp_id int NOT NULL,
    Suc_id int NOT NULL,
    Caja_id int NOT NULL,
    Tabla_Nombre varchar(100) NOT NULL,
    Tabla_Fec_Sincroniza datetime NULL,
    Tabla_Consecutivo bigint NOT NULL DEFAULT 0,
    PRIMARY KEY (Emp_id, Suc_id, Caja_id, Tabla_Nombre)
)
GO
-- Row counts a register reports of its local tables against the server's (Sincr_BitacoraConteos).
CREATE TABLE Bitacora_Conteo_Tablas (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_id int NOT NULL,
    Tabla varchar(100) NOT NULL,
    Conteo_Online int NULL,
    Conteo_Local int NULL,
    Estado varchar(10) NULL,
    Bitacora_Conteo_Tablas_Fec_Actualizacion datetime NULL
)
GO

