-- RECURSOS tables (009_WELVAVEXRECURSOS): the resources lent to users and their request log,
-- read from the columns the code inserts, updates and selects. SQL Server script; one statement
-- per batch.
-- Recurso: Recurso_id is MAX + 1 over the whole table (TRecurso.GetNext_Identity).
CREATE TABLE Recurso (
    Emp_id int NOT NULL,
    Recurso_id int NOT NULL,
    Recurso_Nombre varchar(255) NULL,
    Recurso_Estado int NULL,
    Nivel1_id int NULL,
    Nivel2_id int NULL,
    Nivel3_id int NULL,
    Recurso_Marca varchar(255) NULL,
    Recurso_Modelo varchar(255) NULL,
    Recurso_Serie varchar(255) NULL,
    Recurso_Version_Aplica bit NULL,
    Recurso_Version_Major int NULL,
    Recurso_Version_Minor int NULL,
    Recurso_Version_Revision int NULL,
    Recurso_Aprobacion bit NULL,
    Usuario_id_Administrador int NULL,
    Usuario_id_Actual int NULL,
    Uso_id_Actual int NULL,
    Recurso_Fec_Ultimo_Uso datetime NULL,
    Fec_Ultima_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, Recurso_id)
)
GO
-- Recurso_Bitacora: one row per request. Insert writes no Consecutivo_id, which the workflow
-- then uses as the request's number, so the database numbers it.
CREATE TABLE Recurso_Bitacora (
    Consecutivo_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Bitacora_Fecha datetime NULL,
    Recurso_Estado int NULL,
    Emp_id int NULL,
    Recurso_id int NULL,
    Uso_id int NULL,
    Usuario_id_Solicitado int NULL,
    Usuario_id_Pendiente int NULL,
    Usuario_id_Autorizado int NULL,
    Usuario_id_Denegado int NULL,
    Usuario_id_Recibido int NULL,
    Bitacora_Fecha_Solicitado datetime NULL,
    Bitacora_Fecha_Pendiente datetime NULL,
    Bitacora_Fecha_Autorizado datetime NULL,
    Bitacora_Fecha_Denegado datetime NULL,
    Bitacora_Fecha_Devuelto datetime NULL,
    Bitacora_Fecha_Recibido datetime NULL,
    Recurso_Aprobacion bit NULL,
    Bitacora_Email_Notificacion varchar(100) NULL,
    Recurso_Version_Major int NULL,
    Recurso_Version_Minor int NULL,
    Recurso_Version_Revision int NULL,
    Recurso_Cambio_Version bit NULL,
    Recurso_Version_Major_Nueva int NULL,
    Recurso_Version_Minor_Nueva int NULL,
    Recurso_Version_Revision_Nueva int NULL,
    Usuario_Id_Devuelto int NULL
)
GO
CREATE TABLE Recurso_Bitacora_Detalle (
    Consecutivo_id int NOT NULL,
    Detalle_id int NOT NULL,
    Emp_id int NULL,
    Recurso_id int NULL,
    Recurso_Estado int NULL,
    Usuario_id int NULL,
    Detalle_Observacion varchar(500) NULL,
    Detalle_Texto varchar(max) NULL,
    Detalle_Fecha datetime NULL,
    PRIMARY KEY (Consecutivo_id, Detalle_id)
)
GO
-- The users that may approve requests for a resource (TRecurso.Usuario_Autorizado).
CREATE TABLE Recurso_Usuario_Aprueba (
    Emp_Id int NOT NULL,
    Recurso_Id int NOT NULL,
    Usuario_Id int NOT NULL,
    PRIMARY KEY (Emp_Id, Recurso_Id, Usuario_Id)
)
GO
-- The first login of each user per day (TRecurso.Registrar_Primer_Ingreso); the insert writes
-- no Bitacora_Id.
CREATE TABLE Seg_Bitacora_Ingreso (
    Bitacora_Id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Usuario_Id int NULL,
    Bitacora_Fecha datetime NULL
)
GO

-- 009_WELVAVEXRECURSOS/src/TRecurso.vb:659
CREATE TABLE Recurso_Uso (
    Uso_Nombre varchar(255) NULL,
    Uso_Id int NULL,
    Fec_Ult_Actualizacion datetime NULL
)
GO
-- 009_WELVAVEXRECURSOS/src/TRecursoUso.vb:151
CREATE TABLE Recurso_Uso_Relacion (
    Uso_id int NULL,
    Emp_id int NULL,
    Recurso_id bigint NULL
)
GO
CREATE TABLE Recurso_Bitacora_Detalle_Archivo (
    Emp_id int NOT NULL,
    Recurso_id int NOT NULL,
    Consecutivo_id int NOT NULL,
    Detalle_id int NOT NULL,
    Archivo_id int NOT NULL,
    Archivo_Observacion varchar(500) NULL,
    Archivo_Ruta varchar(500) NULL,
    Archivo_Nombre_Original varchar(255) NULL,
    Archivo_Nombre_Almacenado varchar(255) NULL,
    Archivo_Fecha datetime NULL
)
GO
