-- Tables of the payroll façade's (014 TPlanilla) employee and organisation jobs: corporations,
-- countries, the company structure (areas, their companies, departments, sections, offices) and
-- the employees' distribution and location in it. The employee columns these jobs add to
-- PL_Empleados are in 026_X_P1_Empleados.sql, which sorts after database/026_Planillas.sql.
-- Only the columns these jobs read or write (026's TCorporacion, TPais, TAreas, TAreaEmpresa,
-- TDepartamentos, TSecciones, TOficinas, TEmpleadosDistribucion, TEmpleadosUbicacion, TEmpleado).
CREATE TABLE Corporacion (
    Corporacion_Id smallint NOT NULL PRIMARY KEY,
    Corporacion_Nombre varchar(100) NULL,
    Corporacion_Direccion varchar(255) NULL,
    Corporacion_Email varchar(100) NULL,
    Corporacion_Fax varchar(50) NULL,
    Corporacion_Telefono varchar(50) NULL,
    Corporacion_Site varchar(100) NULL,
    Corporacion_Fecha_Actualizacion datetime NULL,
    Corporacion_CedulaJuridica varchar(50) NULL
)
GO
CREATE TABLE Pl_Pais (
    codigo varchar(10) NOT NULL PRIMARY KEY,
    nombre varchar(100) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE PL_Areas (
    Id int NOT NULL PRIMARY KEY,
    Descripcion varchar(100) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE PL_Area_Empresa (
    Empresa int NOT NULL,
    Area int NOT NULL,
    CONSTRAINT PK_PL_Area_Empresa PRIMARY KEY (Empresa, Area)
)
GO
CREATE TABLE PL_Departamentos (
    Empresa int NOT NULL,
    Area int NOT NULL,
    Id int NOT NULL,
    Descripcion varchar(100) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_PL_Departamentos PRIMARY KEY (Empresa, Area, Id)
)
GO
CREATE TABLE PL_Secciones (
    Empresa int NOT NULL,
    Area int NOT NULL,
    Depto int NOT NULL,
    id int NOT NULL,
    Descripcion varchar(100) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_PL_Secciones PRIMARY KEY (Empresa, Area, Depto, id)
)
GO
CREATE TABLE PL_Oficinas (
    Empresa int NOT NULL,
    Area int NOT NULL,
    Depto int NOT NULL,
    Seccion int NOT NULL,
    id int NOT NULL,
    Descripcion varchar(100) NULL,
    Centro_Costo int NULL,
    Cantidad_Plazas int NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Control_Marcas bit NULL,
    Centro_Costo2 int NULL,
    Centro_Costo3 int NULL,
    Centro_Costo4 int NULL,
    Centro_Costo5 int NULL,
    CONSTRAINT PK_PL_Oficinas PRIMARY KEY (Empresa, Area, Depto, Seccion, id)
)
GO
CREATE TABLE PL_Empleados_Distribucion (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Area int NOT NULL,
    Depto int NOT NULL,
    Seccion int NOT NULL,
    Oficina int NOT NULL,
    Porcentaje decimal(18,2) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_PL_Empleados_Distribucion PRIMARY KEY (Empresa, Empleado, Area, Depto, Seccion, Oficina)
)
GO
CREATE TABLE PL_Empleados_Ubicacion (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Area int NOT NULL,
    Depto int NOT NULL,
    Seccion int NOT NULL,
    Oficina int NOT NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_PL_Empleados_Ubicacion PRIMARY KEY (Empresa, Empleado, Area, Depto, Seccion, Oficina)
)
GO
