-- Part 014 (ControlBusiness): the tables of the jobs of TGenerales, TLogging, TBancos and
-- TPlanilla (TipoSeguro, NORTEDOR, ControlEntradasDetalle pieces) that no other script creates. GE_Modulos and
-- Bitacora_Servicios are names of ours: the code names no table for them (README).
CREATE TABLE GE_Modulos (
    ID int NOT NULL PRIMARY KEY,
    Nombre varchar(100) NULL,
    Instalacion datetime NULL,
    Act_General bit NULL,
    BaseDeDatos varchar(100) NULL,
    Nom_Despliegue varchar(100) NULL,
    Fecha_Actualizacion datetime NULL,
    Servidor varchar(100) NULL
)
GO
CREATE TABLE Bitacora_Servicios (
    IdServicio int NOT NULL PRIMARY KEY,
    Servicio varchar(100) NULL,
    FechaHora datetime NULL,
    Actividad varchar(max) NULL,
    EsError bit NULL,
    Equipo varchar(100) NULL
)
GO
CREATE TABLE CB_BancosCuentas (
    Empresa int NOT NULL,
    ID int NOT NULL,
    Nombre varchar(100) NULL,
    Cuenta_Conta int NULL,
    Saldo_Inicial float NULL,
    Saldo float NULL,
    Saldo_Conciliado float NULL,
    Saldo_bancos float NULL,
    Moneda int NULL,
    ConsCheque int NULL,
    consecutivo_impresion int NULL,
    ConsNotas int NULL,
    ConsDepositos int NULL,
    ConsTransferencias int NULL,
    ConsNotaD int NULL,
    Estado int NULL,
    Fecha_Actualizacion datetime NULL,
    tipoBanco varchar(50) NULL,
    NumPlan varchar(50) NULL,
    NumEnvio int NULL,
    Centro_Costo int NULL,
    NumCliente varchar(50) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    PRIMARY KEY (Empresa, ID)
)
GO
-- id is supplied by the table: TTipoSeguro.Guardar leaves it out.
CREATE TABLE Pl_TipoSeguro (
    id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Descripcion varchar(100) NULL,
    Cod_SICERE varchar(20) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE PL_ExcepcionesFeriados (
    Empresa int NOT NULL,
    Dia int NOT NULL,
    Mes int NOT NULL,
    Nombre varchar(100) NULL,
    Usuario varchar(50) NULL,
    Fecha_Creacion datetime NULL,
    Fecha_Modificacion datetime NULL,
    Estado bit NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    PRIMARY KEY (Empresa, Dia, Mes)
)
GO
CREATE TABLE RM_Control_Entradas_Detalle (
    ID bigint NOT NULL,
    Empresa int NOT NULL,
    Sucursal int NOT NULL,
    Empleado int NOT NULL,
    Fecha datetime NOT NULL,
    HorasExtra decimal(18, 2) NULL,
    HorasNoLab decimal(18, 2) NULL,
    HorasDobles decimal(18, 2) NULL,
    Feriado bit NULL,
    HorasCalc datetime NULL,
    HorasJornada datetime NULL,
    Diferencia decimal(18, 2) NULL,
    DiferenciaMod decimal(18, 2) NULL,
    Estado varchar(10) NULL,
    PRIMARY KEY (ID, Empresa, Sucursal, Empleado, Fecha)
)
GO
