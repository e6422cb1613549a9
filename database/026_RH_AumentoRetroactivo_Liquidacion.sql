-- Tables of ControlBusiness (014) WELVAVEX.RH.TRH.AumentoRetroActivo and CalcularLiquidacion, beyond
-- database/026_Planillas.sql (which this script follows: it adds the employee columns they read and write).
-- Only the columns these two read or write; the rest of each table comes with the jobs that use it.
ALTER TABLE PL_Empleados ADD SalarioBase decimal(18,3) NULL
GO
ALTER TABLE PL_Empleados ADD SalHora decimal(18,3) NULL
GO
ALTER TABLE PL_Empleados ADD SalDia decimal(18,3) NULL
GO
ALTER TABLE PL_Empleados ADD Salario_Base_Extranjera decimal(18,3) NULL
GO
ALTER TABLE PL_Empleados ADD Moneda_Salario int NULL
GO
ALTER TABLE PL_Empleados ADD TipoJornada int NULL
GO
ALTER TABLE PL_Empleados ADD fec_IniCesantia datetime NULL
GO
ALTER TABLE PL_Empleados ADD Usuario_Modifica varchar(50) NULL
GO
-- PL_TipoJornada: the work-schedule type (TTipoJornada); days and hours of its period give the daily and hourly salary.
CREATE TABLE PL_TipoJornada (
    Id int NOT NULL PRIMARY KEY,
    Descripcion varchar(100) NULL,
    Jornada varchar(50) NULL,
    HorasPeriodo real NULL,
    DiasPeriodo real NULL,
    tipoJornada varchar(10) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
-- RH_AccionPersonal: personnel actions (026's TAccionPersonal); a raise is Tipo "AU".
CREATE TABLE RH_AccionPersonal (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Numero int NOT NULL,
    Tipo varchar(5) NULL,
    Fecha datetime NULL,
    Comentario varchar(500) NULL,
    Estado varchar(1) NULL,
    TipoAccionInformativa int NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_AccionPersonal PRIMARY KEY (Empresa, Empleado, Numero)
)
GO
-- RH_Aumentos: the salary before and after the raise of a personnel action (TAumentos over TRegAumento); Tipo "R" retroactive.
CREATE TABLE RH_Aumentos (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Numero int NOT NULL,
    Tipo varchar(1) NOT NULL,
    SalarioAnterior decimal(18,3) NULL,
    SalarioActual decimal(18,3) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_Aumentos PRIMARY KEY (Empresa, Empleado, Numero, Tipo)
)
GO
-- RH_AumentosRetroactivos: per line of a paid payroll the amount paid and the amount due after a retroactive
-- raise (TAumentosRetroActivos over TRegAumentosRetroactivos), and the payroll that pays the difference.
CREATE TABLE RH_AumentosRetroactivos (
    Empresa int NOT NULL,
    TipoPlanillaAplica int NOT NULL,
    NumNominaAplica int NOT NULL,
    Empleado int NOT NULL,
    NumeroAP int NOT NULL,
    TipoPlanilla int NOT NULL,
    NumNomina int NOT NULL,
    IngresoDeduccion int NOT NULL,
    Tipo varchar(1) NULL,
    ValorAnterior decimal(18,2) NULL,
    ValorActual decimal(18,2) NULL
)
GO
-- pl_TipoPlanillaHisto: the payrolls closed (the one open of each type is Pl_TipoPlanilla's NumNomina, database/014_Contabilidad.sql).
CREATE TABLE pl_TipoPlanillaHisto (
    empresa int NOT NULL,
    TipoPlanilla int NOT NULL,
    NumNomina int NOT NULL,
    Mes int NULL,
    Ano int NULL,
    Desde datetime NULL,
    Hasta datetime NULL,
    CONSTRAINT PK_pl_TipoPlanillaHisto PRIMARY KEY (empresa, TipoPlanilla, NumNomina)
)
GO
-- PL_SalarioHisto: the lines (income "I" / deduction "D" per concept IngresoDeduccion) each closed payroll paid, with the end of its period.
CREATE TABLE PL_SalarioHisto (
    empresa int NOT NULL,
    empleado int NOT NULL,
    TipoPlanilla int NOT NULL,
    NumNomina int NOT NULL,
    IngresoDeduccion int NOT NULL,
    Tipo varchar(1) NOT NULL,
    Prioridad int NULL,
    Cantidad decimal(18,2) NULL,
    Monto decimal(18,2) NULL,
    Hasta datetime NULL
)
GO
-- PL_ParametrosPlanilla: the payroll settings of a company (TParametrosPlanilla); Ordinario is the concept of the ordinary salary.
CREATE TABLE PL_ParametrosPlanilla (
    Empresa int NOT NULL PRIMARY KEY,
    Ordinario int NULL
)
GO
-- Pl_LibroSalarios: what each employee earned per month (salary book).
CREATE TABLE Pl_LibroSalarios (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Ano int NOT NULL,
    Mes int NOT NULL,
    Ingresos decimal(18,2) NULL,
    Ingresos_Moneda_Extranjera decimal(18,2) NULL,
    DiasLaborados decimal(18,2) NULL,
    Area int NULL,
    Deducciones_Moneda_Extranjera money NULL,
    Depto int NULL,
    DiasIns money NULL,
    Extraordinario money NULL,
    Extraordinario_Moneda_Extranjera money NULL,
    MontoSeguroObligatorio money NULL,
    Oficina int NULL,
    Renta_Moneda_Extranjera money NULL,
    Seccion int NULL,
    Subsidios money NULL,
    Subsidios_Moneda_Extranjera money NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Usuario_Modifica varchar(200) NULL,
    CONSTRAINT PK_Pl_LibroSalarios PRIMARY KEY (Empresa, Empleado, Ano, Mes)
)
GO
