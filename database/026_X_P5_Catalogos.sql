-- Payroll catalog tables of 014's TPlanilla jobs (work schedules for clock marks, provision
-- accounts, split of temporary income, employee images, company SAP parameters), columns as
-- 026's table classes and 014's GE_ParametroCadenaDatos (the TRegParametroCadenaDatos record) read them.
CREATE TABLE PLMarca_Horario_Encabezado (
    Empresa int NOT NULL,
    HorarioID int NOT NULL,
    Descripcion varchar(255) NULL,
    FechaCreacion datetime NULL,
    FechaActualizacion datetime NOT NULL DEFAULT GETDATE(),
    UsuarioModifica varchar(255) NULL,
    Activo bit NOT NULL DEFAULT 1,
    Area int NOT NULL DEFAULT 0,
    Departamento varchar(255) NULL,
    PRIMARY KEY (Empresa, HorarioID)
)
GO
CREATE TABLE PLMarca_Horario_Detalle (
    Empresa int NOT NULL,
    HorarioID int NOT NULL,
    HorarioDetalleID int NOT NULL,
    Hora varchar(10) NULL,
    Lunes bit NOT NULL DEFAULT 0,
    Martes bit NOT NULL DEFAULT 0,
    Miercoles bit NOT NULL DEFAULT 0,
    Jueves bit NOT NULL DEFAULT 0,
    Viernes bit NOT NULL DEFAULT 0,
    Sabado bit NOT NULL DEFAULT 0,
    Domingo bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE PLMarca_Parametro (
    Empresa int NOT NULL,
    ParametroNombre varchar(100) NOT NULL,
    ParametroValor varchar(255) NULL,
    FechaActualizacion datetime NULL,
    UsuarioModifica varchar(255) NULL,
    PRIMARY KEY (Empresa, ParametroNombre)
)
GO
CREATE TABLE Pl_CtasProvision (
    Empresa int NOT NULL,
    Area int NOT NULL,
    Depto int NOT NULL,
    Seccion int NOT NULL,
    Oficina int NOT NULL,
    Provision int NOT NULL,
    CtaContable int NOT NULL DEFAULT 0,
    Centro_Costo int NOT NULL DEFAULT 0,
    Centro_Costo2 int NOT NULL DEFAULT 0,
    Centro_Costo3 int NOT NULL DEFAULT 0,
    Centro_Costo4 int NOT NULL DEFAULT 0,
    Centro_Costo5 int NOT NULL DEFAULT 0,
    Usuario_Modifica varchar(255) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    PRIMARY KEY (Empresa, Area, Depto, Seccion, Oficina, Provision)
)
GO
CREATE TABLE PL_IngresosTempoDist (
    Empresa int NOT NULL,
    Area int NOT NULL,
    Depto int NOT NULL,
    Seccion int NOT NULL,
    oficina int NOT NULL,
    Empleado int NOT NULL,
    Ingreso int NOT NULL,
    Tipo varchar(1) NOT NULL,
    IndPorcMonto varchar(1) NULL,
    Porcentaje decimal(18,4) NOT NULL DEFAULT 0,
    Cantidad decimal(18,4) NOT NULL DEFAULT 0,
    Monto decimal(18,4) NOT NULL DEFAULT 0,
    Corte_Realizado bit NOT NULL DEFAULT 0,
    Usuario_Modifica varchar(255) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    PRIMARY KEY (Empresa, Area, Depto, Seccion, oficina, Empleado, Ingreso, Tipo)
)
GO
CREATE TABLE PL_Empleado_Imagen (
    Consecutivo int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Nombre varchar(255) NULL,
    Fecha_Ultima_Actualizacion datetime NULL
)
GO
CREATE TABLE GE_ParametroCadenaDatos (
    Emp_Id smallint NOT NULL,
    Cadena_Id smallint NOT NULL,
    SAPServer varchar(255) NULL,
    SAPCompany varchar(255) NULL,
    SAPTipoBD varchar(255) NULL,
    SAPUserName varchar(255) NULL,
    SAPPassword varchar(255) NULL,
    SAPPassEncrip varchar(255) NULL,
    PRIMARY KEY (Emp_Id, Cadena_Id)
)
GO
-- General payroll parameters (PL_ParametrosGenerales, created by 026_X_P4_Consultas.sql): the columns TParametrosGenerales
-- also writes and reads; it reads numbers and flags with DataRow.Field<T>, so those are never null.
ALTER TABLE PL_ParametrosGenerales ADD MontoHijo decimal(18,4) NOT NULL DEFAULT 0
GO
ALTER TABLE PL_ParametrosGenerales ADD MontoEsposa decimal(18,4) NOT NULL DEFAULT 0
GO
ALTER TABLE PL_ParametrosGenerales ADD SalInembargable decimal(18,4) NOT NULL DEFAULT 0
GO
ALTER TABLE PL_ParametrosGenerales ADD PorcPensionado decimal(18,4) NOT NULL DEFAULT 0
GO
ALTER TABLE PL_ParametrosGenerales ADD UbicacionFotos varchar(255) NULL
GO
ALTER TABLE PL_ParametrosGenerales ADD ImpresionesAccionPersonal int NOT NULL DEFAULT 0
GO
ALTER TABLE PL_ParametrosGenerales ADD PorcExoneracionCargSoc decimal(18,4) NOT NULL DEFAULT 0
GO
ALTER TABLE PL_ParametrosGenerales ADD Muestra_Antiguedad bit NOT NULL DEFAULT 0
GO
ALTER TABLE PL_ParametrosGenerales ADD Permite_Indicar_Beneficiario bit NOT NULL DEFAULT 0
GO
ALTER TABLE PL_ParametrosGenerales ADD Permite_Vacacion_Fraccionada bit NOT NULL DEFAULT 0
GO
ALTER TABLE PL_ParametrosGenerales ADD Controla_Cantidad_PlazaOficinas bit NOT NULL DEFAULT 0
GO
ALTER TABLE PL_ParametrosGenerales ADD Habilita_GuardadoNube bit NOT NULL DEFAULT 0
GO
ALTER TABLE PL_ParametrosGenerales ADD URL_ServicioArchivos varchar(255) NULL
GO
ALTER TABLE PL_ParametrosGenerales ADD Cadena_Conexion_AzureBlobStorage varchar(500) NULL
GO
ALTER TABLE PL_ParametrosGenerales ADD Nombre_Contenedor_AzureBlobStorage varchar(255) NULL
GO
