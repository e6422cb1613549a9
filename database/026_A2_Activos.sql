-- Part 014 (ControlBusiness), banks of TBancos (WELVAVEX.Bancos): the tables its closing and deposit jobs use.
-- Columns from the 002 records TRegCierres and TRegCBDeposito; names from TCBCierres and TCBDepositos.
-- CB_BancosCierres: the bank closings, one per company, date and type (TCBCierres).
CREATE TABLE CB_BancosCierres (
    empresa int NOT NULL,
    fecha datetime NOT NULL,
    tipo varchar(10) NOT NULL,
    usuario varchar(50) NULL,
    activo bit NULL,
    Fecha_Actualizacion datetime NULL,
    PRIMARY KEY (empresa, fecha, tipo)
)
GO
-- CB_BancosDepositos: the deposits of a bank account, numbered by ID (TCBDepositos).
CREATE TABLE CB_BancosDepositos (
    ID int NOT NULL PRIMARY KEY,
    Empresa int NOT NULL,
    Cuenta int NOT NULL,
    Numero varchar(50) NOT NULL,
    Descripcion varchar(255) NULL,
    Fecha datetime NULL,
    DetalleEfectivo decimal(18,2) NULL,
    DetalleCheque decimal(18,2) NULL,
    NumeroCheque varchar(50) NULL
)
GO
