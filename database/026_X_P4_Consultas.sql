-- Tables and columns the employee's pay reads (payslip, year-end bonus, severance advance, general
-- information, salary book), the personnel-action annulments and the self-service approvals read
-- (014 TPlanilla through 026 WELVAVEX.Planillas), beyond those of 026_*.sql and 014_*.sql.
CREATE TABLE PL_Ingresos_Deducciones (
    Empresa int NOT NULL,
    Id int NOT NULL,
    Tipo varchar(1) NOT NULL,
    Descripcion varchar(100) NULL,
    Clase varchar(5) NULL,
    IndMontoPorc bit NULL,
    Valor decimal(18,2) NULL,
    TipoSalario varchar(5) NULL,
    Prioridad int NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Anos_Minimos int NULL,
    Anos_Tope int NULL,
    Anualidad bit NULL,
    AplicaAsociacion bit NULL,
    AplicaLibroSal bit NULL,
    AplicaRenta bit NULL,
    Centro_Costo int NULL,
    Centro_Costo2 int NULL,
    Centro_Costo3 int NULL,
    Centro_Costo4 int NULL,
    Centro_Costo5 int NULL,
    CtaContable int NULL,
    Excluido_CS bit NULL,
    MontoMaximoDeduccion money NULL,
    Nombre varchar(200) NULL,
    TipoClasificacion varchar(200) NULL,
    CONSTRAINT PK_PL_Ingresos_Deducciones PRIMARY KEY (Empresa, Id, Tipo)
)
GO
CREATE TABLE PL_Puestos (
    id int NOT NULL PRIMARY KEY,
    Descripcion varchar(100) NULL,
    SalMinimo decimal(18,2) NULL,
    SalMaximo decimal(18,2) NULL,
    CodINS int NULL,
    CodCCSS int NULL,
    Dias_Vacaciones_Acumulados float NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE Pl_Encabezado_AdelantoCesantia (
    Empresa int NOT NULL,
    Id int NOT NULL,
    TipoPlanilla int NULL,
    Fecha_Ejecucion datetime NULL,
    Estado varchar(1) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_Pl_Encabezado_AdelantoCesantia PRIMARY KEY (Empresa, Id)
)
GO
CREATE TABLE Pl_AdelantoCesantia (
    Empresa int NOT NULL,
    Id int NOT NULL,
    Empleado int NOT NULL,
    Dias_Cesantia decimal(18,2) NULL,
    Total_Salarios decimal(18,2) NULL,
    Promedio_Salario decimal(18,2) NULL,
    Total_Cesantia decimal(18,2) NULL,
    CONSTRAINT PK_Pl_AdelantoCesantia PRIMARY KEY (Empresa, Id, Empleado)
)
GO
CREATE TABLE PL_FotoEmpleado (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    UbicacionFotos varchar(300) NULL,
    Fecha_Actualizacion datetime NULL,
    CONSTRAINT PK_PL_FotoEmpleado PRIMARY KEY (Empresa, Empleado)
)
GO
CREATE TABLE RH_FotoEmpleado (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    UbicacionFotos varchar(300) NULL,
    Fecha_Actualizacion datetime NULL,
    CONSTRAINT PK_RH_FotoEmpleado PRIMARY KEY (Empresa, Empleado)
)
GO
CREATE TABLE PL_Empleados_Salud_Datos_Clinicos (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Clinico_Padecimientos varchar(500) NULL,
    Clinico_Medicamentos varchar(500) NULL,
    Clinico_Alergias varchar(500) NULL,
    Clinico_Cirugias varchar(500) NULL,
    Clinico_Otros varchar(500) NULL,
    CONSTRAINT PK_PL_Empleados_Salud_Datos_Clinicos PRIMARY KEY (Empresa, Empleado)
)
GO
CREATE TABLE PL_ParametrosGenerales (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Muestra_DiasVacaciones bit NULL,
    Tipo_Cambio decimal(18,4) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE RH_Autogestion_Aprobaciones (
    Gestion_id bigint NOT NULL,
    Gestion_Fecha datetime NULL,
    Empresa int NULL,
    Empleado int NULL,
    Gestion_Comentario varchar(500) NULL,
    Gestion_Estado varchar(5) NULL
)
GO
ALTER TABLE PL_Empleados ADD Cedula varchar(30) NULL
GO
ALTER TABLE PL_Empleados ADD Profesion varchar(100) NULL
GO
ALTER TABLE PL_Empleados ADD Puesto int NULL
GO
ALTER TABLE PL_Empleados ADD DiasVac decimal(18,2) NULL
GO
ALTER TABLE PL_Empleados ADD Fec_nacimiento datetime NULL
GO
ALTER TABLE PL_Empleados ADD Fec_ingreso datetime NULL
GO
ALTER TABLE PL_Empleados ADD ReportarA int NULL
GO
ALTER TABLE PL_Empleados ADD Telefono1 varchar(30) NULL
GO
ALTER TABLE PL_Empleados ADD Sexo varchar(1) NULL
GO
ALTER TABLE PL_Empleados ADD Cant_hijos int NULL
GO
ALTER TABLE PL_Empleados ADD Est_civil int NULL
GO
ALTER TABLE PL_Empleados ADD Nacionalidad varchar(1) NULL
GO
ALTER TABLE PL_Empleados ADD Direccion varchar(500) NULL
GO
ALTER TABLE PL_Empleados ADD Apartado varchar(50) NULL
GO
ALTER TABLE PL_Empleados ADD TipoSangre int NULL
GO
ALTER TABLE Pl_LibroSalarios ADD Deducciones decimal(18,2) NULL
GO
ALTER TABLE Pl_LibroSalarios ADD Renta decimal(18,2) NULL
GO
ALTER TABLE Pl_LibroSalarios ADD CreditoFiscal decimal(18,2) NULL
GO
ALTER TABLE Pl_LibroSalarios ADD DeduccionExcluyente decimal(18,2) NULL
