-- Employee self-service and payroll records of the payroll façade (014 TPlanilla over 026 WELVAVEX.Planillas):
-- requests (TAutogestion, TAutogestionJefe), self-service settings and mailboxes (TParamAutogestion),
-- vacation log (TBitacoraVacaciones), thirteenth-month pay (TAguinaldo), salary advance (TSalarioAdelanto).
-- RH_Autogestion / RH_Autogestion_Jefe: Insert never gives Gestion_id, every read and update keys on it.
CREATE TABLE RH_Autogestion (
    Gestion_id bigint IDENTITY(1,1) NOT NULL,
    Empresa int NULL,
    Empleado int NULL,
    Gestion_Tipo varchar(5) NULL,
    Gestion_SubTipo varchar(5) NULL,
    Gestion_DiasSolicitado decimal(18,2) NULL,
    Gestion_FechaDesde datetime NULL,
    Gestion_FechaHasta datetime NULL,
    Gestion_FechaSolicitud datetime NULL,
    Gestion_Comentario varchar(500) NULL,
    Gestion_Estado varchar(5) NULL,
    Gestion_FecActualizacion datetime NULL,
    Gestion_NombreArchivo varchar(300) NULL,
    Area int NULL,
    Depto int NULL,
    Seccion int NULL,
    Oficina int NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_Autogestion PRIMARY KEY (Gestion_id)
)
GO
CREATE TABLE RH_Autogestion_Jefe (
    Gestion_id bigint IDENTITY(1,1) NOT NULL,
    Empresa int NULL,
    Empleado int NULL,
    Empleado_Jefe int NULL,
    Gestion_Tipo varchar(5) NULL,
    Gestion_SubTipo varchar(5) NULL,
    Gestion_DiasSolicitado decimal(18,2) NULL,
    Gestion_DiasSolicitadoJefe decimal(18,2) NULL,
    Gestion_FechaDesde datetime NULL,
    Gestion_FechaHasta datetime NULL,
    Gestion_FechaSolicitud datetime NULL,
    Gestion_Fecha datetime NULL,
    Gestion_Comentario varchar(500) NULL,
    Gestion_Estado varchar(5) NULL,
    Gestion_FecActualizacion datetime NULL,
    Area int NULL,
    Depto int NULL,
    Seccion int NULL,
    Oficina int NULL,
    Usuario_Modifica varchar(50) NULL,
    CONSTRAINT PK_RH_Autogestion_Jefe PRIMARY KEY (Gestion_id)
)
GO
CREATE TABLE RH_Parametros_Autogestion (
    Empresa int NOT NULL,
    UbicacionImagen varchar(500) NULL,
    ComentarioInicio varchar(1000) NULL,
    CantidadAnos smallint NULL,
    Dias_Anular int NULL,
    RutaAplicacion varchar(500) NULL,
    Fecha_Actualizacion datetime NULL,
    CorreoSalida varchar(200) NULL,
    CorreoAsunto varchar(200) NULL,
    CorreoDestinatarioEnvios varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Usuario_Modifica varchar(200) NULL,
    CONSTRAINT PK_RH_Parametros_Autogestion PRIMARY KEY (Empresa)
)
GO
CREATE TABLE RH_Parametros_Autogestion_Buzon (
    Empresa int NOT NULL,
    Destinatario varchar(100) NOT NULL,
    Correo varchar(200) NULL,
    Fecha_Actualizacion datetime NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE PL_BITACORA_VACACIONES (
    empresa int NOT NULL,
    empleado int NOT NULL,
    fecha datetime NOT NULL,
    DiasActual float NULL,
    DiasAcumulaVacaciones decimal(18,4) NULL,
    Fecha_Actualizacion datetime NULL,
    CONSTRAINT PK_PL_BITACORA_VACACIONES PRIMARY KEY (empresa, empleado, fecha)
)
GO
CREATE TABLE Pl_Aguinaldo (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    TipoPlanilla int NOT NULL,
    Ano int NOT NULL,
    Meses int NOT NULL,
    Acumulado money NULL,
    Monto money NULL,
    Embargo money NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_Pl_Aguinaldo PRIMARY KEY (Empresa, Empleado, TipoPlanilla, Ano, Meses)
)
GO
CREATE TABLE pl_SalarioAdelanto (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    TipoPlanilla int NOT NULL,
    NumNomina int NOT NULL,
    IndMontoPorc varchar(1) NULL,
    Valor money NULL,
    SalarioBase money NULL,
    Moneda_Salario int NULL,
    Salario_Adelanto_Extranjera money NULL,
    Tipo_Cambio money NULL,
    CONSTRAINT PK_pl_SalarioAdelanto PRIMARY KEY (Empresa, Empleado, TipoPlanilla, NumNomina)
)
GO
