-- HR personnel-action tables that the HR façade's (014 TRH) action jobs use; columns from the 002 records
-- their table classes read (014 src/WELVAVEX/RH, Generales); names as 026's code and our classes write them.
-- RH_TipoIncapacidad: leave types (TTipoIncapacidad); Tipo MAT maternity, INS insurance.
CREATE TABLE RH_TipoIncapacidad (
    id int NOT NULL,
    Tipo varchar(200) NULL,
    Descripcion varchar(200) NULL,
    TipoPago varchar(200) NULL,
    AcumCompleto bit NULL,
    DiasPaga int NULL,
    PorcentajePaga decimal(18,3) NULL,
    Tipo_CalculoDeduccion varchar(200) NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_TipoIncapacidad PRIMARY KEY (id)
)
GO
-- rh_Recargos: surcharges of a personnel action (TRecargos).
CREATE TABLE rh_Recargos (
    empresa int NOT NULL,
    empleado int NOT NULL,
    numero int NOT NULL,
    Desde datetime NULL,
    Planillas int NULL,
    Planillas_aplicadas int NULL,
    Tipo varchar(200) NULL,
    Monto decimal(18,3) NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_rh_Recargos PRIMARY KEY (empresa, empleado, numero)
)
GO
-- PL_Categoria: salary categories (026 TCategoria).
CREATE TABLE PL_Categoria (
    id int NOT NULL,
    Descripcion varchar(200) NULL,
    SalMinimo decimal(18,3) NULL,
    SalRecomendado decimal(18,3) NULL,
    SalMaximo decimal(18,3) NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_PL_Categoria PRIMARY KEY (id)
)
GO
-- RH_Traslado: transfers of a personnel action (TTraslado).
CREATE TABLE RH_Traslado (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Numero int NOT NULL,
    AreaOrigen int NULL,
    DeptoOrigen int NULL,
    SeccionOrigen int NULL,
    OficinaOrigen int NULL,
    AreaDestino int NULL,
    DeptoDestino int NULL,
    SeccionDestino int NULL,
    OficinaDestino int NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_Traslado PRIMARY KEY (Empresa, Empleado, Numero)
)
GO
-- RH_Cese: terminations of a personnel action (TCese).
CREATE TABLE RH_Cese (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    NomCompleto varchar(200) NULL,
    Numero int NOT NULL,
    Tipo varchar(200) NULL,
    Fecha datetime NULL,
    DiasAplicar decimal(18,3) NULL,
    Desde datetime NULL,
    Hasta datetime NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_Cese PRIMARY KEY (Empresa, Empleado, Numero)
)
GO
-- USP_Cnf_PreLiquidacion: pre-settlement of an employee (TPreLiquidacion).
CREATE TABLE USP_Cnf_PreLiquidacion (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Tipo int NOT NULL,
    Fecha_Ingreso datetime NULL,
    Fecha_Salida datetime NULL,
    ProCesantia decimal(18,3) NULL,
    ProVacaciones decimal(18,3) NULL,
    DiasVacaciones decimal(18,3) NULL,
    DiasCesantia decimal(18,3) NULL,
    DiasPreaviso decimal(18,3) NULL,
    DiasLactancia decimal(18,3) NULL,
    SalarioNeto decimal(18,3) NULL,
    AcumAguinaldo decimal(18,3) NULL,
    AportePatrono decimal(18,3) NULL,
    Motivo varchar(200) NULL,
    DiasPreavRe decimal(18,3) NULL,
    DiasOtrosRe decimal(18,3) NULL,
    MontoRebaja decimal(18,3) NULL,
    MontoLiq decimal(18,3) NULL,
    Comentario varchar(200) NULL,
    Fecha_Cese datetime NULL,
    TotalCesantia decimal(18,3) NULL,
    TotalPreaviso decimal(18,3) NULL,
    TotalVacaciones decimal(18,3) NULL,
    TotalAguinaldo decimal(18,3) NULL,
    TotalBono14 decimal(18,3) NULL,
    DiasAguinaldo smallint NULL,
    DiasBono14 smallint NULL,
    Dias_AdelantoCesantia decimal(18,3) NULL,
    Total_AdelantoCesantia decimal(18,3) NULL,
    Beneficiario_Liquidacion varchar(200) NULL,
    Beneficiario_Preaviso varchar(200) NULL,
    Beneficiario_OtrosDias varchar(200) NULL,
    CONSTRAINT PK_USP_Cnf_PreLiquidacion PRIMARY KEY (Empresa, Empleado, Tipo)
)
GO
-- USP_Cnf_Liquidacion: settlements (TLiquidacion).
CREATE TABLE USP_Cnf_Liquidacion (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Numero int NOT NULL,
    Fecha_Ingreso datetime NULL,
    Fecha_Salida datetime NULL,
    Tipo int NULL,
    ProCesantia decimal(18,3) NULL,
    ProVacaciones decimal(18,3) NULL,
    DiasVacaciones decimal(18,3) NULL,
    DiasCesantia decimal(18,3) NULL,
    DiasPreaviso decimal(18,3) NULL,
    DiasLactancia decimal(18,3) NULL,
    SalarioNeto decimal(18,3) NULL,
    AcumAguinaldo decimal(18,3) NULL,
    AportePatrono decimal(18,3) NULL,
    Motivo varchar(200) NULL,
    DiasPreavRe decimal(18,3) NULL,
    DiasOtrosRe decimal(18,3) NULL,
    MontoRebaja decimal(18,3) NULL,
    MontoLiq decimal(18,3) NULL,
    Comentario varchar(200) NULL,
    AsientoConta int NULL,
    Fecha_Cese datetime NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    TotalCesantia decimal(18,3) NULL,
    TotalPreaviso decimal(18,3) NULL,
    TotalVacaciones decimal(18,3) NULL,
    TotalAguinaldo decimal(18,3) NULL,
    TotalBono14 decimal(18,3) NULL,
    DiasAguinaldo smallint NULL,
    DiasBono14 smallint NULL,
    Dias_AdelantoCesantia decimal(18,3) NULL,
    Total_AdelantoCesantia decimal(18,3) NULL,
    Beneficiario_Liquidacion varchar(200) NULL,
    Beneficiario_Preaviso varchar(200) NULL,
    Beneficiario_OtrosDias varchar(200) NULL,
    CONSTRAINT PK_USP_Cnf_Liquidacion PRIMARY KEY (Empresa, Empleado, Numero)
)
GO
-- USP_Cnf_Hijos: children of an employee (THijos).
CREATE TABLE USP_Cnf_Hijos (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    Linea int NOT NULL,
    Nombre varchar(200) NULL,
    Fec_Nacimiento datetime NULL,
    Usuario varchar(200) NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_USP_Cnf_Hijos PRIMARY KEY (Empresa, Empleado, Linea)
)
GO
-- RH_TipoAccionInformativa: informative personnel-action types (TTipoAccionInformativa).
CREATE TABLE RH_TipoAccionInformativa (
    id int NOT NULL,
    nombre varchar(200) NULL,
    fecha_Actualizacion datetime NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_RH_TipoAccionInformativa PRIMARY KEY (id)
)
GO
-- PL_Empleados.Incapacitado: the leave status AplicarIncapacidad sets (026 TEmpleado.ActualizarIncapacidado).
ALTER TABLE PL_Empleados ADD Incapacitado varchar(1) NULL
GO
