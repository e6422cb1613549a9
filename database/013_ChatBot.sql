-- ChatBot tables (013_WELVAVEXChatBot): the article search (TSolicitudArticulo.List) joins Articulo
-- (011_Catalogos.sql, which has the columns it reads) to the branch prices below, with the columns
-- it reads. Other parts read more columns of this table: they add them.
CREATE TABLE Articulo_x_Sucursal (
    AxS_Porc_Impuesto float NULL,
    AxS_Costo_Actual_Dolar float NULL,
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    AxS_Precio1 float NULL,
    AxS_Precio2 float NULL,
    AxS_Precio3 float NULL,
    AxS_Precio4 float NULL,
    AxS_Precio5 float NULL,
    AxS_Precio6 float NULL,
    AxS_Costo_Actual float NULL,
    AxS_Margen1 float NULL,
    AxS_Margen2 float NULL,
    AxS_Margen3 float NULL,
    AxS_Margen4 float NULL,
    AxS_Margen5 float NULL,
    AxS_Margen6 float NULL,
    AxS_Activo_Venta bit NULL,
    AXS_Ultimo_Costo float NULL,
    AXS_Limite_Desc float NULL,
    AxS_ABC varchar(255) NULL,
    AxS_ABC_Auto bit NULL,
    AxS_Costo_Anterior float NULL,
    AxS_Costo_Bruto float NULL,
    AxS_Costo_Bruto_Dolar float NULL,
    AxS_Costo_Neto float NULL,
    AxS_Costo_Total float NULL,
    AxS_Desc_Precios float NULL,
    AxS_Descuento float NULL,
    AxS_Fec_Actualizacion datetime NULL,
    AxS_Fecha_Act_UC datetime NULL,
    AxS_Impuesto float NULL,
    AxS_Margen float NULL,
    AxS_Porc_Descuento float NULL,
    AxS_Porc_Pronto_Pago float NULL,
    AxS_Precio float NULL,
    AxS_Precio_Fijo int NULL,
    AxS_Pronto_Pago float NULL,
    AxS_Tipo_Cambio float NULL,
    AxS_Ultimo_Costo_Dolar float NULL,
    Documento_id int NULL,
    Documento_tipo varchar(255) NULL,
    Prov_id int NULL,
    Axb_Activo bit NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Articulo_Id)
)
GO

-- 013_WELVAVEXChatBot/src/TSolicitudArticulo.vb:759
CREATE TABLE Descuento_Venta_Articulo_Excluido (
    Emp_Id int NULL,
    Descuento_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL
)
GO
-- 013_WELVAVEXChatBot/src/TSolicitudArticulo.vb:767
CREATE TABLE Descuento_Venta_Cliente (
    Emp_Id int NULL,
    Descuento_id int NULL,
    Cliente_Id int NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL
)
GO
-- 013_WELVAVEXChatBot/src/TSolicitudArticulo.vb:775
CREATE TABLE Descuento_Venta_Tipo_Cliente (
    Emp_Id int NULL,
    Descuento_Id int NULL,
    Tipo_Cliente_Id int NULL,
    Descuento_Activo bit NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL
)
GO
-- 013_WELVAVEXChatBot/src/TSolicitudArticulo.vb:394
CREATE TABLE PV_Lista_Precios_Clientes (
    Emp_Id int NULL,
    ListaP_Id int NULL,
    Cliente_Id int NULL,
    Cliente_Estado varchar(255) NULL DEFAULT 'A',
    Cliente_Fec_Actualizacion datetime NULL
)
GO
-- 013_WELVAVEXChatBot/src/TSolicitudArticulo.vb:409
CREATE TABLE PV_Lista_Precios_Detalle (
    Detalle_Precio int NULL,
    Emp_Id int NULL,
    Articulo_Id varchar(255) NULL,
    ListaP_Id int NULL,
    Detalle_Codigo_EAN varchar(255) NULL,
    Detalle_Desc_Alterna varchar(255) NULL,
    Detalle_Estado varchar(255) NULL DEFAULT 'A',
    Detalle_Precio_Final int NULL,
    Detalle_Fec_Actualizacion datetime NULL
)
GO

-- FuzzyMatchString: how alike two texts are, as the number of characters of @Texto1 that @Texto2 holds
-- in the same order (longest common subsequence, upper case); 013 TSolicitudArticulo keeps the articles
-- whose name scores at least 70% of the searched text and lists the highest score first.
CREATE FUNCTION dbo.FuzzyMatchString(@Texto1 varchar(300), @Texto2 varchar(300)) RETURNS int AS
BEGIN
    DECLARE @A varchar(300) = UPPER(ISNULL(@Texto1, ''))
    DECLARE @B varchar(300) = UPPER(ISNULL(@Texto2, ''))
    DECLARE @N int = LEN(@A)
    DECLARE @M int = LEN(@B)
    DECLARE @Anterior varchar(1000) = REPLICATE('000', @M + 1)
    DECLARE @Actual varchar(1000)
    DECLARE @I int = 1
    DECLARE @J int
    DECLARE @V int
    DECLARE @Arriba int
    DECLARE @Izquierda int
    IF @N = 0 OR @M = 0 RETURN 0
    WHILE @I <= @N
    BEGIN
        SET @Actual = '000'
        SET @J = 1
        WHILE @J <= @M
        BEGIN
            IF SUBSTRING(@A, @I, 1) = SUBSTRING(@B, @J, 1)
                SET @V = CAST(SUBSTRING(@Anterior, (@J - 1) * 3 + 1, 3) AS int) + 1
            ELSE
            BEGIN
                SET @Arriba = CAST(SUBSTRING(@Anterior, @J * 3 + 1, 3) AS int)
                SET @Izquierda = CAST(SUBSTRING(@Actual, (@J - 1) * 3 + 1, 3) AS int)
                SET @V = CASE WHEN @Arriba > @Izquierda THEN @Arriba ELSE @Izquierda END
            END
            SET @Actual = @Actual + RIGHT('000' + CAST(@V AS varchar(3)), 3)
            SET @J = @J + 1
        END
        SET @Anterior = @Actual
        SET @I = @I + 1
    END
    RETURN CAST(RIGHT(@Anterior, 3) AS int)
END
GO
