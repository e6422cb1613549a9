-- Tables of the accounting façade (part 014, TContabilidad) that its jobs use. Catalogo,
-- Catalogo_Centro_Costo and Tipo_Asientos are created by 024_InterfazConta.sql.
CREATE TABLE CB_EncabezadoAsiento (
    id int NOT NULL,
    Tipo int NULL,
    Numero int NULL,
    Descripcion varchar(500) NULL,
    Fecha datetime NULL,
    Estado int NULL,
    Debitos decimal(18,2) NULL,
    Creditos decimal(18,2) NULL,
    empresa int NOT NULL,
    Digitado datetime NULL,
    DigitadoX varchar(50) NULL,
    AprobadoX varchar(50) NULL,
    AplicadoX varchar(50) NULL,
    AnuladoX varchar(50) NULL,
    Modificado varchar(50) NULL,
    Reversado varchar(50) NULL,
    Utilizado bit NULL,
    Creacionlocal bit NULL,
    Fecha_Actualizacion datetime NULL,
    Tipo_Anulacion int NULL,
    Modulo int NULL,
    Asiento_ID int NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE CB_DetalleAsiento (
    Asiento int NOT NULL,
    Linea int NULL,
    Cuenta int NULL,
    Monto decimal(18,2) NULL,
    Haber decimal(18,2) NULL,
    Debe decimal(18,2) NULL,
    Credito bit NULL,
    Referencia varchar(500) NULL,
    Referencia2 varchar(500) NULL,
    Fecha datetime NULL,
    Documento varchar(100) NULL,
    Fecha_Actualizacion datetime NULL,
    Centro_Costo int NULL,
    TipoDoc int NULL
)
GO
CREATE TABLE CB_EncabezadoAsientoMayoriza (
    Id int NOT NULL,
    Fecha datetime NULL
)
GO
CREATE TABLE CB_Contadores (
    Empresa int NOT NULL,
    InicioPeriodo datetime NOT NULL,
    Nombre varchar(100) NOT NULL,
    value int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE CB_CatalogoXCentroCosto (
    Empresa int NOT NULL,
    ID int NOT NULL,
    Centro_Costo int NOT NULL,
    Saldo_00 decimal(18,2) NULL,
    Saldo_01 decimal(18,2) NULL,
    Saldo_02 decimal(18,2) NULL,
    Saldo_03 decimal(18,2) NULL,
    Saldo_04 decimal(18,2) NULL,
    Saldo_05 decimal(18,2) NULL,
    Saldo_06 decimal(18,2) NULL,
    Saldo_07 decimal(18,2) NULL,
    Saldo_08 decimal(18,2) NULL,
    Saldo_09 decimal(18,2) NULL,
    Saldo_10 decimal(18,2) NULL,
    Saldo_11 decimal(18,2) NULL,
    Saldo_12 decimal(18,2) NULL,
    Estado varchar(10) NULL,
    EsHijo bit NULL,
    Fecha_Actualizacion datetime NULL
)
GO
