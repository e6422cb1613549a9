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
