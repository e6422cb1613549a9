-- Human resources tables of ControlBusiness (014) that database/026_Planillas.sql lacks, only those its RH tests use.
-- RH_AccionPeriodicoEncabezado / RH_AccionPeriodicoDetalle: a periodic personnel action (vacations, leaves,
-- suspensions) of an employee and its lines (TAccionPeriodicoEncabezado/TAccionPeriodicoDetalle, over the
-- TRegAccionPeriodico* records of 002; 026's TAccionPersonal reads both). EstadoAct and UltimoReg stand in the
-- record beside the columns; they are kept as columns so the record maps whole.
CREATE TABLE RH_AccionPeriodicoEncabezado (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Numero int NOT NULL,
    TipoAccion varchar(5) NULL,
    Fecha datetime NULL,
    Comentario varchar(500) NULL,
    Estado varchar(1) NULL,
    Desde datetime NULL,
    Hasta datetime NULL,
    DiasAAplicar decimal(18,2) NULL,
    DiasSaldo decimal(18,2) NULL,
    Motivo varchar(500) NULL,
    CantPendienteVac float NULL,
    Tipo varchar(10) NULL,
    MontoPagoDia decimal(18,2) NULL,
    Info_Desde datetime NULL,
    Info_Hasta datetime NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_AccionPeriodicoEncabezado PRIMARY KEY (Empresa, Empleado, Numero)
)
GO
CREATE TABLE RH_AccionPeriodicoDetalle (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Numero int NOT NULL,
    IdDetalle int NOT NULL,
    Estado varchar(1) NULL,
    Desde datetime NULL,
    Hasta datetime NULL,
    DiasAAplicar decimal(18,2) NULL,
    UltimoReg bit NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    EstadoAct varchar(1) NULL,
    CONSTRAINT PK_RH_AccionPeriodicoDetalle PRIMARY KEY (Empresa, Empleado, Numero, IdDetalle)
)
GO
-- RH_CargaAumento_Excel / RH_CargaAumento_Excel_Detalle (named by us): a batch raise file and its employees
-- (TCargaAumentoExcel/TCargaAumentoExcelDetalle over TRegCargaAumentoExcel*). EstadoDesc stands in the record.
CREATE TABLE RH_CargaAumento_Excel (
    Empresa int NOT NULL,
    Id int NOT NULL,
    Usuario_Crea varchar(50) NULL,
    Fecha_crea datetime NULL,
    Comentario varchar(500) NULL,
    Monto decimal(18,2) NULL,
    Porcentaje decimal(18,2) NULL,
    Estado smallint NULL,
    EstadoDesc varchar(50) NULL,
    Usuario_Carga varchar(50) NULL,
    Fecha_Carga datetime NULL,
    Usuario_aplica varchar(50) NULL,
    Fecha_Aplica datetime NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_CargaAumento_Excel PRIMARY KEY (Empresa, Id)
)
GO
CREATE TABLE RH_CargaAumento_Excel_Detalle (
    Empresa int NOT NULL,
    Id int NOT NULL,
    Empleado int NOT NULL,
    Nombre varchar(150) NULL,
    Cedula varchar(30) NULL,
    SalarioActual decimal(18,2) NULL,
    MontoAplicaSug decimal(18,2) NULL,
    MontoAplica decimal(18,2) NULL,
    AccionGenerada int NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Moneda_Salario int NULL,
    Salario_Base_Extranjera decimal(18,2) NULL,
    CONSTRAINT PK_RH_CargaAumento_Excel_Detalle PRIMARY KEY (Empresa, Id, Empleado)
)
GO
-- USP_Cnf_PreLiquidacionSalDevengados: TPreLiquidacionSalDevengados (TRegPreLiquidacionSalDevengados).
CREATE TABLE USP_Cnf_PreLiquidacionSalDevengados (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Mes int NOT NULL,
    Ano int NULL,
    SalarioDiario decimal(18,4) NULL,
    SalarioMes decimal(18,4) NULL,
    AcumCesantia decimal(18,4) NULL,
    AcumVacaciones decimal(18,4) NULL,
    DiasLaborados decimal(18,4) NULL,
    CONSTRAINT PK_USP_Cnf_PreLiquidacionSalDevengados PRIMARY KEY (Empresa, Empleado, Mes)
)
GO
-- RH_Permisos: TPermisos (TRegPermisos).
CREATE TABLE RH_Permisos (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Numero int NOT NULL,
    Tipo varchar(200) NULL,
    Desde datetime NULL,
    Hasta datetime NULL,
    DiasAAplicar decimal(18,4) NULL,
    DiasSaldo decimal(18,4) NULL,
    Motivo varchar(200) NULL,
    Estado varchar(200) NULL,
    idDetalleAP int NULL,
    Info_Desde datetime NULL,
    Info_Hasta datetime NULL,
    Version varchar(200) NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_Permisos PRIMARY KEY (Empresa, Empleado, Numero)
)
GO
-- RH_categoriasap: TCategoriasAP (TRegCategoriasAP).
CREATE TABLE RH_categoriasap (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Numero int NOT NULL,
    CategoriaOrigen int NULL,
    CategoriaDestino int NULL,
    SalarioAnterior decimal(18,4) NULL,
    SalarioActual decimal(18,4) NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_categoriasap PRIMARY KEY (Empresa, Empleado, Numero)
)
GO
-- USP_Cnf_HorasNoLaboradas: THorasNoLaboradas (TRegHorasNoLaboradas).
CREATE TABLE USP_Cnf_HorasNoLaboradas (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Numero int NOT NULL,
    Fecha datetime NOT NULL,
    Horas decimal(18,4) NULL,
    Motivo varchar(200) NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_USP_Cnf_HorasNoLaboradas PRIMARY KEY (Empresa, Empleado, Numero, Fecha)
)
GO
-- RH_Suspencion: TSuspension (TRegSuspension).
CREATE TABLE RH_Suspencion (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Numero int NOT NULL,
    Desde datetime NULL,
    Hasta datetime NULL,
    DiasAAplicar decimal(18,4) NULL,
    DiasSaldo decimal(18,4) NULL,
    Estado varchar(200) NULL,
    Motivo varchar(200) NULL,
    idDetalleAP int NULL,
    Info_Desde datetime NULL,
    Info_Hasta datetime NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_Suspencion PRIMARY KEY (Empresa, Empleado, Numero)
)
GO
-- RH_CambioPuestos: TCambioPuestos (TRegCambioPuestos).
CREATE TABLE RH_CambioPuestos (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Numero int NOT NULL,
    PuestoAnterior int NULL,
    PuestoActual int NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_CambioPuestos PRIMARY KEY (Empresa, Empleado, Numero)
)
GO
-- USP_Cnf_PreLiquidacionSalario: TPreLiquidacionSalario (TRegPreLiquidacionSalario).
CREATE TABLE USP_Cnf_PreLiquidacionSalario (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    IngresoDeduccion int NULL,
    Tipo varchar(200) NULL,
    Monto decimal(18,4) NULL,
    CONSTRAINT PK_USP_Cnf_PreLiquidacionSalario PRIMARY KEY (Empresa, Empleado)
)
GO
-- USP_Cnf_PreLiquidacionCXC: TPreLiquidacionCXC (TRegPreLiquidacionCXC).
CREATE TABLE USP_Cnf_PreLiquidacionCXC (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    TipoCXC int NULL,
    Monto decimal(18,4) NULL,
    Beneficiario_CXC varchar(200) NULL,
    CONSTRAINT PK_USP_Cnf_PreLiquidacionCXC PRIMARY KEY (Empresa, Empleado)
)
GO
