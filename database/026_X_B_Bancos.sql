-- Tables of the banks' interface and the payroll report formats that 014's jobs use
-- (TBancos.InterfazAux_*, TPlanilla.EncabezadoFormatoReporte_Eliminar).
-- SQL Server script; one statement per batch. Columns from the 002 records and the code's inserts.
-- CB_BancosInterfazAuxiliares: checks passed from the auxiliary modules, numbered by ID (TCBInterfazAuxiliares).
CREATE TABLE CB_BancosInterfazAuxiliares (
    Empresa int NOT NULL,
    ID int NOT NULL,
    Cuenta int NULL,
    Fecha datetime NULL,
    Beneficiario varchar(255) NULL,
    Monto float NULL,
    Concepto varchar(255) NULL,
    Terminado bit NULL,
    Modulo int NULL,
    IDDocum int NULL,
    Cambio float NULL,
    PRIMARY KEY (Empresa, ID)
)
GO
-- Pl_Encabezado_FormatoReporte: the payroll report formats (TEncabezadoFormatoReporte).
CREATE TABLE Pl_Encabezado_FormatoReporte (
    Empresa int NOT NULL,
    Id int NOT NULL,
    NombreFormato varchar(100) NULL,
    DescripcionFormato varchar(255) NULL,
    Fecha datetime NULL,
    PRIMARY KEY (Empresa, Id)
)
GO
-- Pl_Detalle_FormatoReporte: the movements and fields of each format (TDetalleFormatoReporte).
CREATE TABLE Pl_Detalle_FormatoReporte (
    Empresa int NOT NULL,
    Id int NOT NULL,
    Movimiento_Id int NULL,
    Tipo varchar(10) NULL,
    NombreCampo varchar(100) NULL
)
GO
