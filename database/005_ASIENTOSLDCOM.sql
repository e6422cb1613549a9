-- Journal entry tables (005_WELVAVEXASIENTOSLDCOM, TAsiento / TAsiento_Definicion / TAsiento_Detalle).
-- SQL Server script; one statement per batch. Columns as the code reads and writes them.
-- Entries themselves are made by the procedure Con_Asientos_Generar and sent by CON_Asiento_Enviar (below).
CREATE TABLE CON_Asiento_Encabezado (
    Emp_Id int NULL,
    Cadena_id int NULL,
    Suc_Id int NULL,
    Asiento_Id int NULL,
    Asiento_Estado varchar(255) NULL,
    Asiento_Tipo varchar(255) NULL,
    Asiento_Usuario_Crea bigint NULL,
    Asiento_Fecha_Crea datetime NULL,
    Asiento_Debito_Total float NULL,
    Asiento_Credito_Total float NULL,
    Asiento_Diferencia_Total float NULL,
    Codigo_Interfaz varchar(255) NULL,
    Asiento_Fecha_Envia datetime NULL,
    Asiento_Usuario_Envia int NULL
)
GO
CREATE TABLE CON_Asiento_Detalle (
    Consecutivo bigint NULL,
    Emp_Id int NULL,
    Cadena_id int NULL,
    Suc_id int NULL,
    Asiento_Tipo varchar(255) NULL,
    Asiento_Id int NULL,
    Asiento_Cuenta_Conta varchar(255) NULL,
    Asiento_Cuenta_ID varchar(255) NULL,
    Asiento_CC_Conta varchar(255) NULL,
    Asiento_Documento varchar(255) NULL,
    Asiento_Fecha datetime NULL,
    Asiento_DEBCRE varchar(255) NULL,
    Asiento_Monto float NULL,
    Asiento_Cierre_id int NULL,
    Documento_id int NULL
)
GO
CREATE TABLE CON_Asiento_Definicion (
    Asiento_Cuenta_Conta varchar(255) NULL,
    Asiento_Cuenta_Conta_Nombre varchar(255) NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Asiento_Tipo varchar(255) NULL,
    Asiento_Cuenta_Id varchar(255) NULL,
    Asiento_TipoCTa bigint NULL,
    Asiento_DEBCRE varchar(255) NULL,
    Asiento_Usuario_Modifica bigint NULL,
    Asiento_Fecha_Modifica datetime NULL,
    Asiento_Usuario_Crea bigint NULL,
    Asiento_Fecha_Crea datetime NULL,
    Consecutivo bigint NULL
)
GO

-- TAsiento.Generar_Asiento: the branch's posted lines of the period that belong to no entry yet
-- (CON_Asiento_Detalle, written by TAsiento_Detalle) become one entry per type: a new header with
-- the next number of the type, its debit and credit totals, GU (saved) when they balance and DE
-- when not, and the lines take the entry's number and the branch's chain (the lines' own when the
-- branch has none).
CREATE PROCEDURE dbo.Con_Asientos_Generar @Emp_Id int, @Suc_Id int, @Usuario_Id bigint
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Cadena_Id int
    DECLARE @Tipo varchar(255)
    DECLARE @Asiento_Id int
    DECLARE @Debito float
    DECLARE @Credito float
    SELECT @Cadena_Id = Cadena_Id FROM Sucursal WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
    IF @Cadena_Id IS NULL
        SELECT @Cadena_Id = MAX(Cadena_id) FROM CON_Asiento_Detalle WHERE Emp_Id = @Emp_Id AND Suc_id = @Suc_Id AND ISNULL(Asiento_Id, 0) = 0
    SELECT @Tipo = MIN(Asiento_Tipo) FROM CON_Asiento_Detalle
    WHERE Emp_Id = @Emp_Id AND Suc_id = @Suc_Id AND ISNULL(Asiento_Id, 0) = 0
    WHILE @Tipo IS NOT NULL
    BEGIN
        SELECT @Asiento_Id = ISNULL(MAX(Asiento_Id), 0) + 1 FROM CON_Asiento_Encabezado
        WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Asiento_Tipo = @Tipo
        UPDATE CON_Asiento_Detalle SET Asiento_Id = @Asiento_Id, Cadena_id = @Cadena_Id
        WHERE Emp_Id = @Emp_Id AND Suc_id = @Suc_Id AND Asiento_Tipo = @Tipo AND ISNULL(Asiento_Id, 0) = 0
        SELECT @Debito = ISNULL(SUM(CASE WHEN Asiento_DEBCRE = 'DEB' THEN Asiento_Monto ELSE 0 END), 0),
               @Credito = ISNULL(SUM(CASE WHEN Asiento_DEBCRE = 'CRE' THEN Asiento_Monto ELSE 0 END), 0)
        FROM CON_Asiento_Detalle
        WHERE Emp_Id = @Emp_Id AND Suc_id = @Suc_Id AND Asiento_Tipo = @Tipo AND Asiento_Id = @Asiento_Id
        INSERT INTO CON_Asiento_Encabezado (Emp_Id, Cadena_id, Suc_Id, Asiento_Id, Asiento_Estado, Asiento_Tipo, Asiento_Usuario_Crea,
            Asiento_Fecha_Crea, Asiento_Debito_Total, Asiento_Credito_Total, Asiento_Diferencia_Total)
        VALUES (@Emp_Id, @Cadena_Id, @Suc_Id, @Asiento_Id, CASE WHEN ROUND(@Debito - @Credito, 2) = 0 THEN 'GU' ELSE 'DE' END, @Tipo,
            @Usuario_Id, GETDATE(), @Debito, @Credito, @Debito - @Credito)
        SELECT @Tipo = MIN(Asiento_Tipo) FROM CON_Asiento_Detalle
        WHERE Emp_Id = @Emp_Id AND Suc_id = @Suc_Id AND ISNULL(Asiento_Id, 0) = 0 AND Asiento_Tipo > @Tipo
    END
END
GO

-- TAsiento.Enviar_Asiento: a balanced entry with accounts and centres is sent to accounting: it is
-- marked EN with who and when, and takes its interface code (type-number; a consolidated send
-- codes it by type and day instead, so that day's entries of the type go as one).
CREATE PROCEDURE dbo.CON_Asiento_Enviar @Emp_Id int, @Suc_Id int, @Tipo varchar(255), @Asiento_Id int, @Usuario_Id int,
    @Consolidado bit
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE CON_Asiento_Encabezado
    SET Asiento_Estado = 'EN', Asiento_Fecha_Envia = GETDATE(), Asiento_Usuario_Envia = @Usuario_Id,
        Codigo_Interfaz = CASE WHEN @Consolidado = 1 THEN @Tipo + '-' + CONVERT(varchar(8), GETDATE(), 112)
                               ELSE @Tipo + '-' + CONVERT(varchar(20), @Asiento_Id) END
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Asiento_Tipo = @Tipo AND Asiento_Id = @Asiento_Id
      AND ISNULL(Asiento_Estado, '') <> 'EN'
END
GO
