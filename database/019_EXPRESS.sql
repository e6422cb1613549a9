-- Express tables (019_WELVAVEXEXPRESS): call centres, their parameters, delivery zones, the
-- branches of a zone and the delivery drivers, read from the columns TCallCenter,
-- TParametroCallCenter, TExp_Zona, TSucursalZona and TRepartidor insert, update and select.
-- SQL Server script; one statement per batch.
CREATE TABLE Exp_CallCenter (
    Emp_id int NOT NULL,
    CC_id int NOT NULL,
    CC_Nombre varchar(100) NULL,
    Cadena_Id int NULL,
    CC_Mail varchar(255) NULL,
    CC_Telefonos varchar(100) NULL,
    CC_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, CC_id)
)
GO
CREATE TABLE Exp_Parametros (
    Emp_id int NOT NULL,
    CC_Id int NOT NULL,
    Monto_x_repartidor float NULL,
    Orden_x_repartidor bigint NULL,
    ParBackColor_I varchar(50) NULL,
    ParBackColor_M varchar(50) NULL,
    ParBackColor_T varchar(50) NULL,
    ParBackColor_N varchar(50) NULL,
    ParBackColor_E varchar(50) NULL,
    ParForeColor_I varchar(50) NULL,
    ParForeColor_M varchar(50) NULL,
    ParForeColor_T varchar(50) NULL,
    ParForeColor_N varchar(50) NULL,
    ParForeColor_E varchar(50) NULL,
    ParClase_I varchar(50) NULL,
    ParClase_M varchar(50) NULL,
    ParClase_T varchar(50) NULL,
    ParClase_N varchar(50) NULL,
    ParClase_E varchar(50) NULL,
    ParTiempoEspera float NULL,
    ParRefrescaMonitoreo float NULL,
    ParOrdenesHistoria bigint NULL,
    ParDiasMonitoreo bigint NULL,
    con_num_reclamo bigint NULL,
    con_num_orden bigint NULL,
    con_num_orden_temp bigint NULL,
    ParClienteDefault varchar(50) NULL,
    ParArticuloFlete varchar(50) NULL,
    Par_Forma_Pago varchar(50) NULL,
    Par_Mov_Interbodega int NULL,
    Servicio_Id int NULL,
    Flete_Monto float NULL,
    ParMontoRepartidor bit NULL,
    ParBing_Maps_Key varchar(255) NULL,
    ParPais_Servicio_Activo int NULL,
    ParUrl_Localizacion_Cliente varchar(255) NULL,
    ParEmail_Alias varchar(100) NULL,
    Parametro_Fec_Actualizacion datetime NULL,
    Espera_x_repartidor datetime NULL,
    ParRepartidorActivaTracking bit NULL,
    ParGoogle_Maps_Key varchar(255) NULL,
    PRIMARY KEY (Emp_id, CC_Id)
)
GO
CREATE TABLE Exp_Zona (
    Emp_Id int NOT NULL,
    CC_id int NOT NULL,
    Zona_id int NOT NULL,
    Zona_Descripcion varchar(100) NULL,
    Zona_Detalle varchar(255) NULL,
    Zona_HoraInicio datetime NULL,
    Zona_HoraFinal datetime NULL,
    Zona_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, CC_id, Zona_id)
)
GO
CREATE TABLE Exp_Sucursal_x_Zona (
    Emp_Id int NOT NULL,
    Suc_id int NOT NULL,
    CC_id int NOT NULL,
    Zona_id int NOT NULL,
    Suc_Zona_Orden bigint NULL,
    Suc_Zona_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, CC_id, Zona_id, Suc_id)
)
GO
-- Exp_Repartidor: Record_Load reads Repartidor_Instanceid, _Ultima_Orden and _Consecutivo without
-- a null check and Insert writes none of them, so they carry defaults.
CREATE TABLE Exp_Repartidor (
    Emp_id int NOT NULL,
    CC_Id int NOT NULL,
    Repartidor_Id bigint NOT NULL,
    Repartidor_Nombre varchar(100) NULL,
    Repartidor_Estatus varchar(1) NULL,
    Suc_Id bigint NULL,
    Usuario_Id bigint NULL,
    Repartidor_Instanceid varchar(255) NOT NULL DEFAULT '',
    Repartidor_Ultima_Orden datetime NOT NULL DEFAULT '19000101',
    Repartidor_Consecutivo bigint NOT NULL DEFAULT 0,
    Repartidor_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, CC_Id, Repartidor_Id)
)
GO
-- The order headers (working copy and history) with the columns the driver checks of
-- TRepartidor (Repartidor_Asignado_Orden, Repartidor_En_Orden) read; the order classes of other
-- parts add theirs with ALTER TABLE.
CREATE TABLE Exp_Orden_Encabezado_Par (
    Emp_Id int NOT NULL,
    CC_Id int NOT NULL,
    Orden_Id int NOT NULL,
    Repartidor_Id int NULL,
    Estatus_id varchar(1) NULL,
    Orden_Inicio_Registro datetime NULL,
    Orden_Total float NULL,
    PRIMARY KEY (Emp_Id, CC_Id, Orden_Id)
)
GO
CREATE TABLE Exp_Orden_Encabezado (
    Emp_Id int NOT NULL,
    CC_Id int NOT NULL,
    Orden_Id int NOT NULL,
    Repartidor_Id int NULL,
    Estatus_Id varchar(1) NULL,
    Cliente_Id int NULL,
    Orden_Inicio_Registro datetime NULL,
    Orden_Total float NULL,
    Zona_Id int NULL,
    PRIMARY KEY (Emp_Id, CC_Id, Orden_Id)
)
GO
