-- Precio tables (028_WELVAVEXPrecio), read from the columns the code inserts, updates and selects.
-- SQL Server script; one statement per batch.
-- Precio_Articulo_x_Sucursal: the price of an article in a branch. Insert writes neither the
-- *_Estado nor the *_Anterior columns, which ListKey selects and Record_Load converts without a
-- null check, so they carry defaults.
CREATE TABLE Precio_Articulo_x_Sucursal (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    PAxS_Precio1 decimal(18,4) NULL,
    PAxS_Precio1_Actual decimal(18,4) NULL,
    PAxS_Precio2 decimal(18,4) NULL,
    PAxS_Precio3 decimal(18,4) NULL,
    PAxS_Precio4 decimal(18,4) NULL,
    PAxS_Precio5 decimal(18,4) NULL,
    PAxS_Precio6 decimal(18,4) NULL,
    PAxS_Precio2_Actual decimal(18,4) NULL,
    PAxS_Precio3_Actual decimal(18,4) NULL,
    PAxS_Precio4_Actual decimal(18,4) NULL,
    PAxS_Precio5_Actual decimal(18,4) NULL,
    PAxS_Precio6_Actual decimal(18,4) NULL,
    PAxS_Estado varchar(10) NULL,
    PAxS_CostoNeto decimal(18,4) NULL,
    PAxS_CostoBruto decimal(18,4) NULL,
    PAxS_PrecioMaximo decimal(18,4) NULL,
    PAxS_CostoNeto_Actual decimal(18,4) NULL,
    PAxS_CostoBruto_Actual decimal(18,4) NULL,
    PAxS_PrecioMaximo_Actual decimal(18,4) NULL,
    PAxS_Fecha_Calculo datetime NULL,
    PAxS_Politica_Precio1 decimal(18,4) NULL,
    PAxS_Politica_Precio2 decimal(18,4) NULL,
    PAxS_Politica_Precio3 decimal(18,4) NULL,
    PAxS_Politica_Precio4 decimal(18,4) NULL,
    PAxS_Politica_Precio5 decimal(18,4) NULL,
    PAxS_Politica_Precio6 decimal(18,4) NULL,
    PAxS_Politica_Precio1_Actual decimal(18,4) NULL,
    PAxS_Politica_Precio2_Actual decimal(18,4) NULL,
    PAxS_Politica_Precio3_Actual decimal(18,4) NULL,
    PAxS_Politica_Precio4_Actual decimal(18,4) NULL,
    PAxS_Politica_Precio5_Actual decimal(18,4) NULL,
    PAxS_Politica_Precio6_Actual decimal(18,4) NULL,
    PAxS_MensajeError varchar(500) NULL,
    PAxS_Precio1_Anterior decimal(18,4) NOT NULL DEFAULT 0,
    PAxS_Precio1_Estado varchar(10) NOT NULL DEFAULT '',
    PAxS_Precio2_Anterior decimal(18,4) NOT NULL DEFAULT 0,
    PAxS_Precio2_Estado varchar(10) NOT NULL DEFAULT '',
    PAxS_Precio3_Anterior decimal(18,4) NOT NULL DEFAULT 0,
    PAxS_Precio3_Estado varchar(10) NOT NULL DEFAULT '',
    PAxS_Precio4_Anterior decimal(18,4) NOT NULL DEFAULT 0,
    PAxS_Precio4_Estado varchar(10) NOT NULL DEFAULT '',
    PAxS_Precio5_Anterior decimal(18,4) NOT NULL DEFAULT 0,
    PAxS_Precio5_Estado varchar(10) NOT NULL DEFAULT '',
    PAxS_Precio6_Anterior decimal(18,4) NOT NULL DEFAULT 0,
    PAxS_Precio6_Estado varchar(10) NOT NULL DEFAULT '',
    PRIMARY KEY (Emp_Id, Suc_Id, Articulo_Id)
)
GO
-- Precio_Politica: the pricing policies of a company; Politica_Id and Politica_Orden are
-- MAX + 1 within the company (TPrecioPolitica.GetNext_Identity / GetNext_Orden).
CREATE TABLE Precio_Politica (
    Emp_Id int NOT NULL,
    Politica_Id int NOT NULL,
    Politica_Nombre varchar(255) NULL,
    Categoria_Id int NULL,
    SubCategoria_Id int NULL,
    Politica_Fecha_Inicio datetime NULL,
    Politica_Fecha_Final datetime NULL,
    Precio_Tipo_Formula_Id int NULL,
    Politica_Porcentaje_Monto_Aplicar decimal(18,4) NULL,
    Tipo_Redondeo_Id int NULL,
    Politica_Orden int NULL,
    Politica_Precio_Origen varchar(255) NULL,
    Politica_Precio_Destino varchar(255) NULL,
    Politica_sucursales varchar(max) NULL,
    Politica_Ult_Calculo datetime NULL,
    Politica_Fec_Actualizacion datetime NULL,
    Politica_Usuario int NULL,
    PRIMARY KEY (Emp_Id, Politica_Id)
)
GO
-- The rows that carry a policy's Politica_Id; TPrecioPolitica.Remove deletes them before the policy.
CREATE TABLE Precio_Politica_X_Articulo (
    Emp_Id int NOT NULL,
    Politica_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Politica_Articulo_Monto_Aplicar float NULL,
    Politica_Articulo_Fecha_Modificacion datetime NULL,
    PRIMARY KEY (Emp_Id, Politica_Id, Articulo_Id)
)
GO
CREATE TABLE Precio_Politica_X_Articulo_Excepcion (
    Emp_Id int NOT NULL,
    Politica_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    PRIMARY KEY (Emp_Id, Politica_Id, Articulo_Id)
)
GO
CREATE TABLE Precio_Politica_X_Casa (
    Emp_Id int NOT NULL,
    Politica_Id int NOT NULL,
    Casa_Id int NOT NULL,
    Politica_Casa_Fecha_Modificacion datetime NULL,
    PRIMARY KEY (Emp_Id, Politica_Id, Casa_Id)
)
GO
CREATE TABLE Precio_Politica_X_Sucursal (
    Emp_Id int NOT NULL,
    Politica_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Politica_Sucursal_Fecha_Modificacion datetime NULL,
    PRIMARY KEY (Emp_Id, Politica_Id, Suc_Id)
)
GO
CREATE TABLE Precio_Politica_X_Tipo_Articulo (
    Emp_Id int NOT NULL,
    Politica_Id int NOT NULL,
    Tipo_Articulo_Id int NOT NULL,
    Politica_Tipo_Articulo_Fecha_Modificacion datetime NULL,
    PRIMARY KEY (Emp_Id, Politica_Id, Tipo_Articulo_Id)
)
GO
CREATE TABLE Precio_Politica_X_Zona (
    Emp_Id int NOT NULL,
    Politica_Id int NOT NULL,
    Zona_Id int NOT NULL,
    Politica_Zona_Fecha_Modificacion datetime NULL,
    PRIMARY KEY (Emp_Id, Politica_Id, Zona_Id)
)
GO
-- Only TPrecioPolitica.Remove names this table (by Emp_Id and Politica_Id).
CREATE TABLE Precio_Politica_x_Costo (
    Costo_Inicial float NULL,
    Costo_Final float NULL,
    Politica_Costo_Monto_Aplicar float NULL,
    Emp_Id int NOT NULL,
    Politica_Id int NOT NULL
)
GO

-- Tables the code of this part (and its 015 facade methods) reads or writes.
-- TPrecioArticuloExcedenCosto.vb:100
CREATE TABLE Precio_Articulo_Exceden_Costo (
    Emp_Id int NULL,
    Articulo_Importacion_id bigint NULL,
    Articulo_Id varchar(255) NULL,
    Prov_Id bigint NULL,
    Art_Exc_Costo_Neto decimal(18,4) NULL,
    Art_Exc_Costo_Neto_Actual decimal(18,4) NULL,
    Art_Exc_Costo_Bruto decimal(18,4) NULL,
    Art_Exc_Costo_Bruto_Actual decimal(18,4) NULL,
    Art_Exc_Precio_Maximo decimal(18,4) NULL,
    Art_Exc_Precio_Maximo_Actual decimal(18,4) NULL,
    Art_Exc_Estado varchar(255) NULL,
    Art_Exc_Fecha_Actualizacion datetime NULL
)
GO

-- TPrecioArticuloXProveedor.vb:19
CREATE TABLE Precio_Articulo_X_Proveedor (
    PAxP_Orden int NULL,
    Articulo_Proveedor_Fecha_Modificacion datetime NULL,
    Emp_Id smallint NULL,
    Articulo_Id varchar(255) NULL,
    Prov_Id bigint NULL
)
GO

-- TPrecioParametro.vb:118
CREATE TABLE Precio_Parametro (
    Emp_Id smallint NULL,
    Parametro_Porcentaje_Minimo_Costo decimal(18,4) NULL,
    Parametro_Porcentaje_Maximo_Costo decimal(18,4) NULL,
    Parametro_Porcentaje_Revision_Precio decimal(18,4) NULL,
    Parametro_Fecha_Actualizacion datetime NULL,
    Politica_Id bigint NULL
)
GO

-- TPrecioParametroCosto.vb:123
CREATE TABLE Precio_Parametro_Costo (
    Emp_Id int NULL,
    DefDesc_Id bigint NULL,
    Parametro_Fec_Actualizacion datetime NULL
)
GO

-- TPrecioParametroProveedor.vb:107
CREATE TABLE Precio_Parametro_Proveedor (
    Emp_Id int NULL,
    Prov_Id bigint NULL,
    Parametro_Fec_Actualizacion datetime NULL
)
GO

-- TPrecioTipoArticuloXProveedorOrden.vb:100
CREATE TABLE Precio_Tipo_Articulo_X_Proveedor_Orden (
    Articulo_Proveedor_Orden int NULL,
    Emp_Id int NULL,
    Tipo_Articulo_Id int NULL,
    Prov_Id int NULL,
    Articulo_Proveedor_Fecha_Modificacion datetime NULL
)
GO

-- TPrecioTipoFormula.vb:131
CREATE TABLE Precio_Tipo_Formula (
    Emp_Id int NULL,
    Precio_Tipo_Formula_Id int NULL,
    Precio_Tipo_Formula_Nombre varchar(255) NULL,
    Precio_Tipo_Formula_PrecioOrigen bit NULL,
    Precio_Tipo_Formula_PrecioDestino bit NULL,
    Precio_Tipo_Formula_Fec_Actualizacion datetime NULL
)
GO

-- TTipoRedondeo.vb:110
CREATE TABLE Tipo_Redondeo (
    Emp_Id int NULL,
    Tipo_Redondeo_id int NULL,
    Tipo_Redondeo_Nombre varchar(255) NULL,
    Tipo_Redondeo_Escala_Inicial decimal(18,4) NULL,
    Tipo_Redondeo_Escala_Final decimal(18,4) NULL,
    Tipo_Redondeo_Tipo varchar(255) NULL,
    Tipo_Redondeo_Fec_Actualizacion datetime NULL
)
GO

-- Price-policy order (TPrecioPolitica): Listar lists the company's policies in their order (Politica_Orden), those of
-- the zone and branch given (0 = any); Anterior/Siguiente swap a policy with the one before/after it in that list;
-- Primero/Ultimo/Posicion move it to the first, last or given place of the company's order; Reordena numbers the order
-- again from 1 without gaps.
CREATE PROCEDURE dbo.Precio_Politica_Listar @Emp_Id int, @Zona_Id int, @Suc_Id int
AS
BEGIN
    SET NOCOUNT ON;
    SELECT P.Emp_Id, P.Politica_Id, P.Politica_Nombre, P.Politica_Orden, P.Categoria_Id, P.SubCategoria_Id,
           P.Politica_Fecha_Inicio, P.Politica_Fecha_Final, P.Precio_Tipo_Formula_Id, P.Politica_Porcentaje_Monto_Aplicar,
           P.Tipo_Redondeo_Id, P.Politica_Precio_Origen, P.Politica_Precio_Destino, P.Politica_sucursales, P.Politica_Ult_Calculo
      FROM Precio_Politica P
     WHERE P.Emp_Id = @Emp_Id
       AND (@Zona_Id = 0 OR EXISTS (SELECT 1 FROM Precio_Politica_X_Zona Z WHERE Z.Emp_Id = P.Emp_Id AND Z.Politica_Id = P.Politica_Id AND Z.Zona_Id = @Zona_Id))
       AND (@Suc_Id = 0 OR EXISTS (SELECT 1 FROM Precio_Politica_X_Sucursal S WHERE S.Emp_Id = P.Emp_Id AND S.Politica_Id = P.Politica_Id AND S.Suc_Id = @Suc_Id))
     ORDER BY P.Politica_Orden
END
GO
CREATE PROCEDURE dbo.Precio_Politica_Anterior @Emp_Id int, @Zona_Id int, @Suc_Id int, @Politica_Id int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Orden int, @Otra int, @Otra_Orden int
    SELECT @Orden = Politica_Orden FROM Precio_Politica WHERE Emp_Id = @Emp_Id AND Politica_Id = @Politica_Id
    SELECT @Otra_Orden = MAX(P.Politica_Orden) FROM Precio_Politica P
     WHERE P.Emp_Id = @Emp_Id AND P.Politica_Orden < @Orden
       AND (@Zona_Id = 0 OR EXISTS (SELECT 1 FROM Precio_Politica_X_Zona Z WHERE Z.Emp_Id = P.Emp_Id AND Z.Politica_Id = P.Politica_Id AND Z.Zona_Id = @Zona_Id))
       AND (@Suc_Id = 0 OR EXISTS (SELECT 1 FROM Precio_Politica_X_Sucursal S WHERE S.Emp_Id = P.Emp_Id AND S.Politica_Id = P.Politica_Id AND S.Suc_Id = @Suc_Id))
    IF @Otra_Orden IS NOT NULL
    BEGIN
        SELECT @Otra = Politica_Id FROM Precio_Politica WHERE Emp_Id = @Emp_Id AND Politica_Orden = @Otra_Orden
        UPDATE Precio_Politica SET Politica_Orden = @Orden WHERE Emp_Id = @Emp_Id AND Politica_Id = @Otra
        UPDATE Precio_Politica SET Politica_Orden = @Otra_Orden WHERE Emp_Id = @Emp_Id AND Politica_Id = @Politica_Id
    END
END
GO
CREATE PROCEDURE dbo.Precio_Politica_Siguiente @Emp_Id int, @Zona_Id int, @Suc_Id int, @Politica_Id int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Orden int, @Otra int, @Otra_Orden int
    SELECT @Orden = Politica_Orden FROM Precio_Politica WHERE Emp_Id = @Emp_Id AND Politica_Id = @Politica_Id
    SELECT @Otra_Orden = MIN(P.Politica_Orden) FROM Precio_Politica P
     WHERE P.Emp_Id = @Emp_Id AND P.Politica_Orden > @Orden
       AND (@Zona_Id = 0 OR EXISTS (SELECT 1 FROM Precio_Politica_X_Zona Z WHERE Z.Emp_Id = P.Emp_Id AND Z.Politica_Id = P.Politica_Id AND Z.Zona_Id = @Zona_Id))
       AND (@Suc_Id = 0 OR EXISTS (SELECT 1 FROM Precio_Politica_X_Sucursal S WHERE S.Emp_Id = P.Emp_Id AND S.Politica_Id = P.Politica_Id AND S.Suc_Id = @Suc_Id))
    IF @Otra_Orden IS NOT NULL
    BEGIN
        SELECT @Otra = Politica_Id FROM Precio_Politica WHERE Emp_Id = @Emp_Id AND Politica_Orden = @Otra_Orden
        UPDATE Precio_Politica SET Politica_Orden = @Orden WHERE Emp_Id = @Emp_Id AND Politica_Id = @Otra
        UPDATE Precio_Politica SET Politica_Orden = @Otra_Orden WHERE Emp_Id = @Emp_Id AND Politica_Id = @Politica_Id
    END
END
GO
CREATE PROCEDURE dbo.Precio_Politica_Posicion @Emp_Id int, @Politica_Id int, @Posicion int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Orden int
    SELECT @Orden = Politica_Orden FROM Precio_Politica WHERE Emp_Id = @Emp_Id AND Politica_Id = @Politica_Id
    IF @Posicion < @Orden
        UPDATE Precio_Politica SET Politica_Orden = Politica_Orden + 1
         WHERE Emp_Id = @Emp_Id AND Politica_Orden >= @Posicion AND Politica_Orden < @Orden
    IF @Posicion > @Orden
        UPDATE Precio_Politica SET Politica_Orden = Politica_Orden - 1
         WHERE Emp_Id = @Emp_Id AND Politica_Orden > @Orden AND Politica_Orden <= @Posicion
    UPDATE Precio_Politica SET Politica_Orden = @Posicion WHERE Emp_Id = @Emp_Id AND Politica_Id = @Politica_Id
END
GO
CREATE PROCEDURE dbo.Precio_Politica_Primero @Emp_Id int, @Politica_Id int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Primera int
    SELECT @Primera = MIN(Politica_Orden) FROM Precio_Politica WHERE Emp_Id = @Emp_Id
    EXEC dbo.Precio_Politica_Posicion @Emp_Id, @Politica_Id, @Primera
END
GO
CREATE PROCEDURE dbo.Precio_Politica_Ultimo @Emp_Id int, @Politica_Id int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Ultima int
    SELECT @Ultima = MAX(Politica_Orden) FROM Precio_Politica WHERE Emp_Id = @Emp_Id
    EXEC dbo.Precio_Politica_Posicion @Emp_Id, @Politica_Id, @Ultima
END
GO
CREATE PROCEDURE dbo.Precio_Reordena_Politica @Emp_Id int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Numero int, @Orden int, @Politica int
    SET @Numero = 0
    -- Every order is first made negative (unnumbered, keeping its rank), then numbered 1, 2, ... lowest first.
    UPDATE Precio_Politica SET Politica_Orden = -1 - ISNULL(Politica_Orden, 0) WHERE Emp_Id = @Emp_Id
    WHILE EXISTS (SELECT 1 FROM Precio_Politica WHERE Emp_Id = @Emp_Id AND Politica_Orden < 0)
    BEGIN
        SELECT @Orden = MAX(Politica_Orden) FROM Precio_Politica WHERE Emp_Id = @Emp_Id AND Politica_Orden < 0
        SELECT @Politica = MIN(Politica_Id) FROM Precio_Politica WHERE Emp_Id = @Emp_Id AND Politica_Orden = @Orden
        SET @Numero = @Numero + 1
        UPDATE Precio_Politica SET Politica_Orden = @Numero WHERE Emp_Id = @Emp_Id AND Politica_Id = @Politica
    END
END
GO
-- Calculated prices per branch (TPrecioArticuloXSucursal): PAxS_PrecioN is the price a policy calculated,
-- PAxS_PrecioN_Actual the price in force, PAxS_PrecioN_Estado its review state and PAxS_Estado the article's.
CREATE PROCEDURE dbo.Precio_Articulo_X_Sucursal_Consultar @Emp_Id int, @Suc_Id int, @Tipo_Articulo_Id int, @Articulo_Id varchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT P.*, A.Articulo_Nombre, A.Articulo_Codigo_Principal, A.Tipo_Articulo_id
      FROM Precio_Articulo_x_Sucursal P INNER JOIN Articulo_Info A ON A.Emp_Id = P.Emp_Id AND A.Articulo_Id = P.Articulo_Id
     WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id
       AND (@Tipo_Articulo_Id = 0 OR A.Tipo_Articulo_id = @Tipo_Articulo_Id)
       AND (@Articulo_Id IS NULL OR @Articulo_Id = '' OR P.Articulo_Id = @Articulo_Id)
     ORDER BY A.Articulo_Nombre
END
GO
-- The branch's calculated prices of one price level (@Precio 1-6) from a policy (0 = any) in a state ('' = any).
CREATE PROCEDURE dbo.Precio_Articulo_X_Sucursal_Listar @Emp_Id int, @Suc_Id int, @Politica_Id int, @Tipo_Articulo_Id int,
    @Precio int, @Estado varchar(10)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT P.Emp_Id, P.Suc_Id, P.Articulo_Id, A.Articulo_Nombre, A.Articulo_Codigo_Principal, @Precio Precio,
           CASE @Precio WHEN 2 THEN P.PAxS_Precio2 WHEN 3 THEN P.PAxS_Precio3 WHEN 4 THEN P.PAxS_Precio4
                WHEN 5 THEN P.PAxS_Precio5 WHEN 6 THEN P.PAxS_Precio6 ELSE P.PAxS_Precio1 END Precio_Calculado,
           CASE @Precio WHEN 2 THEN P.PAxS_Precio2_Actual WHEN 3 THEN P.PAxS_Precio3_Actual WHEN 4 THEN P.PAxS_Precio4_Actual
                WHEN 5 THEN P.PAxS_Precio5_Actual WHEN 6 THEN P.PAxS_Precio6_Actual ELSE P.PAxS_Precio1_Actual END Precio_Actual,
           CASE @Precio WHEN 2 THEN P.PAxS_Politica_Precio2 WHEN 3 THEN P.PAxS_Politica_Precio3 WHEN 4 THEN P.PAxS_Politica_Precio4
                WHEN 5 THEN P.PAxS_Politica_Precio5 WHEN 6 THEN P.PAxS_Politica_Precio6 ELSE P.PAxS_Politica_Precio1 END Politica_Id,
           CASE @Precio WHEN 2 THEN P.PAxS_Precio2_Estado WHEN 3 THEN P.PAxS_Precio3_Estado WHEN 4 THEN P.PAxS_Precio4_Estado
                WHEN 5 THEN P.PAxS_Precio5_Estado WHEN 6 THEN P.PAxS_Precio6_Estado ELSE P.PAxS_Precio1_Estado END Precio_Estado,
           P.PAxS_Estado, P.PAxS_CostoNeto, P.PAxS_CostoNeto_Actual, P.PAxS_Fecha_Calculo, P.PAxS_MensajeError
      FROM Precio_Articulo_x_Sucursal P INNER JOIN Articulo_Info A ON A.Emp_Id = P.Emp_Id AND A.Articulo_Id = P.Articulo_Id
     WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id
       AND (@Tipo_Articulo_Id = 0 OR A.Tipo_Articulo_id = @Tipo_Articulo_Id)
       AND (@Politica_Id = 0 OR @Politica_Id = CASE @Precio WHEN 2 THEN P.PAxS_Politica_Precio2 WHEN 3 THEN P.PAxS_Politica_Precio3
                WHEN 4 THEN P.PAxS_Politica_Precio4 WHEN 5 THEN P.PAxS_Politica_Precio5 WHEN 6 THEN P.PAxS_Politica_Precio6
                ELSE P.PAxS_Politica_Precio1 END)
       AND (@Estado IS NULL OR @Estado = '' OR P.PAxS_Estado = @Estado)
     ORDER BY A.Articulo_Nombre
END
GO
-- Sets the review state of one calculated price (@Precio 1-6) of an article in a branch.
CREATE PROCEDURE dbo.Precio_Articulo_X_Sucursal_Estado @Emp_Id int, @Suc_Id int, @Articulo_Id varchar(50), @Precio int, @Estado varchar(10)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Precio_Articulo_x_Sucursal
       SET PAxS_Precio1_Estado = CASE WHEN @Precio = 1 THEN @Estado ELSE PAxS_Precio1_Estado END,
           PAxS_Precio2_Estado = CASE WHEN @Precio = 2 THEN @Estado ELSE PAxS_Precio2_Estado END,
           PAxS_Precio3_Estado = CASE WHEN @Precio = 3 THEN @Estado ELSE PAxS_Precio3_Estado END,
           PAxS_Precio4_Estado = CASE WHEN @Precio = 4 THEN @Estado ELSE PAxS_Precio4_Estado END,
           PAxS_Precio5_Estado = CASE WHEN @Precio = 5 THEN @Estado ELSE PAxS_Precio5_Estado END,
           PAxS_Precio6_Estado = CASE WHEN @Precio = 6 THEN @Estado ELSE PAxS_Precio6_Estado END
     WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Articulo_Id = @Articulo_Id
END
GO
-- Authorizing puts the calculated prices and costs in force (the prices in force before are kept as _Anterior) and
-- marks the article 'A'; rejecting keeps the prices in force, sets the calculated ones back to them and marks it 'R'.
CREATE PROCEDURE dbo.Precio_Calculo_Autorizar @Emp_Id int, @Suc_Id int, @Articulo_Id varchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Precio_Articulo_x_Sucursal
       SET PAxS_Precio1_Anterior = ISNULL(PAxS_Precio1_Actual, 0), PAxS_Precio2_Anterior = ISNULL(PAxS_Precio2_Actual, 0),
           PAxS_Precio3_Anterior = ISNULL(PAxS_Precio3_Actual, 0), PAxS_Precio4_Anterior = ISNULL(PAxS_Precio4_Actual, 0),
           PAxS_Precio5_Anterior = ISNULL(PAxS_Precio5_Actual, 0), PAxS_Precio6_Anterior = ISNULL(PAxS_Precio6_Actual, 0),
           PAxS_Precio1_Actual = PAxS_Precio1, PAxS_Precio2_Actual = PAxS_Precio2, PAxS_Precio3_Actual = PAxS_Precio3,
           PAxS_Precio4_Actual = PAxS_Precio4, PAxS_Precio5_Actual = PAxS_Precio5, PAxS_Precio6_Actual = PAxS_Precio6,
           PAxS_CostoNeto_Actual = PAxS_CostoNeto, PAxS_CostoBruto_Actual = PAxS_CostoBruto, PAxS_PrecioMaximo_Actual = PAxS_PrecioMaximo,
           PAxS_Politica_Precio1_Actual = PAxS_Politica_Precio1, PAxS_Politica_Precio2_Actual = PAxS_Politica_Precio2,
           PAxS_Politica_Precio3_Actual = PAxS_Politica_Precio3, PAxS_Politica_Precio4_Actual = PAxS_Politica_Precio4,
           PAxS_Politica_Precio5_Actual = PAxS_Politica_Precio5, PAxS_Politica_Precio6_Actual = PAxS_Politica_Precio6,
           PAxS_Estado = 'A'
     WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Articulo_Id = @Articulo_Id
END
GO
CREATE PROCEDURE dbo.Precio_Calculo_Rechazar @Emp_Id int, @Suc_Id int, @Articulo_Id varchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Precio_Articulo_x_Sucursal
       SET PAxS_Precio1 = PAxS_Precio1_Actual, PAxS_Precio2 = PAxS_Precio2_Actual, PAxS_Precio3 = PAxS_Precio3_Actual,
           PAxS_Precio4 = PAxS_Precio4_Actual, PAxS_Precio5 = PAxS_Precio5_Actual, PAxS_Precio6 = PAxS_Precio6_Actual,
           PAxS_Estado = 'R'
     WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Articulo_Id = @Articulo_Id
END
GO

-- Tables the code of this part (and its 015 facade methods) reads or writes.
-- Tablas_Precio.Designer.vb:101
CREATE TABLE Precio_Articulo_Importacion_costo (
    Emp_Id int NULL,
    Articulo_Importacion_id bigint NULL,
    Parametro_Fecha_Actualizacion datetime NULL,
    Politica_Id bigint NULL
)
GO
-- Rounding rule (TTipoRedondeo.Redondear): the value is taken to a multiple of the rule's Escala_Final, up ('A'), down ('B')
-- or to the nearest; values below Escala_Inicial, or with no rule, stay as they are.
CREATE PROCEDURE dbo.spPrecioRedondeoSelect @Emp_Id int, @Tipo_Redondeo_Id int, @Valor decimal(18,4)
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Paso decimal(18,4), @Escala_Inicial decimal(18,4), @Tipo_Redondeo varchar(10)
    SET @Paso = 0
    SET @Escala_Inicial = 0
    SELECT @Paso = ISNULL(Tipo_Redondeo_Escala_Final, 0), @Escala_Inicial = ISNULL(Tipo_Redondeo_Escala_Inicial, 0),
           @Tipo_Redondeo = Tipo_Redondeo_Tipo
      FROM Tipo_Redondeo WHERE Emp_Id = @Emp_Id AND Tipo_Redondeo_id = @Tipo_Redondeo_Id
    SELECT CASE WHEN @Paso <= 0 OR @Valor < @Escala_Inicial THEN @Valor WHEN @Tipo_Redondeo = 'A' THEN CEILING(@Valor / @Paso) * @Paso
                WHEN @Tipo_Redondeo = 'B' THEN FLOOR(@Valor / @Paso) * @Paso ELSE ROUND(@Valor / @Paso, 0) * @Paso END AS Resultado
END
GO
-- Price calculation of a policy (TPrecioPolitica.Calculo): in the branch given (0 = the policy's branches), each article of
-- the policy (all when it names none, less its exceptions) gets as calculated price of the destination level the price in
-- force of the origin level plus the policy's percentage (the article's own, where it has one), rounded by the policy's
-- rule; the price waits for review (PAxS_Estado 'P') under the policy's number.
CREATE PROCEDURE dbo.Precio_Politica_Calculo_Job @Emp_Id int, @Suc_Id int, @Politica_Id int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Origen int, @Destino int, @Porcentaje float, @Redondeo_Id int
    DECLARE @Paso decimal(18,4), @Escala_Inicial decimal(18,4), @Tipo_Redondeo varchar(10)
    SELECT @Origen = CAST(Politica_Precio_Origen AS int), @Destino = CAST(Politica_Precio_Destino AS int),
           @Porcentaje = ISNULL(Politica_Porcentaje_Monto_Aplicar, 0), @Redondeo_Id = Tipo_Redondeo_Id
      FROM Precio_Politica WHERE Emp_Id = @Emp_Id AND Politica_Id = @Politica_Id
    SET @Paso = 0
    SET @Escala_Inicial = 0
    SELECT @Paso = ISNULL(Tipo_Redondeo_Escala_Final, 0), @Escala_Inicial = ISNULL(Tipo_Redondeo_Escala_Inicial, 0),
           @Tipo_Redondeo = Tipo_Redondeo_Tipo
      FROM Tipo_Redondeo WHERE Emp_Id = @Emp_Id AND Tipo_Redondeo_id = @Redondeo_Id
    UPDATE Precio_Articulo_x_Sucursal
       SET PAxS_Precio1 = CASE WHEN @Destino = 1 THEN ISNULL(CASE @Origen WHEN 2 THEN PAxS_Precio2_Actual WHEN 3 THEN PAxS_Precio3_Actual WHEN 4 THEN PAxS_Precio4_Actual WHEN 5 THEN PAxS_Precio5_Actual WHEN 6 THEN PAxS_Precio6_Actual ELSE PAxS_Precio1_Actual END, 0) * (1 + ISNULL((SELECT X.Politica_Articulo_Monto_Aplicar FROM Precio_Politica_X_Articulo X WHERE X.Emp_Id = @Emp_Id AND X.Politica_Id = @Politica_Id AND X.Articulo_Id = Precio_Articulo_x_Sucursal.Articulo_Id), @Porcentaje) / 100) ELSE PAxS_Precio1 END,
           PAxS_Politica_Precio1 = CASE WHEN @Destino = 1 THEN @Politica_Id ELSE PAxS_Politica_Precio1 END,
           PAxS_Precio2 = CASE WHEN @Destino = 2 THEN ISNULL(CASE @Origen WHEN 2 THEN PAxS_Precio2_Actual WHEN 3 THEN PAxS_Precio3_Actual WHEN 4 THEN PAxS_Precio4_Actual WHEN 5 THEN PAxS_Precio5_Actual WHEN 6 THEN PAxS_Precio6_Actual ELSE PAxS_Precio1_Actual END, 0) * (1 + ISNULL((SELECT X.Politica_Articulo_Monto_Aplicar FROM Precio_Politica_X_Articulo X WHERE X.Emp_Id = @Emp_Id AND X.Politica_Id = @Politica_Id AND X.Articulo_Id = Precio_Articulo_x_Sucursal.Articulo_Id), @Porcentaje) / 100) ELSE PAxS_Precio2 END,
           PAxS_Politica_Precio2 = CASE WHEN @Destino = 2 THEN @Politica_Id ELSE PAxS_Politica_Precio2 END,
           PAxS_Precio3 = CASE WHEN @Destino = 3 THEN ISNULL(CASE @Origen WHEN 2 THEN PAxS_Precio2_Actual WHEN 3 THEN PAxS_Precio3_Actual WHEN 4 THEN PAxS_Precio4_Actual WHEN 5 THEN PAxS_Precio5_Actual WHEN 6 THEN PAxS_Precio6_Actual ELSE PAxS_Precio1_Actual END, 0) * (1 + ISNULL((SELECT X.Politica_Articulo_Monto_Aplicar FROM Precio_Politica_X_Articulo X WHERE X.Emp_Id = @Emp_Id AND X.Politica_Id = @Politica_Id AND X.Articulo_Id = Precio_Articulo_x_Sucursal.Articulo_Id), @Porcentaje) / 100) ELSE PAxS_Precio3 END,
           PAxS_Politica_Precio3 = CASE WHEN @Destino = 3 THEN @Politica_Id ELSE PAxS_Politica_Precio3 END,
           PAxS_Precio4 = CASE WHEN @Destino = 4 THEN ISNULL(CASE @Origen WHEN 2 THEN PAxS_Precio2_Actual WHEN 3 THEN PAxS_Precio3_Actual WHEN 4 THEN PAxS_Precio4_Actual WHEN 5 THEN PAxS_Precio5_Actual WHEN 6 THEN PAxS_Precio6_Actual ELSE PAxS_Precio1_Actual END, 0) * (1 + ISNULL((SELECT X.Politica_Articulo_Monto_Aplicar FROM Precio_Politica_X_Articulo X WHERE X.Emp_Id = @Emp_Id AND X.Politica_Id = @Politica_Id AND X.Articulo_Id = Precio_Articulo_x_Sucursal.Articulo_Id), @Porcentaje) / 100) ELSE PAxS_Precio4 END,
           PAxS_Politica_Precio4 = CASE WHEN @Destino = 4 THEN @Politica_Id ELSE PAxS_Politica_Precio4 END,
           PAxS_Precio5 = CASE WHEN @Destino = 5 THEN ISNULL(CASE @Origen WHEN 2 THEN PAxS_Precio2_Actual WHEN 3 THEN PAxS_Precio3_Actual WHEN 4 THEN PAxS_Precio4_Actual WHEN 5 THEN PAxS_Precio5_Actual WHEN 6 THEN PAxS_Precio6_Actual ELSE PAxS_Precio1_Actual END, 0) * (1 + ISNULL((SELECT X.Politica_Articulo_Monto_Aplicar FROM Precio_Politica_X_Articulo X WHERE X.Emp_Id = @Emp_Id AND X.Politica_Id = @Politica_Id AND X.Articulo_Id = Precio_Articulo_x_Sucursal.Articulo_Id), @Porcentaje) / 100) ELSE PAxS_Precio5 END,
           PAxS_Politica_Precio5 = CASE WHEN @Destino = 5 THEN @Politica_Id ELSE PAxS_Politica_Precio5 END,
           PAxS_Precio6 = CASE WHEN @Destino = 6 THEN ISNULL(CASE @Origen WHEN 2 THEN PAxS_Precio2_Actual WHEN 3 THEN PAxS_Precio3_Actual WHEN 4 THEN PAxS_Precio4_Actual WHEN 5 THEN PAxS_Precio5_Actual WHEN 6 THEN PAxS_Precio6_Actual ELSE PAxS_Precio1_Actual END, 0) * (1 + ISNULL((SELECT X.Politica_Articulo_Monto_Aplicar FROM Precio_Politica_X_Articulo X WHERE X.Emp_Id = @Emp_Id AND X.Politica_Id = @Politica_Id AND X.Articulo_Id = Precio_Articulo_x_Sucursal.Articulo_Id), @Porcentaje) / 100) ELSE PAxS_Precio6 END,
           PAxS_Politica_Precio6 = CASE WHEN @Destino = 6 THEN @Politica_Id ELSE PAxS_Politica_Precio6 END,
           PAxS_Estado = 'P', PAxS_Fecha_Calculo = GETDATE(), PAxS_MensajeError = ''
     WHERE Emp_Id = @Emp_Id
       AND ((@Suc_Id <> 0 AND Suc_Id = @Suc_Id)
            OR (@Suc_Id = 0 AND Suc_Id IN (SELECT S.Suc_Id FROM Precio_Politica_X_Sucursal S WHERE S.Emp_Id = @Emp_Id AND S.Politica_Id = @Politica_Id)))
       AND (NOT EXISTS (SELECT 1 FROM Precio_Politica_X_Articulo X WHERE X.Emp_Id = @Emp_Id AND X.Politica_Id = @Politica_Id)
            OR Articulo_Id IN (SELECT X.Articulo_Id FROM Precio_Politica_X_Articulo X WHERE X.Emp_Id = @Emp_Id AND X.Politica_Id = @Politica_Id))
       AND Articulo_Id NOT IN (SELECT E.Articulo_Id FROM Precio_Politica_X_Articulo_Excepcion E WHERE E.Emp_Id = @Emp_Id AND E.Politica_Id = @Politica_Id)
    UPDATE Precio_Articulo_x_Sucursal
       SET PAxS_Precio1 = CASE WHEN @Destino = 1 THEN CASE WHEN @Paso <= 0 OR PAxS_Precio1 < @Escala_Inicial THEN PAxS_Precio1 WHEN @Tipo_Redondeo = 'A' THEN CEILING(PAxS_Precio1 / @Paso) * @Paso
                WHEN @Tipo_Redondeo = 'B' THEN FLOOR(PAxS_Precio1 / @Paso) * @Paso ELSE ROUND(PAxS_Precio1 / @Paso, 0) * @Paso END ELSE PAxS_Precio1 END,
           PAxS_Precio2 = CASE WHEN @Destino = 2 THEN CASE WHEN @Paso <= 0 OR PAxS_Precio2 < @Escala_Inicial THEN PAxS_Precio2 WHEN @Tipo_Redondeo = 'A' THEN CEILING(PAxS_Precio2 / @Paso) * @Paso
                WHEN @Tipo_Redondeo = 'B' THEN FLOOR(PAxS_Precio2 / @Paso) * @Paso ELSE ROUND(PAxS_Precio2 / @Paso, 0) * @Paso END ELSE PAxS_Precio2 END,
           PAxS_Precio3 = CASE WHEN @Destino = 3 THEN CASE WHEN @Paso <= 0 OR PAxS_Precio3 < @Escala_Inicial THEN PAxS_Precio3 WHEN @Tipo_Redondeo = 'A' THEN CEILING(PAxS_Precio3 / @Paso) * @Paso
                WHEN @Tipo_Redondeo = 'B' THEN FLOOR(PAxS_Precio3 / @Paso) * @Paso ELSE ROUND(PAxS_Precio3 / @Paso, 0) * @Paso END ELSE PAxS_Precio3 END,
           PAxS_Precio4 = CASE WHEN @Destino = 4 THEN CASE WHEN @Paso <= 0 OR PAxS_Precio4 < @Escala_Inicial THEN PAxS_Precio4 WHEN @Tipo_Redondeo = 'A' THEN CEILING(PAxS_Precio4 / @Paso) * @Paso
                WHEN @Tipo_Redondeo = 'B' THEN FLOOR(PAxS_Precio4 / @Paso) * @Paso ELSE ROUND(PAxS_Precio4 / @Paso, 0) * @Paso END ELSE PAxS_Precio4 END,
           PAxS_Precio5 = CASE WHEN @Destino = 5 THEN CASE WHEN @Paso <= 0 OR PAxS_Precio5 < @Escala_Inicial THEN PAxS_Precio5 WHEN @Tipo_Redondeo = 'A' THEN CEILING(PAxS_Precio5 / @Paso) * @Paso
                WHEN @Tipo_Redondeo = 'B' THEN FLOOR(PAxS_Precio5 / @Paso) * @Paso ELSE ROUND(PAxS_Precio5 / @Paso, 0) * @Paso END ELSE PAxS_Precio5 END,
           PAxS_Precio6 = CASE WHEN @Destino = 6 THEN CASE WHEN @Paso <= 0 OR PAxS_Precio6 < @Escala_Inicial THEN PAxS_Precio6 WHEN @Tipo_Redondeo = 'A' THEN CEILING(PAxS_Precio6 / @Paso) * @Paso
                WHEN @Tipo_Redondeo = 'B' THEN FLOOR(PAxS_Precio6 / @Paso) * @Paso ELSE ROUND(PAxS_Precio6 / @Paso, 0) * @Paso END ELSE PAxS_Precio6 END
     WHERE Emp_Id = @Emp_Id
       AND ((@Suc_Id <> 0 AND Suc_Id = @Suc_Id)
            OR (@Suc_Id = 0 AND Suc_Id IN (SELECT S.Suc_Id FROM Precio_Politica_X_Sucursal S WHERE S.Emp_Id = @Emp_Id AND S.Politica_Id = @Politica_Id)))
       AND (NOT EXISTS (SELECT 1 FROM Precio_Politica_X_Articulo X WHERE X.Emp_Id = @Emp_Id AND X.Politica_Id = @Politica_Id)
            OR Articulo_Id IN (SELECT X.Articulo_Id FROM Precio_Politica_X_Articulo X WHERE X.Emp_Id = @Emp_Id AND X.Politica_Id = @Politica_Id))
       AND Articulo_Id NOT IN (SELECT E.Articulo_Id FROM Precio_Politica_X_Articulo_Excepcion E WHERE E.Emp_Id = @Emp_Id AND E.Politica_Id = @Politica_Id)
    UPDATE Precio_Politica SET Politica_Ult_Calculo = GETDATE() WHERE Emp_Id = @Emp_Id AND Politica_Id = @Politica_Id
END
GO
-- Review of a policy's calculation (TPrecioPolitica.Revisa): a calculated price of the policy below the net cost or above
-- the maximum price is held back with its reason (PAxS_Estado 'E', PAxS_MensajeError).
CREATE PROCEDURE dbo.Precio_Politica_Revisa @Emp_Id int, @Suc_Id int, @Politica_Id int, @Manual bit
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Destino int
    SELECT @Destino = CAST(Politica_Precio_Destino AS int) FROM Precio_Politica WHERE Emp_Id = @Emp_Id AND Politica_Id = @Politica_Id
    UPDATE Precio_Articulo_x_Sucursal
       SET PAxS_Estado = 'E',
           PAxS_MensajeError = CASE WHEN CASE @Destino WHEN 2 THEN PAxS_Precio2 WHEN 3 THEN PAxS_Precio3 WHEN 4 THEN PAxS_Precio4 WHEN 5 THEN PAxS_Precio5 WHEN 6 THEN PAxS_Precio6 ELSE PAxS_Precio1 END < ISNULL(PAxS_CostoNeto, 0)
                                    THEN 'Precio menor al costo' ELSE 'Precio mayor al precio maximo' END
     WHERE Emp_Id = @Emp_Id AND (@Suc_Id = 0 OR Suc_Id = @Suc_Id) AND PAxS_Estado = 'P'
       AND CASE @Destino WHEN 2 THEN PAxS_Politica_Precio2 WHEN 3 THEN PAxS_Politica_Precio3 WHEN 4 THEN PAxS_Politica_Precio4 WHEN 5 THEN PAxS_Politica_Precio5 WHEN 6 THEN PAxS_Politica_Precio6 ELSE PAxS_Politica_Precio1 END = @Politica_Id
       AND (CASE @Destino WHEN 2 THEN PAxS_Precio2 WHEN 3 THEN PAxS_Precio3 WHEN 4 THEN PAxS_Precio4 WHEN 5 THEN PAxS_Precio5 WHEN 6 THEN PAxS_Precio6 ELSE PAxS_Precio1 END < ISNULL(PAxS_CostoNeto, 0)
            OR (ISNULL(PAxS_PrecioMaximo, 0) > 0 AND CASE @Destino WHEN 2 THEN PAxS_Precio2 WHEN 3 THEN PAxS_Precio3 WHEN 4 THEN PAxS_Precio4 WHEN 5 THEN PAxS_Precio5 WHEN 6 THEN PAxS_Precio6 ELSE PAxS_Precio1 END > PAxS_PrecioMaximo))
END
GO
-- Cost import (TPrecioArticuloImportacioncosto.Generar): a new import of the company (Precio_Articulo_Importacion_costo)
-- lists in Precio_Articulo_Exceden_Costo, pending ('P'), each article whose first supplier (Precio_Articulo_X_Proveedor,
-- lowest PAxP_Orden) now costs more (Articulo_x_Proveedor_Agencia) than the net cost in force in its branches;
-- the import's header is returned. Autorizo puts the imported cost of an article ('' = all of the import) in its
-- branches as the calculated cost and marks it 'A'; Rechazo marks it 'R'.
CREATE PROCEDURE dbo.Precio_Importacion_Costo @Emp_Id int, @Usuario varchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Importacion bigint
    SELECT @Importacion = ISNULL(MAX(Articulo_Importacion_id), 0) + 1 FROM Precio_Articulo_Importacion_costo WHERE Emp_Id = @Emp_Id
    INSERT INTO Precio_Articulo_Importacion_costo (Emp_Id, Articulo_Importacion_id, Parametro_Fecha_Actualizacion)
    VALUES (@Emp_Id, @Importacion, GETDATE())
    INSERT INTO Precio_Articulo_Exceden_Costo (Emp_Id, Articulo_Importacion_id, Articulo_Id, Prov_Id, Art_Exc_Costo_Neto,
           Art_Exc_Costo_Neto_Actual, Art_Exc_Costo_Bruto, Art_Exc_Costo_Bruto_Actual, Art_Exc_Precio_Maximo, Art_Exc_Precio_Maximo_Actual,
           Art_Exc_Estado, Art_Exc_Fecha_Actualizacion)
    SELECT P.Emp_Id, @Importacion, P.Articulo_Id, P.Prov_Id, C.Costo, S.Costo_Neto, C.Costo, S.Costo_Bruto, S.Precio_Maximo, S.Precio_Maximo,
           'P', GETDATE()
      FROM Precio_Articulo_X_Proveedor P
           INNER JOIN (SELECT Emp_Id, Articulo_Id, Prov_Id, MAX(AxPA_Costo) Costo FROM Articulo_x_Proveedor_Agencia
                        GROUP BY Emp_Id, Articulo_Id, Prov_Id) C ON C.Emp_Id = P.Emp_Id AND C.Articulo_Id = P.Articulo_Id AND C.Prov_Id = P.Prov_Id
           INNER JOIN (SELECT Emp_Id, Articulo_Id, MAX(PAxS_CostoNeto_Actual) Costo_Neto, MAX(PAxS_CostoBruto_Actual) Costo_Bruto,
                              MAX(PAxS_PrecioMaximo_Actual) Precio_Maximo
                         FROM Precio_Articulo_x_Sucursal GROUP BY Emp_Id, Articulo_Id) S ON S.Emp_Id = P.Emp_Id AND S.Articulo_Id = P.Articulo_Id
     WHERE P.Emp_Id = @Emp_Id AND C.Costo > ISNULL(S.Costo_Neto, 0)
       AND ISNULL(P.PAxP_Orden, 0) = (SELECT MIN(ISNULL(Q.PAxP_Orden, 0)) FROM Precio_Articulo_X_Proveedor Q
                                       WHERE Q.Emp_Id = P.Emp_Id AND Q.Articulo_Id = P.Articulo_Id);
    SELECT I.Emp_Id, I.Articulo_Importacion_id, I.Parametro_Fecha_Actualizacion, @Usuario Usuario,
           (SELECT COUNT(*) FROM Precio_Articulo_Exceden_Costo E WHERE E.Emp_Id = I.Emp_Id AND E.Articulo_Importacion_id = I.Articulo_Importacion_id) Articulos
      FROM Precio_Articulo_Importacion_costo I
     WHERE I.Emp_Id = @Emp_Id AND I.Articulo_Importacion_id = @Importacion
END
GO
CREATE PROCEDURE dbo.Precio_Importacion_Costo_Autorizo @Emp_Id int, @Importacion_Id bigint, @Articulo_Id varchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Precio_Articulo_x_Sucursal
       SET PAxS_CostoNeto = (SELECT MAX(E.Art_Exc_Costo_Neto) FROM Precio_Articulo_Exceden_Costo E WHERE E.Emp_Id = @Emp_Id
                                AND E.Articulo_Importacion_id = @Importacion_Id AND E.Articulo_Id = Precio_Articulo_x_Sucursal.Articulo_Id),
           PAxS_CostoBruto = (SELECT MAX(E.Art_Exc_Costo_Bruto) FROM Precio_Articulo_Exceden_Costo E WHERE E.Emp_Id = @Emp_Id
                                AND E.Articulo_Importacion_id = @Importacion_Id AND E.Articulo_Id = Precio_Articulo_x_Sucursal.Articulo_Id)
     WHERE Emp_Id = @Emp_Id
       AND Articulo_Id IN (SELECT E.Articulo_Id FROM Precio_Articulo_Exceden_Costo E WHERE E.Emp_Id = @Emp_Id
                              AND E.Articulo_Importacion_id = @Importacion_Id AND E.Art_Exc_Estado = 'P'
                              AND (@Articulo_Id IS NULL OR @Articulo_Id = '' OR E.Articulo_Id = @Articulo_Id))
    UPDATE Precio_Articulo_Exceden_Costo SET Art_Exc_Estado = 'A', Art_Exc_Fecha_Actualizacion = GETDATE()
     WHERE Emp_Id = @Emp_Id AND Articulo_Importacion_id = @Importacion_Id AND Art_Exc_Estado = 'P'
       AND (@Articulo_Id IS NULL OR @Articulo_Id = '' OR Articulo_Id = @Articulo_Id)
END
GO
CREATE PROCEDURE dbo.Precio_Importacion_Costo_Rechazo @Emp_Id int, @Importacion_Id bigint, @Articulo_Id varchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Precio_Articulo_Exceden_Costo SET Art_Exc_Estado = 'R', Art_Exc_Fecha_Actualizacion = GETDATE()
     WHERE Emp_Id = @Emp_Id AND Articulo_Importacion_id = @Importacion_Id AND Art_Exc_Estado = 'P'
       AND (@Articulo_Id IS NULL OR @Articulo_Id = '' OR Articulo_Id = @Articulo_Id)
END
GO
