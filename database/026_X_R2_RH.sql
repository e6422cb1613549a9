-- Part 014, HR façade (TRH), round 4: the tables its annulments and catalogs use, and the columns of
-- PL_Empleados that TEmpleado.ListarValidaCese / ListarActivosValidaTipoAccion (026) read and no other
-- script adds (types as TEmpleado.Record_Col reads them).
CREATE TABLE RH_Incapacidad (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Numero int NOT NULL,
    Tipo int NULL,
    Desde datetime NULL,
    Hasta datetime NULL,
    DiasAAplicar decimal(18,2) NULL,
    DiasAplicados decimal(18,2) NULL,
    Motivo varchar(500) NULL,
    Estado varchar(1) NULL,
    IdDetalleAP int NULL,
    MontoPagoDia decimal(18,2) NULL,
    Info_Desde datetime NULL,
    Info_Hasta datetime NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE USP_Cnf_TipoCXC (
    Empresa int NOT NULL,
    id int NOT NULL,
    Nombre varchar(100) NULL,
    CtaContable int NULL,
    Centro_Costo int NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Centro_Costo2 int NULL,
    Centro_Costo3 int NULL,
    Centro_Costo4 int NULL,
    Centro_Costo5 int NULL,
    CONSTRAINT PK_USP_Cnf_TipoCXC PRIMARY KEY (Empresa, id)
)
GO
CREATE TABLE USP_Cnf_TipoDocumento (
    Empresa int NOT NULL,
    Id smallint NOT NULL,
    Descripcion varchar(100) NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_USP_Cnf_TipoDocumento PRIMARY KEY (Empresa, Id)
)
GO
CREATE TABLE USP_Cnf_DocumentosxEmpleado (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    IdTipoDocumento smallint NOT NULL,
    Nombre varchar(150) NOT NULL,
    Estado varchar(1) NULL,
    Descripcion varchar(500) NULL,
    FechaObtencion datetime NULL,
    Ubicacion varchar(500) NULL,
    Fecha_Crea datetime NULL,
    Usuario_Crea varchar(50) NULL,
    Fecha_Inactiva datetime NULL,
    Usuario_Inactiva varchar(50) NULL,
    Motivo_Anula varchar(500) NULL,
    CONSTRAINT PK_USP_Cnf_DocumentosxEmpleado PRIMARY KEY (Empresa, Empleado, IdTipoDocumento, Nombre)
)
GO
ALTER TABLE PL_Empleados ADD NumAsegurado varchar(30) NULL
GO
ALTER TABLE PL_Empleados ADD Telefono2 varchar(30) NULL
GO
ALTER TABLE PL_Empleados ADD Telefono3 varchar(30) NULL
GO
ALTER TABLE PL_Empleados ADD Telefono4 varchar(30) NULL
GO
ALTER TABLE PL_Empleados ADD TipoPoliza int NULL
GO
ALTER TABLE PL_Empleados ADD TipoSeguro int NULL
GO
ALTER TABLE PL_Empleados ADD IndAdelPorc bit NULL
GO
ALTER TABLE PL_Empleados ADD MontoAdelPorc decimal(18,2) NULL
GO
ALTER TABLE PL_Empleados ADD TipoBanco varchar(10) NULL
GO
ALTER TABLE PL_Empleados ADD CuentaBanco varchar(50) NULL
GO
ALTER TABLE PL_Empleados ADD TipoCtaBanco int NULL
GO
ALTER TABLE PL_Empleados ADD OficCtaBanco varchar(50) NULL
GO
ALTER TABLE PL_Empleados ADD NumTarjeta varchar(30) NULL
GO
ALTER TABLE PL_Empleados ADD Marca_Tarjeta bit NULL
GO
ALTER TABLE PL_Empleados ADD Asociado bit NULL
GO
ALTER TABLE PL_Empleados ADD Cotiza_caja bit NULL
GO
ALTER TABLE PL_Empleados ADD IndPensionado bit NULL
GO
ALTER TABLE PL_Empleados ADD TipoPago int NULL
GO
ALTER TABLE PL_Empleados ADD Fecha_Salida datetime NULL
GO
ALTER TABLE PL_Empleados ADD Lista_Negra bit NULL
GO
ALTER TABLE PL_Empleados ADD Area_l int NULL
GO
ALTER TABLE PL_Empleados ADD Depto_l int NULL
GO
ALTER TABLE PL_Empleados ADD Seccion_l int NULL
GO
ALTER TABLE PL_Empleados ADD Oficina_l int NULL
GO
ALTER TABLE PL_Empleados ADD Cta_Banco varchar(50) NULL
GO
ALTER TABLE PL_Empleados ADD TipoCedula int NULL
GO
ALTER TABLE PL_Empleados ADD Pais varchar(50) NULL
GO
ALTER TABLE PL_Empleados ADD Preliquidado bit NULL
GO
ALTER TABLE PL_Empleados ADD Prestamo_Pendiente bit NULL
GO
ALTER TABLE PL_Empleados ADD NumeroContratoPC varchar(50) NULL
GO
ALTER TABLE PL_Empleados ADD MontoMensualPC decimal(18,2) NULL
GO
ALTER TABLE PL_Empleados ADD Ahorro_escolar bit NULL
GO
ALTER TABLE PL_Empleados ADD ApruebaAcciones bit NULL
GO
ALTER TABLE PL_Empleados ADD Usuario_Bloqueado bit NULL
GO
ALTER TABLE PL_Empleados ADD Email2 varchar(100) NULL
GO
ALTER TABLE PL_Empleados ADD UsuarioLDCOM varchar(50) NULL
GO
ALTER TABLE PL_Empleados ADD UsuarioLDFAS varchar(50) NULL
GO
ALTER TABLE PL_Empleados ADD UsuarioOtros varchar(50) NULL
GO
ALTER TABLE PL_Empleados ADD AportaMagisterio bit NULL
GO
ALTER TABLE PL_Empleados ADD TipoSalario smallint NULL
GO
ALTER TABLE PL_Empleados ADD ReportarARelojMarcador int NULL
GO
ALTER TABLE PL_Empleados ADD UsuarioSistema varchar(50) NULL
GO
ALTER TABLE PL_Empleados ADD Magisterio_Reparto bit NULL
GO
ALTER TABLE PL_Empleados ADD Conyuge varchar(150) NULL
GO
ALTER TABLE PL_Empleados ADD NIT varchar(30) NULL
GO
ALTER TABLE PL_Empleados ADD Irtra varchar(30) NULL
GO
ALTER TABLE PL_Empleados ADD Adelanto_Cesantia bit NULL
GO
ALTER TABLE PL_Empleados ADD Acumula_Vacaciones int NULL
GO
ALTER TABLE PL_Empleados ADD Acumula_Antiguedad bit NULL
GO
ALTER TABLE PL_Empleados ADD Fecha_Antiguedad datetime NULL
GO
ALTER TABLE PL_Empleados ADD Antiguedad_Reconocida int NULL
GO
ALTER TABLE PL_Empleados ADD ReportaAJefe int NULL
GO
-- Counters and functions
CREATE PROCEDURE dbo.PL_ConsecutivoWeb @Empresa int, @Nombre varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    UPDATE PL_Consecutivos SET Valor = Valor + 1 WHERE Empresa = @Empresa AND Nombre = @Nombre
    IF @@ROWCOUNT = 0
        INSERT INTO PL_Consecutivos (Empresa, Nombre, Valor) VALUES (@Empresa, @Nombre, 1)
    SELECT Valor AS Consecutivo FROM PL_Consecutivos WHERE Empresa = @Empresa AND Nombre = @Nombre
END
GO
-- CB_ContadoresWeb: the counters of CB_SigContadorWEB, per company and name (AUXILIARES); Valor is the last
-- number given.
CREATE TABLE CB_ContadoresWeb (
    Empresa int NOT NULL,
    Nombre varchar(50) NOT NULL,
    Valor int NOT NULL,
    PRIMARY KEY (Empresa, Nombre)
)
GO
CREATE PROCEDURE dbo.CB_SigContadorWEB @Empresa int, @Nombre varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    UPDATE CB_ContadoresWeb SET Valor = Valor + 1 WHERE Empresa = @Empresa AND Nombre = @Nombre
    IF @@ROWCOUNT = 0
        INSERT INTO CB_ContadoresWeb (Empresa, Nombre, Valor) VALUES (@Empresa, @Nombre, 1)
    SELECT Valor FROM CB_ContadoresWeb WHERE Empresa = @Empresa AND Nombre = @Nombre
END
GO
-- The active employees whose requests an employee approves (ReportarA) or approves as their boss (ReportaAJefe).
CREATE FUNCTION dbo.FN_Tabla_RH_AprobacionEmpleado(@Empresa int, @Empleado int) RETURNS TABLE AS RETURN (
    SELECT Empresa, Empleado FROM PL_Empleados WHERE Empresa = @Empresa AND ReportarA = @Empleado AND Estado = 'A'
)
GO
CREATE FUNCTION dbo.FN_Tabla_RH_AprobacionEmpleadoJefe(@Empresa int, @Empleado int) RETURNS TABLE AS RETURN (
    SELECT Empresa, Empleado FROM PL_Empleados WHERE Empresa = @Empresa AND ReportaAJefe = @Empleado AND Estado = 'A'
)
GO
-- An employee's salary: SB the base salary; SN the net pay (incomes less deductions) of the last payroll paid.
CREATE FUNCTION dbo.FPL_GetSalario(@Empresa int, @Empleado int, @Tipo varchar(5)) RETURNS money AS
BEGIN
    IF @Tipo = 'SN'
        RETURN (SELECT SUM(CASE WHEN H.Tipo = 'I' THEN H.Monto ELSE -H.Monto END) FROM PL_SalarioHisto H
                WHERE H.empresa = @Empresa AND H.empleado = @Empleado
                  AND H.NumNomina = (SELECT MAX(NumNomina) FROM PL_SalarioHisto WHERE empresa = @Empresa AND empleado = @Empleado))
    RETURN (SELECT SalarioBase FROM PL_Empleados WHERE Empresa = @Empresa AND Empleado = @Empleado)
END
GO
-- An employee's location: area-department-section-office names, as TAutogestion.List_Ubicaciones joins them.
CREATE FUNCTION dbo.FPL_Ubicacion(@Empresa int, @Area int, @Depto int, @Seccion int, @Oficina int) RETURNS varchar(500) AS
BEGIN
    RETURN (SELECT ISNULL((SELECT Descripcion FROM PL_Areas WHERE Id = @Area), '') + '-'
        + ISNULL((SELECT Descripcion FROM PL_Departamentos WHERE Empresa = @Empresa AND Area = @Area AND Id = @Depto), '') + '-'
        + ISNULL((SELECT Descripcion FROM PL_Secciones WHERE Empresa = @Empresa AND Area = @Area AND Depto = @Depto AND id = @Seccion), '') + '-'
        + ISNULL((SELECT Descripcion FROM PL_Oficinas WHERE Empresa = @Empresa AND Area = @Area AND Depto = @Depto AND Seccion = @Seccion AND id = @Oficina), ''))
END
GO
ALTER TABLE PL_Empleados ADD Permite_Solicitud_Horas_Extra bit NULL
GO
