-- Payroll setup tables of the payroll façade (014 TPlanilla over 026's table classes): columns read from each class's Insert/Record_Col.
-- Pl_IngDedTemporales: an employee's temporary income or deduction, by count (Vigencia) of payrolls (TIngDedTemporales).
CREATE TABLE Pl_IngDedTemporales (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    IngresoDeduccion int NOT NULL,
    Tipo varchar(1) NOT NULL,
    IndPorcMonto varchar(1) NULL,
    Porcentaje decimal(18,2) NULL,
    Cantidad decimal(18,2) NULL,
    Monto decimal(18,2) NULL,
    Prioridad int NULL,
    Vigencia int NULL,
    Corte_Realizado bit NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_Pl_IngDedTemporales PRIMARY KEY (Empresa, Empleado, IngresoDeduccion, Tipo)
)
GO
-- PL_DeducNoAplicadas: deductions a payroll could not apply, with the balance still owed (TDeducNoAplicadas).
CREATE TABLE PL_DeducNoAplicadas (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    IngresoDeduccion int NOT NULL,
    Tipo varchar(1) NOT NULL,
    TipoPlanilla int NOT NULL,
    NumNomina int NOT NULL,
    Monto decimal(18,2) NULL,
    Saldo decimal(18,2) NULL,
    prioridad int NULL,
    CONSTRAINT PK_PL_DeducNoAplicadas PRIMARY KEY (Empresa, Empleado, IngresoDeduccion, Tipo, TipoPlanilla, NumNomina)
)
GO
-- Pl_CtasOficinas: the ledger account and cost centres of each income/deduction per office (TCtasOficinas).
CREATE TABLE Pl_CtasOficinas (
    Empresa int NOT NULL,
    Area int NOT NULL,
    Depto int NOT NULL,
    Seccion int NOT NULL,
    Oficina int NOT NULL,
    Ingreso int NOT NULL,
    Tipo varchar(1) NOT NULL,
    CtaContable int NULL,
    Centro_Costo int NULL,
    Centro_Costo2 int NULL,
    Centro_Costo3 int NULL,
    Centro_Costo4 int NULL,
    Centro_Costo5 int NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_Pl_CtasOficinas PRIMARY KEY (Empresa, Area, Depto, Seccion, Oficina, Ingreso, Tipo)
)
GO
-- Pl_Horario: how each hour of each weekday is paid in a work-shift type (THorario).
CREATE TABLE Pl_Horario (
    TipoJornada int NOT NULL,
    Dia int NOT NULL,
    Hora int NOT NULL,
    TipoPago varchar(10) NULL,
    CONSTRAINT PK_Pl_Horario PRIMARY KEY (TipoJornada, Dia, Hora)
)
GO
