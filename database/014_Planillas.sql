-- Part 014 (ControlBusiness, payroll): the payroll mail queue of WELVAVEX.Planillas.TEmail
-- (InsertColaCorreos / ProcesarColaCorreos) and the subject/body templates it sends, kept under
-- the numbers of EnumCorreoEstructura. Both names are ours: the code names no table (README).
-- Consecutivo is supplied by the table: InsertColaCorreos leaves it out.
CREATE TABLE PL_ColaCorreos (
    Consecutivo bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Empresa int NOT NULL,
    Id bigint NOT NULL,
    Correo_Destinatario varchar(500) NULL,
    Correo_Copia varchar(500) NULL,
    Correo_Subject smallint NOT NULL,
    Correo_Body smallint NOT NULL,
    Cola_MSG_Error varchar(max) NULL,
    Cola_Intento int NOT NULL,
    Cola_Fecha datetime NULL,
    Cola_Ultimo_Envio datetime NULL,
    Cola_Tipo varchar(50) NULL,
    Cola_NombreArchivo varchar(500) NULL
)
GO
CREATE TABLE PL_CorreoEstructura (
    Estructura smallint NOT NULL PRIMARY KEY,
    Texto varchar(max) NULL
)
GO
