-- Planillas tables (026_WELVAVEXPlanillas), only those its tests use. SQL Server script; one statement per batch.
-- PL_Empleados: the payroll employee, keyed by Empresa and Empleado. TEmpleado.GeneraClave/VerificaClave/
-- ActualizaClave keep the self-service password (AES form) and the flag that forces its change.
-- The other columns that TEmpleado reads (/work/shared/notes/tables.txt) come with the jobs that read them.
CREATE TABLE PL_Empleados (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    TipoPlanilla int NULL,
    Nombre varchar(100) NULL,
    Apellido1 varchar(50) NULL,
    Apellido2 varchar(50) NULL,
    Estado varchar(1) NULL,
    email varchar(100) NULL,
    Password varchar(200) NULL,
    CambiaPassword bit NULL,
    CONSTRAINT PK_PL_Empleados PRIMARY KEY (Empresa, Empleado)
)
GO
-- PL_RangosVacacionesAcumuladas: a Desde-Hasta range and its accumulated vacation days (TRangosVacacionesAcumuladas).
CREATE TABLE PL_RangosVacacionesAcumuladas (
    Desde decimal(18,2) NOT NULL,
    Hasta decimal(18,2) NOT NULL,
    Dias decimal(18,2) NOT NULL
)
GO
