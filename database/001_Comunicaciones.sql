-- Comunicaciones tables (001_WELVAVEXComunicaciones TSincroniza): the branch synchronisation
-- sessions (header) and their files per branch (detail).
CREATE TABLE Sincronizacion_Encabezado (
    Emp_Id int NOT NULL,
    Sinc_Tipo varchar(3) NOT NULL,
    Sinc_Id bigint NOT NULL,
    Sinc_Fecha datetime NULL,
    Sinc_Estructura varbinary(max) NULL,
    Sinc_Estructura_Nombre varchar(150) NULL,
    Sinc_Registros varbinary(max) NULL,
    Sinc_Registros_Nombre varchar(150) NULL,
    Sinc_Usuarios varbinary(max) NULL,
    Sinc_Usuarios_Nombre varchar(150) NULL,
    Sinc_Estado varchar(4) NULL,
    Sinc_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Sinc_Tipo, Sinc_Id)
)
GO
CREATE TABLE Sincronizacion_Detalle (
    Emp_Id int NOT NULL,
    Sinc_Tipo varchar(3) NOT NULL,
    Sinc_Id bigint NOT NULL,
    Sinc_Fecha datetime NULL,
    Suc_Id int NOT NULL,
    Detalle_Id int NOT NULL,
    Detalle_Registros_Nombre varchar(150) NULL,
    Detalle_Procesado bit NOT NULL DEFAULT 0,
    Sinc_Detalle_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Sinc_Tipo, Sinc_Id, Detalle_Id)
)
GO

-- Branch synchronisation set-up (TSincroniza): the branches, catalogue tables and transaction tables it syncs.
CREATE TABLE Sincroniza_Catalogos (
    Tabla_Nombre varchar(128) NOT NULL,
    Tabla_Grupo int NULL,
    Tabla_LLaves varchar(1000) NULL,
    Tabla_Columnas varchar(4000) NULL,
    Tabla_Filtros varchar(1000) NULL,
    Tabla_CampoFiltro_Fecha varchar(128) NULL,
    Tabla_Orden int NULL
)
GO
CREATE TABLE Sincroniza_Sucursales (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Suc_Nombre varchar(100) NULL,
    Suc_Url varchar(255) NULL
)
GO
CREATE TABLE Sincroniza_Transacciones (
    Tabla_Nombre varchar(128) NOT NULL,
    Tabla_LLaves varchar(1000) NULL,
    Tabla_Orden int NULL
)
GO

-- TSincroniza.ConvierteCadena: the text given, as the bytes the caller reads back as ASCII.
CREATE PROCEDURE dbo.Convierte_Cadena @Cadena varchar(max)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT CAST(@Cadena AS varbinary(max)) AS Cadena
END
GO

-- TSincroniza (structures of the synchronised tables): a table's columns in their order, joined by
-- '¤' (only those of the comma separated list @Columnas when one is given), the row layout the
-- branch reads the table's records with.
CREATE PROCEDURE dbo.Sinc_Genera_Estructuras @Tabla varchar(128), @Columnas varchar(4000) = ''
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Cadena varchar(max)
    DECLARE @Posicion int
    DECLARE @Columna varchar(128)
    SET @Cadena = ''
    SELECT @Posicion = MIN(ORDINAL_POSITION) FROM INFORMATION_SCHEMA.COLUMNS
    WHERE LOWER(TABLE_NAME) = LOWER(@Tabla)
      AND (@Columnas IS NULL OR @Columnas = '' OR LOWER(COLUMN_NAME) IN (SELECT LOWER(LTRIM(RTRIM(value))) FROM STRING_SPLIT(@Columnas, ',')))
    WHILE @Posicion IS NOT NULL
    BEGIN
        SELECT @Columna = COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE LOWER(TABLE_NAME) = LOWER(@Tabla) AND ORDINAL_POSITION = @Posicion
        SET @Cadena = CASE WHEN @Cadena = '' THEN @Columna ELSE CONCAT(@Cadena, '¤', @Columna) END
        SELECT @Posicion = MIN(ORDINAL_POSITION) FROM INFORMATION_SCHEMA.COLUMNS
        WHERE LOWER(TABLE_NAME) = LOWER(@Tabla) AND ORDINAL_POSITION > @Posicion
          AND (@Columnas IS NULL OR @Columnas = '' OR LOWER(COLUMN_NAME) IN (SELECT LOWER(LTRIM(RTRIM(value))) FROM STRING_SPLIT(@Columnas, ',')))
    END
    SELECT @Cadena AS Estructura
END
GO

-- TSincroniza.Genera_Registros (Consulta_Detalle_General/_Sucursal): the records of a synchronised table
-- (Sincroniza_Catalogos) for a branch, in the column layout Sinc_Genera_Estructuras gives (the columns of the
-- comma separated list @Columnas, all when empty). @Filtros lists columns as TSincronizacion's Tabla_Filtros:
-- Emp_Id is the company's, Suc_Id the branch's, any other is a date column, as @CampoFecha: the rows changed
-- after @Fecha. Names that are no column of the table are left out.
CREATE PROCEDURE dbo.Sincroniza_Genera_Registro @Emp_Id int, @Suc_Id int, @Fecha datetime, @Tabla varchar(128),
    @Columnas varchar(4000) = '', @Filtros varchar(1000) = '', @CampoFecha varchar(128) = ''
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Nombre varchar(128)
    DECLARE @Lista varchar(max)
    DECLARE @Donde varchar(max)
    DECLARE @Posicion int
    DECLARE @Columna varchar(128)
    DECLARE @Sql nvarchar(max)
    SELECT @Nombre = MIN(TABLE_NAME) FROM INFORMATION_SCHEMA.COLUMNS WHERE LOWER(TABLE_NAME) = LOWER(@Tabla)
    IF @Nombre IS NULL
    BEGIN
        RAISERROR('Sincroniza_Genera_Registro: the table %s does not exist', 16, 1, @Tabla)
        RETURN
    END
    SET @Lista = ''
    SELECT @Posicion = MIN(ORDINAL_POSITION) FROM INFORMATION_SCHEMA.COLUMNS
    WHERE TABLE_NAME = @Nombre
      AND (@Columnas IS NULL OR @Columnas = '' OR LOWER(COLUMN_NAME) IN (SELECT LOWER(LTRIM(RTRIM(value))) FROM STRING_SPLIT(@Columnas, ',')))
    WHILE @Posicion IS NOT NULL
    BEGIN
        SELECT @Columna = COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @Nombre AND ORDINAL_POSITION = @Posicion
        SET @Lista = CASE WHEN @Lista = '' THEN @Columna ELSE CONCAT(@Lista, ', ', @Columna) END
        SELECT @Posicion = MIN(ORDINAL_POSITION) FROM INFORMATION_SCHEMA.COLUMNS
        WHERE TABLE_NAME = @Nombre AND ORDINAL_POSITION > @Posicion
          AND (@Columnas IS NULL OR @Columnas = '' OR LOWER(COLUMN_NAME) IN (SELECT LOWER(LTRIM(RTRIM(value))) FROM STRING_SPLIT(@Columnas, ',')))
    END
    SET @Donde = '1 = 1'
    SELECT @Posicion = MIN(ORDINAL_POSITION) FROM INFORMATION_SCHEMA.COLUMNS
    WHERE TABLE_NAME = @Nombre
      AND LOWER(COLUMN_NAME) IN (SELECT LOWER(LTRIM(RTRIM(value))) FROM STRING_SPLIT(CONCAT(@Filtros, ',', @CampoFecha), ','))
    WHILE @Posicion IS NOT NULL
    BEGIN
        SELECT @Columna = COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @Nombre AND ORDINAL_POSITION = @Posicion
        SET @Donde = CONCAT(@Donde, ' AND ', @Columna, CASE WHEN LOWER(@Columna) = 'emp_id' THEN ' = @Emp_Id' WHEN LOWER(@Columna) = 'suc_id' THEN ' = @Suc_Id' ELSE ' > @Fecha' END)
        SELECT @Posicion = MIN(ORDINAL_POSITION) FROM INFORMATION_SCHEMA.COLUMNS
        WHERE TABLE_NAME = @Nombre AND ORDINAL_POSITION > @Posicion
          AND LOWER(COLUMN_NAME) IN (SELECT LOWER(LTRIM(RTRIM(value))) FROM STRING_SPLIT(CONCAT(@Filtros, ',', @CampoFecha), ','))
    END
    SET @Sql = CONCAT('SELECT ', @Lista, ' FROM ', @Nombre, ' WHERE ', @Donde)
    EXEC sp_executesql @Sql, N'@Emp_Id int, @Suc_Id int, @Fecha datetime', @Emp_Id = @Emp_Id, @Suc_Id = @Suc_Id, @Fecha = @Fecha
END
GO

-- TSincroniza.Genera_Registros_Transacciones (Consulta_Detalle_Transacciones): a branch's records of a
-- transaction table (Sincroniza_Transacciones) for the server, in the columns @Campos of its structure: those of
-- the company and branch (Emp_Id, Suc_Id, when the table has them) changed after @Fecha (its *_Fec_Actualizacion
-- column, when it has one).
CREATE PROCEDURE dbo.Sincroniza_Registros_to_Server @Tabla varchar(128), @Campos varchar(4000), @Emp_Id int, @Suc_Id int, @Fecha datetime
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @CampoFecha varchar(128)
    SELECT @CampoFecha = MIN(COLUMN_NAME) FROM INFORMATION_SCHEMA.COLUMNS
    WHERE LOWER(TABLE_NAME) = LOWER(@Tabla) AND LOWER(COLUMN_NAME) LIKE '%fec_actualizacion'
    EXEC dbo.Sincroniza_Genera_Registro @Emp_Id, @Suc_Id, @Fecha, @Tabla, @Campos, 'Emp_Id,Suc_Id', @CampoFecha
END
GO
