-- Catalogos tables (011_WELVAVEXCatalogos). SQL Server script; one statement per batch.
-- Bitacora_SQL: the log TBitacoraSQL.Guardar writes (one row per statement that changed a
-- catalog table), in the synchronizer's database (HKLM\Software\CyvoDor\Sincronizador).
CREATE TABLE Bitacora_SQL (
    Bitacora_Id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Bitacora_Fecha datetime NOT NULL,
    Bitacora_Concepto varchar(100) NULL,
    Tabla_Nombre varchar(100) NOT NULL,
    Bitacora_Sentencia varchar(max) NOT NULL,
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Bitacora_Referencia varchar(100) NULL
)
GO
-- Catalogos tables the article master (TArticulo Insert/ListKey/Modify), the currency rates
-- (TMonedaCambio), the customs offices (TAduana) and the company parameters (003
-- TParametrosEmpresa, read by TArticulo and TMonedaCambio) use, read from the columns the code
-- inserts, updates and selects.
-- Articulo: Record_Load reads Consecutivo, Articulo_Costo_Neto/_Bruto, Articulo_Ultimo_Calculo_Poliza,
-- Articulo_Variable and Articulo_Variable_Conjunto without a null check and Insert writes none of
-- them, so they carry defaults.
CREATE TABLE Articulo (
    Suc_Id smallint NULL,
    Articulo_Limite_Cantidad_Eco float NULL,
    Articulo_Compuesto bit NULL,
    Articulo_Fec_Actualizacion datetime NULL,
    Emp_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Casa_Id int NULL,
    Categoria_Id int NULL,
    SubCategoria_Id int NULL,
    SubCategoria2_Id int NULL,
    SubCategoria3_Id int NULL,
    SubCategoria4_Id int NULL,
    Depto_Id int NULL,
    Marca_Id int NULL,
    Nauca_Id varchar(255) NULL,
    Unidad_Id int NULL,
    Tipo_Articulo_Id int NULL,
    Articulo_Nombre varchar(255) NULL,
    Articulo_Nombre_Corto varchar(255) NULL,
    Articulo_Codigo_Principal varchar(255) NULL,
    Articulo_Codigo_Conjunto varchar(255) NULL,
    Articulo_Codigo_Interno varchar(255) NULL,
    Articulo_Codigo_Padre varchar(255) NULL,
    Articulo_Codigo_Hijo varchar(255) NULL,
    Articulo_Custom1 varchar(255) NULL,
    Articulo_Custom2 varchar(255) NULL,
    Articulo_Custom3 varchar(255) NULL,
    Articulo_Custom4 varchar(255) NULL,
    Articulo_Custom5 varchar(255) NULL,
    Articulo_Factor_Unitario float NULL,
    Articulo_Observacion varchar(255) NULL,
    Articulo_Puntaje int NULL,
    Articulo_ABC varchar(255) NULL,
    Articulo_ABC_Auto bit NULL,
    Articulo_Rotacion_Dias bit NULL,
    Articulo_Rotacion_Maximo float NULL,
    Articulo_Rotacion_Minimo float NULL,
    Articulo_Costo_Actual float NULL,
    Articulo_Margen1 float NULL,
    Articulo_Margen2 float NULL,
    Articulo_Margen3 float NULL,
    Articulo_Margen4 float NULL,
    Articulo_Margen5 float NULL,
    Articulo_Margen6 float NULL,
    Articulo_Precio1 float NULL,
    Articulo_Precio2 float NULL,
    Articulo_Precio3 float NULL,
    Articulo_Precio4 float NULL,
    Articulo_Precio5 float NULL,
    Articulo_Precio6 float NULL,
    Articulo_Cliente_Frecuente bit NULL,
    Articulo_Precio_Compuesto float NULL,
    Articulo_Activo bit NULL,
    Articulo_Permiso bit NULL,
    Articulo_Precio_Etiqueta bit NULL,
    Articulo_Solicita_Peso bit NULL,
    Articulo_Venta_Bajo_Costo bit NULL,
    Articulo_Precio_Fijo int NULL,
    Articulo_Vigencia_Inicio datetime NULL,
    Articulo_Vigencia_Fin datetime NULL,
    Articulo_Datos_Garantia bit NULL,
    Articulo_Tiempo_Garantia int NULL,
    Articulo_Ultimo_costo float NULL,
    Articulo_Fecha_Act_UC datetime NULL,
    Articulo_Sugerencia varchar(255) NULL,
    Articulo_Cantidad_Minima float NULL,
    Articulo_Costo_Actual_Dolar float NULL,
    Articulo_Ultimo_Costo_Dolar float NULL,
    Articulo_Tipo_Cambio float NULL,
    Articulo_Porc_Precio_Sugerido float NULL,
    Articulo_Factor_Unidades int NULL,
    Articulo_Guardar_Serie int NULL,
    Unidad_Id_Longitud int NULL,
    Articulo_Largo_Producto float NULL,
    Articulo_Ancho_Producto float NULL,
    Articulo_Alto_Producto float NULL,
    Articulo_Largo_Empaque float NULL,
    Articulo_Ancho_Empaque float NULL,
    Articulo_Alto_Empaque float NULL,
    Articulo_Cubicaje_Empaque float NULL,
    Articulo_Cubicaje_Producto float NULL,
    Unidad_Id_Volumen int NULL,
    Articulo_Peso_Empaque float NULL,
    Unidad_Id_Peso int NULL,
    Articulo_Temperatura_Minima float NULL,
    Articulo_Temperatura_Maxima float NULL,
    Unidad_Id_Temperatura int NULL,
    Articulo_Estiba_Maximo int NULL,
    Articulo_Modelo varchar(255) NULL,
    Articulo_Corporativo bit NULL,
    Articulo_Decimales bit NULL,
    Articulo_Proveedor_Precio_Manual bit NULL,
    Grupo_Esp_Id int NULL,
    Articulo_Hijo_Hereda_Precio bit NULL,
    Articulo_Express bit NULL,
    Articulo_DevuelveProveedor bit NULL,
    Articulo_Limite_Desc float NULL,
    Articulo_Activo_Venta bit NULL,
    Unidad_Tipo_Default int NULL,
    Articulo_Solicita_Observacion bit NULL,
    GrupoObs_Id int NULL,
    Articulo_Servicio_Externo bit NULL,
    Articulo_Produccion_Post_Venta bit NULL,
    Articulo_Venta_Ecommerce bit NULL,
    Articulo_Nombre_Ecommerce varchar(255) NULL,
    CategoriaEcommerce_Id int NULL,
    Articulo_Precio_Maximo decimal(18,4) NULL,
    Articulo_Precio_Maximo_Publico decimal(18,4) NULL,
    Articulo_Visibilidad varchar(255) NULL,
    Articulo_Descripcion_Completa varchar(255) NULL,
    Articulo_Nuevo_Eco bit NULL,
    Articulo_Nuevo_Eco_FecInicial datetime NULL,
    Articulo_Nuevo_Eco_FecFinal datetime NULL,
    Articulo_TopVentas_Mostrar bit NULL,
    Articulo_Fundacion bit NULL,
    Articulo_MaximoExcesoCEDI float NULL,
    Articulo_Aplica_Regalia bit NULL,
    Articulo_Variable_Consecutivo bigint NULL,
    Articulo_Costo_Neto decimal(18,4) NOT NULL DEFAULT 0,
    Articulo_Costo_Bruto decimal(18,4) NOT NULL DEFAULT 0,
    Articulo_Ultimo_Calculo_Poliza varchar(255) NOT NULL DEFAULT '',
    Articulo_Variable bit NOT NULL DEFAULT 0,
    Articulo_Variable_Conjunto varchar(255) NOT NULL DEFAULT '',
    Consecutivo bigint IDENTITY(1,1) NOT NULL,
    Articulo_Distribucion_CEDI bit NULL,
    Articulo_Fec_Inclusion datetime NULL,
    Articulo_Proveedor_Principal int NULL,
    Equivalente_Id varchar(255) NULL,
    Grupo_Obs_ID int NULL,
    PRIMARY KEY (Emp_Id, Articulo_Id)
)
GO
CREATE TABLE Articulo_Info (
    Articulo_Compuesto bit NULL,
    Articulo_Fec_Actualizacion datetime NULL,
    Emp_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Casa_Id int NULL,
    Categoria_Id int NULL,
    SubCategoria_Id int NULL,
    SubCategoria2_Id int NULL,
    SubCategoria3_Id int NULL,
    SubCategoria4_Id int NULL,
    Depto_Id int NULL,
    Marca_Id int NULL,
    Nauca_Id varchar(255) NULL,
    Unidad_Id int NULL,
    Tipo_Articulo_id int NULL,
    Articulo_Nombre varchar(255) NULL,
    Articulo_Nombre_Corto varchar(255) NULL,
    Articulo_Codigo_Principal varchar(255) NULL,
    Articulo_Codigo_Conjunto varchar(255) NULL,
    Articulo_Codigo_Interno varchar(255) NULL,
    Articulo_Codigo_Padre varchar(255) NULL,
    Articulo_Codigo_Hijo varchar(255) NULL,
    Articulo_Custom1 varchar(255) NULL,
    Articulo_Custom2 varchar(255) NULL,
    Articulo_Custom3 varchar(255) NULL,
    Articulo_Custom4 varchar(255) NULL,
    Articulo_Custom5 varchar(255) NULL,
    Articulo_Activo bit NULL,
    Unidad_Id_Longitud int NULL,
    Articulo_Largo_Producto float NULL,
    Articulo_Ancho_Producto float NULL,
    Articulo_Alto_Producto float NULL,
    Articulo_Largo_Empaque float NULL,
    Articulo_Ancho_Empaque float NULL,
    Articulo_Alto_Empaque float NULL,
    Articulo_Cubicaje_Empaque float NULL,
    Articulo_Cubicaje_Producto float NULL,
    Unidad_Id_Volumen int NULL,
    Articulo_Peso_Empaque float NULL,
    Unidad_Id_Peso int NULL,
    Articulo_Temperatura_Minima float NULL,
    Articulo_Temperatura_Maxima float NULL,
    Unidad_Id_Temperatura int NULL,
    Articulo_Estiba_Maximo int NULL,
    Articulo_Modelo varchar(255) NULL,
    Articulo_Corporativo bit NULL,
    Articulo_Decimales bit NULL,
    Articulo_Proveedor_Precio_Manual bit NULL,
    Grupo_Esp_Id int NULL,
    Articulo_Solicita_Peso bit NULL,
    Articulo_Venta_Bajo_Costo bit NULL,
    Articulo_Hijo_Hereda_Precio bit NULL,
    Articulo_Express bit NULL,
    Articulo_DevuelveProveedor bit NULL,
    Articulo_Limite_Desc float NULL,
    Articulo_Activo_Venta bit NULL,
    Unidad_Tipo_Default int NULL,
    Articulo_Servicio_Externo bit NULL,
    Articulo_Produccion_Post_Venta bit NULL,
    Articulo_Visibilidad varchar(255) NULL,
    Articulo_Descripcion_Completa varchar(255) NULL,
    Articulo_Variable bit NULL,
    Articulo_Variable_Consecutivo bigint NULL,
    Articulo_Variable_Conjunto varchar(255) NULL,
    Articulo_ABC varchar(255) NULL,
    Articulo_ABC_Auto bit NULL,
    Articulo_Costo_Actual float NULL,
    Articulo_Precio_Fijo int NULL,
    Articulo_Precio1 float NULL,
    Articulo_Margen1 float NULL,
    Articulo_Precio2 float NULL,
    Articulo_Margen2 float NULL,
    Articulo_Precio3 float NULL,
    Articulo_Margen3 float NULL,
    Articulo_Precio4 float NULL,
    Articulo_Margen4 float NULL,
    Articulo_Precio5 float NULL,
    Articulo_Margen5 float NULL,
    Articulo_Precio6 float NULL,
    Articulo_Margen6 float NULL,
    Articulo_Cantidad_Minima float NULL,
    Articulo_Rotacion_Maximo float NULL,
    Articulo_Rotacion_Minimo float NULL,
    Articulo_Rotacion_Dias bit NULL,
    Articulo_Precio_Maximo decimal(18,4) NULL,
    Articulo_Precio_Maximo_Publico decimal(18,4) NULL,
    Articulo_Venta_Ecommerce bit NULL,
    Suc_Id int NULL,
    Suc_Nombre varchar(255) NULL,
    Sustituto_Tipo varchar(255) NULL,
    Articulo_Distribucion_CEDI bit NULL,
    PRIMARY KEY (Emp_Id, Articulo_Id)
)
GO
CREATE TABLE Articulo_Equivalente (
    Emp_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Equivalente_Id varchar(50) NOT NULL,
    Equivalente_Principal bit NULL,
    Articulo_Fec_Actualizacion datetime NULL,
    Consecutivo bigint IDENTITY(1,1) NOT NULL,
    PRIMARY KEY (Emp_Id, Equivalente_Id)
)
GO
CREATE TABLE Dum14 (
    Emp_Id int NOT NULL,
    Dum_Id varchar(50) NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Dum_Nombre varchar(255) NULL,
    Dum_Cantidad int NULL,
    Dum_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Dum_Id)
)
GO
CREATE TABLE Parametro (
    Id int NULL,
    Valor varchar(255) NULL,
    IdEmisor int NULL,
    Descripcion varchar(255) NULL,
    Fec_Actualizacion datetime NULL,
    Emp_Id int NOT NULL,
    Parametro_Nombre varchar(100) NOT NULL,
    Parametro_Valor varchar(max) NULL,
    Parametro_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Parametro_Nombre)
)
GO
CREATE TABLE Moneda_Cambio (
    Emp_Id int NOT NULL,
    Moneda_Id int NOT NULL,
    Fecha_Id datetime NOT NULL,
    Cambio_Monto float NULL,
    Cambio_Fec_Actualizacion datetime NULL,
    Consecutivo bigint IDENTITY(1,1) NOT NULL,
    PRIMARY KEY (Emp_Id, Moneda_Id, Fecha_Id)
)
GO
CREATE TABLE Aduana (
    Emp_Id int NOT NULL,
    Aduana_Id int NOT NULL,
    Aduana_Nombre varchar(255) NULL,
    Aduana_Direccion varchar(255) NULL,
    Aduana_Telefono varchar(255) NULL,
    Aduana_Fax varchar(255) NULL,
    Aduana_Email varchar(255) NULL,
    Aduana_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Aduana_Id)
)
GO
-- Columns the organisation classes of this part (TEmpresa, TSucursal, TCadena, TZona, TNivel1-3,
-- TTipoSucursal, TVendedor) write that 001_Seguridad.sql does not create.
ALTER TABLE Empresa ADD Calendario_Id int NULL
GO
ALTER TABLE Empresa ADD Emp_Cedula varchar(255) NULL
GO
ALTER TABLE Empresa ADD Emp_Direccion varchar(255) NULL
GO
ALTER TABLE Empresa ADD Emp_Email varchar(255) NULL
GO
ALTER TABLE Empresa ADD Emp_Fax varchar(255) NULL
GO
ALTER TABLE Empresa ADD Emp_Telefono varchar(255) NULL
GO
ALTER TABLE Empresa ADD Emp_Site varchar(255) NULL
GO
ALTER TABLE Empresa ADD Emp_Mision varchar(255) NULL
GO
ALTER TABLE Empresa ADD Emp_Razon_Social varchar(255) NULL
GO
ALTER TABLE Empresa ADD Emp_Nombre_Comercial varchar(255) NULL
GO
ALTER TABLE Empresa ADD Emp_Giro varchar(255) NULL
GO
ALTER TABLE Empresa ADD Emp_Registro varchar(255) NULL
GO
ALTER TABLE Empresa ADD Emp_Iva_DL varchar(255) NULL
GO
ALTER TABLE Empresa ADD Emp_Fecha_Actualizacion datetime NULL
GO
ALTER TABLE Sucursal ADD Calendario_Id int NULL
GO
ALTER TABLE Sucursal ADD Suc_Direccion varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Direccion_FE varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Email varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Fax varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Telefono varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Porcentaje_A float NULL
GO
ALTER TABLE Sucursal ADD Suc_Porcentaje_B float NULL
GO
ALTER TABLE Sucursal ADD Suc_Porcentaje_C float NULL
GO
ALTER TABLE Sucursal ADD Suc_administrador varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Mts2 float NULL
GO
ALTER TABLE Sucursal ADD Suc_Cantidad_Personal float NULL
GO
ALTER TABLE Sucursal ADD Suc_Tipo int NULL
GO
ALTER TABLE Sucursal ADD Suc_Proforma int NULL
GO
ALTER TABLE Sucursal ADD Suc_Fec_Apertura datetime NULL
GO
ALTER TABLE Sucursal ADD Suc_Fec_Actualizacion datetime NULL
GO
ALTER TABLE Sucursal ADD Suc_Regimen_Nombre varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Regimen_Telefono varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Regimen_Fax varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Regimen_email varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Regimen_Cedula_Juridica varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Regimen_Razon_Social varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Regimen_Direccion varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_GLN varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Express_Reparto bit NULL
GO
ALTER TABLE Sucursal ADD Suc_Express_Factura_Domicilio bit NULL
GO
ALTER TABLE Sucursal ADD Suc_Ecommerce bit NULL
GO
ALTER TABLE Sucursal ADD Suc_Eco_Venta_Multiple_Suc bit NULL
GO
ALTER TABLE Sucursal ADD Suc_Eco_EntregaDomicilio bit NULL
GO
ALTER TABLE Sucursal ADD Suc_Eco_RecogerTienda bit NULL
GO
ALTER TABLE Sucursal ADD Suc_Eco_TipoMenu int NULL
GO
ALTER TABLE Sucursal ADD Suc_Eco_Etiqueta varchar(255) NULL
GO
ALTER TABLE Sucursal ADD Suc_Horario varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_gerente varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Telefono varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_email varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_observaciones varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Fax varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Razon_Social varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Cedula_Juridica varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Nombre_Comercial varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Direccion varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_NumResolucion varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_FecResolucion datetime NULL
GO
ALTER TABLE Cadena ADD Cadena_IVA_DL varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Giro varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Registro varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Resguardo_Fact_Electronica bit NULL
GO
ALTER TABLE Cadena ADD Cadena_Fec_Actualizacion datetime NULL
GO
ALTER TABLE Cadena ADD Cadena_Imagen_Fondo_Path varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Imagen_Fondo_Path1366 varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Imagen_Fondo_Preventa_Path varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Imagen_Fondo_Preventa_Path1366 varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Imagen_Display_Principal_Path varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Imagen_Display_Scaneo_Path varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Imagen_Display_Total_Path varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Imagen_Logo_Path varchar(255) NULL
GO
ALTER TABLE Cadena ADD Cadena_Imagen_Logo_Pie_Path varchar(255) NULL
GO
ALTER TABLE Zona ADD Zona_descripcion varchar(255) NULL
GO
ALTER TABLE Zona ADD Zona_Fec_Actualizacion datetime NULL
GO
ALTER TABLE Nivel1 ADD Nivel1_Fec_Actualizacion datetime NULL
GO
ALTER TABLE Nivel2 ADD Nivel2_Fec_Actualizacion datetime NULL
GO
ALTER TABLE Nivel3 ADD Nivel3_Fec_Actualizacion datetime NULL
GO
ALTER TABLE Tipo_Sucursal ADD TipoSucursal_Fec_Actualizacion datetime NULL
GO
ALTER TABLE Vendedor ADD Vendedor_Apellido1 varchar(255) NULL
GO
ALTER TABLE Vendedor ADD Vendedor_Apellido2 varchar(255) NULL
GO
-- Counters and functions
-- Contador_Empresa: the counters of CU_Contador_Control, per company and name (VARIACION); Valor is the last
-- number given.
CREATE TABLE Contador_Empresa (
    Emp_Id int NOT NULL,
    Nombre varchar(50) NOT NULL,
    Valor int NOT NULL,
    PRIMARY KEY (Emp_Id, Nombre)
)
GO
CREATE PROCEDURE dbo.CU_Contador_Control @Emp_Id int, @Nombre varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Contador_Empresa SET Valor = Valor + 1 WHERE Emp_Id = @Emp_Id AND Nombre = @Nombre
    IF @@ROWCOUNT = 0
        INSERT INTO Contador_Empresa (Emp_Id, Nombre, Valor) VALUES (@Emp_Id, @Nombre, 1)
    SELECT Valor FROM Contador_Empresa WHERE Emp_Id = @Emp_Id AND Nombre = @Nombre
END
GO
-- Contador_Sucursal: the branch counters (PREVENTA, PEDIDOWEB, ...); Valor is the next number to give, as
-- 020 TPreventa.ContadorSucursal_Siguiente reads it without taking it.
CREATE TABLE Contador_Sucursal (
    Emp_id int NOT NULL,
    Suc_id int NOT NULL,
    Nombre varchar(50) NOT NULL,
    Valor int NOT NULL,
    PRIMARY KEY (Emp_id, Suc_id, Nombre)
)
GO
CREATE PROCEDURE dbo.PV_Contador_Sucursal_Control @Emp_Id int, @Suc_Id int, @Nombre varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Contador_Sucursal SET Valor = Valor + 1 WHERE Emp_id = @Emp_Id AND Suc_id = @Suc_Id AND Nombre = @Nombre
    IF @@ROWCOUNT = 0
        INSERT INTO Contador_Sucursal (Emp_id, Suc_id, Nombre, Valor) VALUES (@Emp_Id, @Suc_Id, @Nombre, 2)
    SELECT Valor - 1 AS Valor FROM Contador_Sucursal WHERE Emp_id = @Emp_Id AND Suc_id = @Suc_Id AND Nombre = @Nombre
END
GO
-- The branches a role may be given, with their levels, chain, type and zone: all with no parent role (0),
-- else those whose branch, company and chain its parent holds (as TSucursal.ObtenerSucursalesLocalizacion_x_Rol
-- by company); Marcada: the role has the branch.
CREATE FUNCTION dbo.FN_Seg_EmpCadSuc_x_Rol(@Rol_Padre int, @Rol_Id int) RETURNS TABLE AS RETURN (
    SELECT A.Emp_Id, CAST(A.Emp_Nombre AS varchar(100)) AS Emp_Nombre, B.Nivel1_Id, CAST(B.Nivel1_Nombre AS varchar(100)) AS Nivel1_Nombre, C.Nivel2_Id, CAST(C.Nivel2_Nombre AS varchar(100)) AS Nivel2_Nombre, D.Nivel3_Id, CAST(D.Nivel3_Nombre AS varchar(100)) AS Nivel3_Nombre,
           E.Suc_Id, CAST(E.Suc_Nombre AS varchar(100)) AS Suc_Nombre, G.Cadena_Id, CAST(G.Cadena_Nombre AS varchar(100)) AS Cadena_Nombre, H.TipoSucursal_Id, CAST(H.TipoSucursal_Nombre AS varchar(100)) AS TipoSucursal_Nombre,
           I.Zona_Id, CAST(I.Zona_Nombre AS varchar(100)) AS Zona_Nombre, E.Suc_Activo,
           CAST(CASE WHEN R.Rol_Id IS NULL THEN 0 ELSE 1 END AS bit) AS Marcada
    FROM Sucursal E
    INNER JOIN Empresa A ON A.Emp_Id = E.Emp_Id
    INNER JOIN Nivel1 B ON B.Emp_Id = E.Emp_Id AND B.Nivel1_Id = E.Nivel1_Id
    INNER JOIN Nivel2 C ON C.Emp_Id = E.Emp_Id AND C.Nivel1_Id = E.Nivel1_Id AND C.Nivel2_Id = E.Nivel2_Id
    INNER JOIN Nivel3 D ON D.Emp_Id = E.Emp_Id AND D.Nivel1_Id = E.Nivel1_Id AND D.Nivel2_Id = E.Nivel2_Id AND D.Nivel3_Id = E.Nivel3_Id
    INNER JOIN Cadena G ON G.Emp_Id = E.Emp_Id AND G.Cadena_Id = E.Cadena_Id
    INNER JOIN Tipo_Sucursal H ON H.Emp_Id = E.Emp_Id AND H.TipoSucursal_Id = E.TipoSucursal_Id
    INNER JOIN Zona I ON I.Emp_Id = E.Emp_Id AND I.Zona_Id = E.Zona_Id
    LEFT JOIN Seg_Sucursal_x_Rol R ON R.Emp_Id = E.Emp_Id AND R.Suc_Id = E.Suc_Id AND R.Rol_Id = @Rol_Id
    WHERE E.Suc_Id > 0 AND (@Rol_Padre = 0 OR (
        EXISTS (SELECT 1 FROM Seg_Sucursal_x_Rol F WHERE F.Emp_Id = E.Emp_Id AND F.Suc_Id = E.Suc_Id AND F.Rol_Id = @Rol_Padre)
        AND EXISTS (SELECT 1 FROM Seg_Empresa_x_Rol J WHERE J.Emp_Id = E.Emp_Id AND J.Rol_Id = @Rol_Padre)
        AND EXISTS (SELECT 1 FROM Seg_Cadena_x_Rol K WHERE K.Emp_Id = E.Emp_Id AND K.Cadena_Id = E.Cadena_Id AND K.Rol_Id = @Rol_Padre)))
)
GO
-- The branches of a user's role, with the same columns; Marcada: the user has the branch.
CREATE FUNCTION dbo.FN_Seg_EmpCadSuc_x_Usuario(@Usuario_Id int) RETURNS TABLE AS RETURN (
    SELECT A.Emp_Id, CAST(A.Emp_Nombre AS varchar(100)) AS Emp_Nombre, B.Nivel1_Id, CAST(B.Nivel1_Nombre AS varchar(100)) AS Nivel1_Nombre, C.Nivel2_Id, CAST(C.Nivel2_Nombre AS varchar(100)) AS Nivel2_Nombre, D.Nivel3_Id, CAST(D.Nivel3_Nombre AS varchar(100)) AS Nivel3_Nombre,
           E.Suc_Id, CAST(E.Suc_Nombre AS varchar(100)) AS Suc_Nombre, G.Cadena_Id, CAST(G.Cadena_Nombre AS varchar(100)) AS Cadena_Nombre, H.TipoSucursal_Id, CAST(H.TipoSucursal_Nombre AS varchar(100)) AS TipoSucursal_Nombre,
           I.Zona_Id, CAST(I.Zona_Nombre AS varchar(100)) AS Zona_Nombre, E.Suc_Activo,
           CAST(CASE WHEN X.Usuario_Id IS NULL THEN 0 ELSE 1 END AS bit) AS Marcada
    FROM Seg_Usuario U
    INNER JOIN Seg_Sucursal_x_Rol F ON F.Rol_Id = U.Rol_Id
    INNER JOIN Sucursal E ON E.Emp_Id = F.Emp_Id AND E.Suc_Id = F.Suc_Id
    INNER JOIN Empresa A ON A.Emp_Id = E.Emp_Id
    INNER JOIN Nivel1 B ON B.Emp_Id = E.Emp_Id AND B.Nivel1_Id = E.Nivel1_Id
    INNER JOIN Nivel2 C ON C.Emp_Id = E.Emp_Id AND C.Nivel1_Id = E.Nivel1_Id AND C.Nivel2_Id = E.Nivel2_Id
    INNER JOIN Nivel3 D ON D.Emp_Id = E.Emp_Id AND D.Nivel1_Id = E.Nivel1_Id AND D.Nivel2_Id = E.Nivel2_Id AND D.Nivel3_Id = E.Nivel3_Id
    INNER JOIN Cadena G ON G.Emp_Id = E.Emp_Id AND G.Cadena_Id = E.Cadena_Id
    INNER JOIN Tipo_Sucursal H ON H.Emp_Id = E.Emp_Id AND H.TipoSucursal_Id = E.TipoSucursal_Id
    INNER JOIN Zona I ON I.Emp_Id = E.Emp_Id AND I.Zona_Id = E.Zona_Id
    LEFT JOIN Seg_Sucursal_x_Usuario X ON X.Emp_Id = E.Emp_Id AND X.Suc_Id = E.Suc_Id AND X.Usuario_Id = U.Usuario_Id
    WHERE U.Usuario_Id = @Usuario_Id
)

GO
-- Catalogos tables of 011 the catalog classes read and write (columns as the code names them).
-- 011_WELVAVEXCatalogos/src/TAfiliadoParentesco.vb:44
CREATE TABLE Afiliado_Parentesco (
    Parentesco_Id int NULL,
    Parentesco_Nombre varchar(255) NULL,
    Parentesco_Titular bit NULL,
    Parentesco_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TAlmacenFiscal.vb:34
CREATE TABLE Almacen_Fiscal (
    Emp_id int NULL,
    Almacen_Fiscal_Id int NULL,
    Almacen_Fiscal_Nombre varchar(255) NULL,
    Almacen_Fiscal_Direccion varchar(255) NULL,
    Almacen_Fiscal_Telefono varchar(255) NULL,
    Almacen_Fiscal_Fax varchar(255) NULL,
    Almacen_Fiscal_Email varchar(255) NULL,
    Almacen_Fiscal_Fec_Actualizacion datetime NULL,
    Almacen_Fiscal_CodHacienda varchar(255) NULL,
    Almacen_Fiscal_Activo bit NULL,
    Almacen_Fiscal_Contacto varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TArticuloAtributo.vb:47
CREATE TABLE Articulo_Atributo (
    Emp_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Atributo_Id int NULL,
    Variacion bit NULL,
    Representar_Imagen bit NULL,
    Fec_Actualizacion datetime NULL,
    Articulo_Atributo_Id int IDENTITY(1,1) NOT NULL,
    Nombre varchar(255) NULL,
    Tipo varchar(255) NULL,
    Tipo_Orden varchar(255) NULL,
    Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TArticuloAtributoDetalle.vb:33
CREATE TABLE Articulo_Atributo_Detalle (
    Articulo_Atributo_Id int NULL,
    Atributo_Detalle_Id int NULL,
    Valor varchar(255) NULL,
    Base bit NULL,
    Fec_Actualizacion datetime NULL,
    Articulo_Atributo_Detalle_Id int NULL,
    Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TArticuloCaracteristicas.vb:45
CREATE TABLE Articulo_Caracteristicas (
    Emp_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Caract_Id int NULL,
    Caract_Nombre varchar(255) NULL,
    Caract_Orden int NULL,
    Caract_Descripcion varchar(255) NULL,
    Caract_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TEspecificacionesXGrupos.vb:647
CREATE TABLE Articulo_Espec_Custom (
    Espec_Custom_Nombre varchar(255) NULL,
    Emp_Id int NULL,
    Espec_Id int NULL,
    Espec_Custom_Id int NULL,
    Espec_Custom_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TEspecificacionGrupo.vb:30
CREATE TABLE articulo_especif_grupo (
    Emp_Id int NULL,
    GrupoEsp_Id int NULL,
    GrupoEsp_Nombre varchar(255) NULL,
    GrupoEsp_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TEspecificacionesXGrupos.vb:62
CREATE TABLE Articulo_Especif_x_Grupo (
    Emp_Id int NULL,
    GrupoEsp_Id int NULL,
    Espec_Id int NULL,
    GrupoEsp_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TEspecificacionesXGrupos.vb:499
CREATE TABLE Articulo_Especificacion (
    ArtEsp_Valor varchar(255) NULL,
    Emp_Id int NULL,
    Espec_Id int NULL,
    Espec_Custom_Id int NULL,
    Articulo_Id varchar(255) NULL,
    ArtEsp_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TArticuloGaleria.vb:73
CREATE TABLE Articulo_Galeria (
    Emp_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Nombre varchar(255) NULL,
    Principal bit NULL,
    Auto_Asocia bit NULL,
    Fec_Actualizacion datetime NULL,
    Articulo_Galeria_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TObservacionXGrupos.vb:310
CREATE TABLE Articulo_Observ_Custom (
    Emp_Id int NULL,
    Observ_Custom_Nombre varchar(255) NULL,
    Observ_Custom_Id int NULL,
    Observ_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TObservacionXGrupos.vb:311
CREATE TABLE Articulo_Observacion (
    Observ_Id int NULL,
    Emp_Id int NULL,
    ArtObs_Valor varchar(255) NULL,
    Articulo_id varchar(255) NULL,
    Observ_Custom_Id int NULL,
    ArtObs_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TArticuloPregFrecuentes.vb:34
CREATE TABLE Articulo_PregFrecuentes (
    Emp_Id int NULL,
    PregFrec_id int NULL,
    Articulo_Id varchar(255) NULL,
    PregFrec_Descripcion varchar(255) NULL,
    PregFrec_Orden int NULL,
    PregFrec_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTemporada.vb:255
CREATE TABLE Articulo_X_Temporada (
    Emp_Id int NULL,
    Temporada_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Articulo_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TBitacoraAseguradora.vb:112
CREATE TABLE Aseguradora_Bitacora_Detalle (
    Detalle_Aprobado varchar(255) NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Bitacora_Id bigint NULL,
    Articulo_Id varchar(255) NULL,
    Aseguradora_Id bigint NULL,
    Aseguradora_Bitacora_Solicitud_id bigint NULL,
    Detalle_Id int NULL,
    Detalle_Bitacora_Fecha datetime NULL,
    Detalle_Precio float NULL,
    Detalle_Cantidad float NULL,
    Detalle_Cantidad_Caja float NULL,
    Detalle_Uso_Continuo varchar(255) NULL,
    Detalle_Total float NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TBitacoraAseguradora.vb:93
CREATE TABLE Aseguradora_Bitacora_Encabezado (
    Aseguradora_Bitacora_Estado varchar(255) NULL,
    Aseguradora_Bitacora_Fecha_Respuesta datetime NULL,
    Emp_id int NULL,
    Suc_Id int NULL,
    Caja_id int NULL,
    Bitacora_Id bigint NULL,
    Aseguradora_Bitacora_Solicitud_id bigint NULL,
    Aseguradora_Id bigint NULL,
    Aseguradora_Bitacora_Fecha datetime NULL,
    Aseguradora_Bitacora_Afiliado bigint NULL,
    Aseguradora_Bitacora_Pariente bigint NULL,
    Aseguradora_Bitacora_Poliza bigint NULL,
    Usuario_Id int NULL,
    Aseguradora_Bitacora_Fecha_Envio datetime NULL,
    Aseguradora_Bitacora_Modulo_Origen varchar(255) NULL,
    Aseguradora_Bitacora_Aseguradora_Nombre varchar(255) NULL,
    Aseguradora_Bitacora_Afiliado_Nombre varchar(255) NULL,
    Aseguradora_Bitacora_Parentezco_Nombre varchar(255) NULL,
    Consecutivo_Id bigint NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCargaXTabla.2.vb:206
CREATE TABLE Aseguradora_Poliza (
    Poliza_Activa bit NULL,
    Aseguradora_Id int NULL,
    Poliza_Nombre varchar(255) NULL,
    Usuario_Id int NULL,
    Poliza_Fecha_Inicia datetime NULL,
    Poliza_Fecha_Finaliza datetime NULL,
    Poliza_Monto_Minimo float NULL,
    Poliza_Monto_Maximo float NULL,
    Poliza_Numero varchar(255) NULL,
    Poliza_Porc_Copago float NULL,
    Poliza_Solicita_Copago_PV bit NULL,
    Poliza_Digita_Afiliado bit NULL,
    Poliza_Fec_Actualizacion datetime NULL,
    Poliza_Tipo_Copago smallint NULL,
    Aseguradora_Poliza_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TAseguradoraXCadena.vb:40
CREATE TABLE Aseguradora_x_Cadena (
    Aseguradora_Id int NULL,
    Cadena_Id int NULL,
    Cliente_Id int NULL,
    Usuario_Id int NULL,
    Fec_Actualizacion datetime NULL,
    Aseguradora_x_Cadena_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TAseguradoraXCadenaAdmSeguro.vb:36
CREATE TABLE Aseguradora_x_Cadena_AdmSeguro (
    Aseguradora_Id int NULL,
    Cadena_Id int NULL,
    Cliente_Id int NULL,
    Usuario_Id int NULL,
    Comision float NULL,
    Fec_Actualizacion datetime NULL,
    Aseguradora_x_Cadena_AdmSeguro_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TArticuloAtributo.vb:299
CREATE TABLE Atributo (
    Tipo varchar(255) NULL,
    Nombre varchar(255) NULL,
    Atributo_Id int IDENTITY(1,1) NOT NULL,
    Tipo_Orden varchar(255) NULL,
    Emp_Id int NULL,
    Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TArticuloAtributoDetalle.vb:336
CREATE TABLE Atributo_Detalle (
    Nombre varchar(255) NULL,
    Atributo_Detalle_Id int IDENTITY(1,1) NOT NULL,
    Atributo_Id int NULL,
    Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TAutorizadorTarjeta.vb:423
CREATE TABLE Autorizador_Errores (
    Autorizador_Id int NULL,
    Autorizador_Error_Id int NULL,
    Autorizador_Error_Mensaje varchar(255) NULL,
    Emp_Id int NULL,
    Consecutivo int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TAutorizadorServicioBitacora.vb:32
CREATE TABLE Autorizador_Servicio_Bitacora (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Autorizador_Id int NULL,
    Bitacora_Referencia varchar(255) NULL,
    Servicio_Id int NULL,
    Bitacora_Usuario varchar(255) NULL,
    Bitacora_CodigoInterno varchar(255) NULL,
    Bitacora_Monto float NULL,
    Bitacora_CodigoRespuesta varchar(255) NULL,
    Bitacora_Autorizacion varchar(255) NULL,
    Bitacora_ImpresionTicket varchar(255) NULL,
    Bitacora_Mensaje1 varchar(255) NULL,
    Bitacora_Mensaje2 varchar(255) NULL,
    Bitacora_Estado varchar(255) NULL,
    Bitacora_Fecha datetime NULL,
    Bitacora_Fecha_Respuesta datetime NULL,
    Servicio_Codigo_Externo varchar(255) NULL,
    Caja_Id_Inicial int NULL,
    Factura_Servicio_Externo int NULL,
    Bitacora_Origen varchar(255) NULL,
    Bitacora_Fecha_Respuesta_Autorizador datetime NULL,
    Bitacora_Operador varchar(255) NULL,
    Bitacora_Id bigint IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TAutorizadorServicioXServicio.vb:35
CREATE TABLE Autorizador_Servicio_x_Servicio (
    Emp_Id int NULL,
    Autorizador_Id int NULL,
    Servicio_Id int NULL,
    AxS_Codigo_Origen varchar(255) NULL,
    AxS_Articulo_Id varchar(255) NULL,
    AxS_Monto float NULL,
    AxS_Comision float NULL,
    AxS_Server varchar(255) NULL,
    AxS_Port int NULL,
    AxS_SubTipo int NULL,
    AxS_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/WELVAVEX.Catalogos.TAutorizadorTarjetaOperacion.vb:42
CREATE TABLE Autorizador_Tarjeta_Operacion (
    Tarjeta_Operacion_Nombre varchar(255) NULL,
    Tarjeta_Operacion_Activo bit NULL,
    Tarjeta_Operacion_Fec_Actualizacion datetime NULL,
    Emp_Id int NULL,
    Autorizador_Id int NULL,
    Tarjeta_Operacion_Id varchar(255) NULL,
    Tarjeta_Operacion_Orden int NULL,
    Tarjeta_Operacion_Ejecucion_Automatica bit NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TAutorizadorTarjetaRespuesta.vb:33
CREATE TABLE Autorizador_Tarjeta_Respuesta (
    Emp_id int NULL,
    Autorizador_Id int NULL,
    Tarjeta_Respuesta_id varchar(255) NULL,
    Tarjeta_Respuesta_Nombre varchar(255) NULL,
    Tarjeta_Respuesta_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTarjeta.vb:374
CREATE TABLE Autorizador_X_Caja (
    Emp_Id int NULL,
    Autorizador_Id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    AxC_Caja_Terminal varchar(255) NULL,
    Tarjeta_Operacion_Id varchar(255) NULL,
    AxC_Caja_Codigo varchar(255) NULL,
    AxC_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTarjeta.vb:317
CREATE TABLE Autorizador_x_Sucursal (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Autorizador_Id int NULL,
    AxS_Sucursal_Codigo varchar(255) NULL,
    AxS_Fec_Actualizacion datetime NULL,
    AxS_NumeroSession varchar(255) NULL,
    AxS_VerificadorActivo bit NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TBitacoraPrecios.vb:156
CREATE TABLE AXS_Bitacora_Precio_Detalle (
    Suc_Id int NULL,
    Emp_Id int NULL,
    Bitacora_Id bigint NULL,
    Articulo_Id varchar(255) NULL,
    Detalle_Id int NULL,
    Articulo_Margen float NULL,
    Articulo_Precio float NULL,
    Articulo_Precio1_Ant float NULL,
    Articulo_Precio2_Ant float NULL,
    Articulo_Precio3_Ant float NULL,
    Articulo_Precio4_Ant float NULL,
    Articulo_Precio5_Ant float NULL,
    Articulo_Precio6_Ant float NULL,
    Articulo_Precio1 float NULL,
    Articulo_Precio2 float NULL,
    Articulo_Precio3 float NULL,
    Articulo_Precio4 float NULL,
    Articulo_Precio5 float NULL,
    Articulo_Precio6 float NULL,
    Articulo_Margen1_Ant float NULL,
    Articulo_Margen2_Ant float NULL,
    Articulo_Margen3_Ant float NULL,
    Articulo_Margen4_Ant float NULL,
    Articulo_Margen5_Ant float NULL,
    Articulo_Margen6_Ant float NULL,
    Articulo_Margen1 float NULL,
    Articulo_Margen2 float NULL,
    Articulo_Margen3 float NULL,
    Articulo_Margen4 float NULL,
    Articulo_Margen5 float NULL,
    Articulo_Margen6 float NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TBitacoraPrecios.vb:59
CREATE TABLE AXS_Bitacora_Precio_Encabezado (
    Emp_Id int NULL,
    Bitacora_Id bigint NULL,
    Usuario_Id bigint NULL,
    Bitacora_Fecha datetime NULL,
    Bitacora_XML varchar(255) NULL,
    Bitacora_Estado varchar(255) NULL,
    Bitacora_Fecha_Reversion datetime NULL,
    Bitacora_Usuario_Reversion int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TBancoCuentaDeposito.vb:60
CREATE TABLE Banco_Cuenta_Deposito (
    Emp_Id int NULL,
    Banco_id int NULL,
    Cuenta_Id int NULL,
    Cuenta_Nombre varchar(255) NULL,
    Cuenta_Nombre_Comercial varchar(255) NULL,
    Cuenta_Cedula_Juridica varchar(255) NULL,
    Cuenta_Numero varchar(255) NULL,
    Cuenta_Numero_Cuenta_Cliente varchar(255) NULL,
    Cuenta_Numero_IBAN varchar(255) NULL,
    Codigo_Interfaz varchar(255) NULL,
    Cuenta_Activa bit NULL,
    Cuenta_Fec_Actualizacion datetime NULL,
    Banco_Nombre varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TBitacoraImpresionMovil.vb:169
CREATE TABLE Bitacora_Consulta_Articulo_Movil (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Tipo_Registro varchar(255) NULL,
    Bitacora_Fecha_Registra datetime NULL,
    Bitacora_Usuario_Login varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TBitacoraImpresionMovil.vb:32
CREATE TABLE Bitacora_Despacho_Factura (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Factura_Id varchar(255) NULL,
    Centro_Id int NULL,
    Bitacora_Resultado bit NULL,
    Bitacora_Descripcion varchar(255) NULL,
    Bitacora_Fecha_Crea datetime NULL,
    Bitacora_Usuario_Crea int NULL,
    TipoDoc_Id int NULL,
    Caja_Id int NULL,
    Tipo_Factura_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TBitacoraGeneral.vb:34
CREATE TABLE Bitacora_General (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Caja_Id int NULL,
    TipoDoc_Id int NULL,
    Documento_Id bigint NULL,
    Usuario_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Bitacora_Tipo varchar(255) NULL,
    Bitacora_Fecha datetime NULL,
    Bitacora_Dato1 varchar(255) NULL,
    Bitacora_Dato2 varchar(255) NULL,
    Bitacora_Dato3 varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TBitacoraProceso.vb:31
CREATE TABLE Bitacora_Proceso (
    Modulo_Id int NULL,
    Menu_Id int NULL,
    Menu_Nombre varchar(255) NULL,
    Usuario_Id int NULL,
    Bitacora_Fecha datetime NULL,
    Bitacora_XML varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCadenaImagen.vb:28
CREATE TABLE Cadena_Imagen (
    Emp_Id int NULL,
    Cadena_Id int NULL,
    Imagen_Path varchar(255) NULL,
    Imagen_Fec_Actualizacion datetime NULL,
    Imagen_Id bigint NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTarjeta_Cuenta_Conta.vb:43
CREATE TABLE Cadena_Tarjeta_Cuenta_Conta (
    Tarjeta_Cuenta_Conta varchar(255) NULL,
    Tarjeta_Cuenta_Nombre varchar(255) NULL,
    Tarjeta_Fecha_Modifica datetime NULL,
    Tarjeta_Usuario_Modifica bigint NULL,
    Tarjeta_Fec_Actualizacion datetime NULL,
    Emp_id int NULL,
    Cadena_id int NULL,
    Tarjeta_id int NULL,
    Tarjeta_Fecha_Crea datetime NULL,
    Tarjeta_Usuario_Crea bigint NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCajaAutonoma.vb:28
CREATE TABLE Caja_Autonoma (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Autorizador_Id int NULL,
    Tarjeta_Operacion_Id varchar(255) NULL,
    Tarjeta_Id int NULL,
    Usuario_Id int NULL,
    Usuario_Password varchar(255) NULL,
    Caja_Autonoma_Facturacion_Pago varchar(255) NULL,
    Caja_Autonoma_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCampoCustom.vb:46
CREATE TABLE Campo_Custom (
    Emp_Id int NULL,
    Tabla_Id int NULL,
    Campo_Id int NULL,
    Campo_Nombre varchar(255) NULL,
    Campo_Tipo int NULL,
    Campo_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCampoCustom.vb:405
CREATE TABLE Campo_Custom_Predefinido (
    Tabla_Id int NULL,
    Campo_Id int NULL,
    Predefinido_Id int NULL,
    Predefinido_Nombre varchar(255) NULL,
    Emp_Id int NULL,
    Predefinido_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCaracteristicaGrupo.vb:28
CREATE TABLE Caracteristica_Grupo (
    Emp_Id int NULL,
    CaracterGrupo_Nombre varchar(255) NULL,
    CaracterGrupo_Orden int NULL,
    Usuario_Id int NULL,
    Fecha_Ultima_Actualizacion datetime NULL,
    CaracterGrupo_Id int IDENTITY(1,1) NOT NULL,
    CaracterGrupo_Imagen varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCaracteristicaSubGrupo.vb:37
CREATE TABLE Caracteristica_SubGrupo (
    CaracterGrupo_Id int NULL,
    CaracterSubGrupo_Nombre varchar(255) NULL,
    CaracterSubGrupo_Descripcion varchar(255) NULL,
    CaracterSubGrupo_ElegirMultiple bit NULL,
    CaracterSubGrupo_Orden int NULL,
    Usuario_Id int NULL,
    Fecha_Ultima_Actualizacion datetime NULL,
    CaracterSubGrupo_Id int IDENTITY(1,1) NOT NULL,
    CaracterSubGrupo_Imagen varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCaracteristicaSubGrupoDetalle.vb:31
CREATE TABLE Caracteristica_SubGrupo_Detalle (
    CaracterSubGrupo_Id int NULL,
    CaracterSubGrupoDet_Nombre varchar(255) NULL,
    CaracterSubGrupoDet_Descripcion varchar(255) NULL,
    CaracterSubGrupoDet_Orden int NULL,
    Usuario_Id int NULL,
    Fecha_Ultima_Actualizacion datetime NULL,
    CaracterSubGrupoDet_Id int IDENTITY(1,1) NOT NULL,
    CaracterSubGrupoDet_Imagen varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCaracteristicaXArticulo.vb:65
CREATE TABLE Caracteristica_x_Articulo (
    Articulo_Id varchar(255) NULL,
    CaracterSubGrupoDet_Id int NULL,
    Emp_Id int NULL,
    Usuario_Id int NULL,
    Fecha_Ultima_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCargaXTabla.16.vb:354
CREATE TABLE Carga_Masiva_Precio_Detalle (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Precios_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Detalle_Precio1 float NULL,
    Detalle_Precio2 float NULL,
    Detalle_Precio3 float NULL,
    Detalle_Precio4 float NULL,
    Detalle_Precio5 float NULL,
    Detalle_Precio6 float NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCargaXTabla.16.vb:329
CREATE TABLE Carga_Masiva_Precio_Encabezado (
    Precios_Id int IDENTITY(1,1) NOT NULL,
    Emp_Id int NULL,
    Usuario_Id int NULL,
    Carga_Masiva_Fecha datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCategoriaArticuloEcommerce.vb:38
CREATE TABLE Categoria_Articulo_Ecommerce (
    Emp_Id int NULL,
    Categoria_Id int NULL,
    Categoria_Nombre varchar(255) NULL,
    Categoria_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCediTipoInterfaz.vb:33
CREATE TABLE CEDI_Tipo_Interfaz (
    Emp_Id int NULL,
    Interfaz_Nombre varchar(255) NULL,
    Interfaz_Id varchar(255) NULL,
    Interfaz_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCentroDespacho.vb:47
CREATE TABLE Centro_Despacho (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Centro_Id bigint NULL,
    Centro_Nombre varchar(255) NULL,
    Centro_Responsable varchar(255) NULL,
    Centro_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCentroDespacho.vb:255
CREATE TABLE Centro_Despacho_Bodega (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Centro_Id bigint NULL,
    Bodega_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TSincronizacionTablas.vb:190
CREATE TABLE Chat_Sincroniza_Tablas (
    Error_Mensaje varchar(255) NULL,
    Tabla_Origen_Nombre varchar(255) NULL,
    Tabla_Orden int NULL,
    Tabla_Origen_Llaves varchar(255) NULL,
    Tabla_Origen_Filtro varchar(255) NULL,
    Tabla_Maximo varchar(255) NULL,
    Tabla_Nombre_Consecutivo varchar(255) NULL,
    Tabla_Join1_Nombre varchar(255) NULL,
    Tabla_Join1_Llaves varchar(255) NULL,
    Tabla_Join1_Filtro varchar(255) NULL,
    Tabla_Join2_Nombre varchar(255) NULL,
    Tabla_Join2_Llaves varchar(255) NULL,
    Tabla_Join2_Filtro varchar(255) NULL,
    Tabla_Destino_Nombre varchar(255) NULL,
    Tabla_Destino_Delete varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TSincronizacionTablas.vb:387
CREATE TABLE Chat_Sincroniza_Tablas_Sucursal (
    Tabla_Fec_Sincroniza datetime NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Tabla_Nombre varchar(255) NULL,
    Tabla_Consecutivo varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TClienteFrecuenteCanje.vb:90
CREATE TABLE Cliente_Frecuente_Canje (
    Emp_Id int NULL,
    CF_Id int NULL,
    Articulo_Canje_Id varchar(255) NULL,
    Articulo_Canje_Puntos int NULL,
    Articulo_Canje_Monto float NULL,
    Articulo_Canje_Disponible bit NULL,
    CF_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCFTarjetaActiva.vb:60
CREATE TABLE Cliente_Frecuente_Tarjeta_Activa (
    Emp_Id int NULL,
    CF_Tarjeta_Id varchar(255) NULL,
    CF_Tarjeta_Descripcion varchar(255) NULL,
    CF_Tarjeta_Fecha_Activacion datetime NULL,
    CF_Tarjeta_Desde bigint NULL,
    CF_Tarjeta_Hasta bigint NULL,
    CF_Tarjeta_Fec_Actualizacion datetime NULL,
    CF_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TClienteTipoObservacion.vb:29
CREATE TABLE Cliente_Tipo_Observacion (
    Emp_Id int NULL,
    Cliente_Id int NULL,
    Tipo_Id int NULL,
    Cliente_Tipo_Obser_Tipo varchar(255) NULL,
    GrupoObs_Id int NULL,
    Cliente_Tipo_Obser_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TClienteXArticulo.vb:35
CREATE TABLE Cliente_X_Articulo (
    Emp_Id int NULL,
    Cliente_Id int NULL,
    Articulo_Id varchar(255) NULL,
    CxA_Estado varchar(255) NULL,
    CxA_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCodigoArea.vb:50
CREATE TABLE Codigo_Area (
    Emp_Id int NULL,
    Codigo_Id int NULL,
    Codigo_Nombre_Pais varchar(255) NULL,
    Codigo_Defecto bit NULL,
    Codigo_Fecha_Actualizacion datetime NULL,
    Codigo_Activo bit NULL,
    Codigo_Usuario_Modifica int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCodigosDepartamentosGT.vb:35
CREATE TABLE Codigos_Departamentos_GT (
    Dpto_id int NULL,
    Dpto_CantMunicipios varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TComision.vb:92
CREATE TABLE COMI_Comision_X_Sucursal (
    Emp_id int NULL,
    Comision_id int NULL,
    Suc_id int NULL,
    Comision_Fec_Actualizacion datetime NULL,
    Comision_Rango_Minimo float NULL,
    Comision_Rango_Maximo float NULL,
    Porcentaje float NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TComision.vb:98
CREATE TABLE COMI_Comision_X_Vendedor (
    Emp_id int NULL,
    Comision_id int NULL,
    Suc_id int NULL,
    Vendedor_Id int NULL,
    Porcentaje_Contado float NULL,
    Porcentaje_Credito float NULL,
    Vendedor_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TComisionRango.vb:60
CREATE TABLE Comision_Rango (
    Emp_Id int NULL,
    Rango_Id int NULL,
    Comision_Valor_Incial float NULL,
    Comision_Valor_Final float NULL,
    Comision_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TComisionRango.vb:277
CREATE TABLE Comision_Utilidad (
    Emp_Id int NULL,
    Rango_Id int NULL,
    Categoria_Id int NULL,
    Comision_Porcentaje float NULL,
    Comision_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCompetidor.vb:37
CREATE TABLE Competidor (
    Emp_Id int NULL,
    Competidor_Id int NULL,
    Competidor_Nombre varchar(255) NULL,
    Competidor_Activo varchar(255) NULL,
    Competidor_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TConvenio.vb:40
CREATE TABLE Convenio (
    Emp_Id int NULL,
    Convenio_Nombre varchar(255) NULL,
    Convenio_Activo bit NULL,
    Usuario_Id int NULL,
    GrupoObs_Id int NULL,
    Convenio_Porc_Copago float NULL,
    Convenio_Imprime_Ticket bit NULL,
    Convenio_Solicita_Copago_PV bit NULL,
    Convenio_Fecha_Inicia datetime NULL,
    Convenio_Fecha_Finaliza datetime NULL,
    Convenio_Solicita_Cuotas bit NULL,
    Convenio_Monto_Minimo float NULL,
    Convenio_Cantidad_Maxima_Cuotas int NULL,
    Convenio_Valida_Maximo_Afiliado bit NULL,
    Convenio_Digita_Afiliado bit NULL,
    Convenio_Requiere_Articulo bit NULL,
    Convenio_Permite_Exceder_Monto_Mensual bit NULL,
    Convenio_Fec_Actualizacion datetime NULL,
    Convenio_Copago_Desc_Financiero bit NULL,
    Convenio_Acumula_Monedero bit NULL,
    Convenio_Formula_Copago int NULL,
    Convenio_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCargaXTabla.2.vb:191
CREATE TABLE Convenio_x_Articulo (
    Convenio_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Usuario_Id int NULL,
    ArticuloCon_Fec_Actualizacion datetime NULL,
    Aseguradora_Poliza_Articulo_Id varchar(50) NULL,
    Convenio_x_Articulo_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TConvenioXCadena.vb:26
CREATE TABLE Convenio_x_Cadena (
    Convenio_Id int NULL,
    Cadena_Id int NULL,
    Cliente_Id int NULL,
    Usuario_Id int NULL,
    Convenio_Fec_Actualizacion datetime NULL,
    Convenio_x_Cadena_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCredomaticBitacora.vb:36
CREATE TABLE Credomatic_Bitacora_DLL (
    Autorizador_Id int NULL,
    Operacion_Id int NULL,
    IpAddress varchar(255) NULL,
    Usuario_Id int NULL,
    Type varchar(255) NULL,
    Time varchar(255) NULL,
    NumberCard varchar(255) NULL,
    Amount decimal(18,4) NULL,
    Order_Id varchar(255) NULL,
    Transaction_Id bigint NULL,
    Estado varchar(255) NULL,
    Bitacora_Fec_Actualizacion datetime NULL,
    Hash varchar(255) NULL,
    Response int NULL,
    Response_Text varchar(255) NULL,
    Response_Code int NULL,
    Auth_Code varchar(255) NULL,
    Transaction_Identifier varchar(255) NULL,
    Approved bit NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TArticulo.18.vb:36
CREATE TABLE CU_Cola_Articulo (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Cola_Insertar bit NULL,
    Cola_Activo bit NULL,
    Cola_Margen1 float NULL,
    Cola_Margen2 float NULL,
    Cola_Margen3 float NULL,
    Cola_Margen4 float NULL,
    Cola_Margen5 float NULL,
    Cola_Margen6 float NULL,
    Cola_Precio1 float NULL,
    Cola_Precio2 float NULL,
    Cola_Precio3 float NULL,
    Cola_Precio4 float NULL,
    Cola_Precio5 float NULL,
    Cola_Precio6 float NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCargaXTabla.6.vb:88
CREATE TABLE CX_Tabla (
    Tabla_Nombre varchar(255) NULL,
    BD_id int NULL,
    Tabla_id int NULL,
    Tabla_Llave varchar(255) NULL,
    Tabla_Orden int NULL,
    Tabla_Descripcion varchar(255) NULL,
    Tabla_Hoja_XLS varchar(255) NULL,
    Tabla_Cargar bit NULL,
    Tabla_Conjunto int NULL,
    Tabla_Inactiva_Identity bit NULL,
    Tabla_Titulo varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCargaXTabla.6.vb:84
CREATE TABLE cx_Tabla_columna (
    columna_nombre_tabla varchar(255) NULL,
    columna_tipo varchar(255) NULL,
    columna_largo varchar(255) NULL,
    columna_valorxdefecto varchar(255) NULL,
    bd_id int NULL,
    tabla_id int NULL,
    columna_cargar varchar(255) NULL,
    columna_orden varchar(255) NULL,
    Columna_Nombre_XLS varchar(255) NULL,
    Columna_Descripcion varchar(255) NULL,
    Columna_Tipo_Usuario varchar(255) NULL,
    Columna_Validar_Contenido varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCargaXTabla.20.vb:27
CREATE TABLE CX_Tabla_Dependencia (
    Tabla_Dep_Nombre varchar(255) NULL,
    Tabla_Dep_LLave varchar(255) NULL,
    BD_id int NULL,
    Tabla_id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TDataMatrix.vb:353
CREATE TABLE Datamatrix_Transito (
    Datamatrix_Fecha_Vence datetime NULL,
    Articulo_Id varchar(255) NULL,
    Datamatrix_Lote varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TDataMatrix.vb:347
CREATE TABLE Datamatrix_Trazabilidad (
    Lote_Fecha_Vence datetime NULL,
    Articulo_Id varchar(255) NULL,
    Lote_Id varchar(50) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TDiagnostico.vb:44
CREATE TABLE Diagnostico (
    Emp_id int NULL,
    Diagnostico_Id varchar(255) NULL,
    Diagnostico_Nombre varchar(255) NULL,
    Diagnostico_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TErrorMsg.vb:30
CREATE TABLE Error_Msg (
    Error_MSG varchar(255) NULL,
    Error_Fecha datetime NULL,
    Error_Tipo varchar(255) NULL,
    Modulo_id int NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Error_Maquina varchar(255) NULL,
    Error_id bigint IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TEvento.vb:58
CREATE TABLE Evento_Encabezado (
    Emp_id int NULL,
    Evento_id bigint NULL,
    Evento_Tipo_id int NULL,
    Cliente_id bigint NULL,
    Evento_Cliente_Nombre varchar(255) NULL,
    Evento_Cliente_Identificacion varchar(255) NULL,
    Evento_Descripcion varchar(255) NULL,
    Evento_Cliente_Email varchar(255) NULL,
    Evento_Cliente_Telefono_Movil varchar(255) NULL,
    Evento_Cliente_Telefono_Casa varchar(255) NULL,
    Evento_Cliente_Telefono_Fax varchar(255) NULL,
    Evento_Cliente_Telefono_Trabajo varchar(255) NULL,
    Evento_Cliente_Telefono_Trabajo_Ext varchar(255) NULL,
    Evento_Fecha datetime NULL,
    Evento_Estado varchar(255) NULL,
    Suc_id_Crea int NULL,
    Usuario_id_Crea int NULL,
    Evento_Fecha_Creacion datetime NULL,
    Suc_id_Actualiza int NULL,
    Usuario_id_Actualiza int NULL,
    Evento_Fecha_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TEventoTipo.vb:32
CREATE TABLE Evento_Tipo (
    Emp_id int NULL,
    Evento_Tipo_Id int NULL,
    Evento_Nombre varchar(255) NULL,
    Fecha_Ultima_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TSucursal.14.vb:142
CREATE TABLE Exp_Control_Monitoreo (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Monitoreo int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TFacturaObservacionArchivo.vb:45
CREATE TABLE Factura_Observacion_Archivo (
    Emp_Id int NULL,
    Archivo_Orden int NULL,
    Archivo_Tipo int NULL,
    Archivo_Valor varchar(255) NULL,
    Archivo_Tamano int NULL,
    Archivo_Fec_Actualizacion datetime NULL,
    Observ_Archivo_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TClienteTipoObservacion.vb:146
CREATE TABLE Factura_Observacion_Grupo (
    GrupoObs_Id int NULL,
    GrupoObs_Nombre varchar(255) NULL,
    Emp_Id int NULL,
    GrupoObs_Preventa bit NULL,
    GrupoObs_Tipo varchar(255) NULL,
    GrupoObs_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TObservacionXGrupos.vb:58
CREATE TABLE Factura_Observacion_x_Grupo (
    GrupoObs_Fec_Actualizacion datetime NULL,
    Emp_Id int NULL,
    Observ_Id int NULL,
    GrupoObs_Id int NULL,
    Consecutivo int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TFEActividadEconomica.vb:27
CREATE TABLE FE_Actividad_Economica (
    Emp_Id int NULL,
    Actividad_Id varchar(255) NULL,
    Actividad_Nombre varchar(255) NULL,
    Consecutivo int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TDataMatrix.vb:274
CREATE TABLE Formato_DataMatrix_Detalle (
    Id_Formato int NULL,
    Identificador varchar(255) NULL,
    Contenido varchar(255) NULL,
    Cantidad_Caracteres int NULL,
    Orden int NULL,
    Rellenar_Ceros_Izquierda bit NULL,
    Cantidad_Caracteres_Exacta bit NULL,
    Identificador_Siguiente varchar(255) NULL,
    Emp_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TDataMatrix.vb:122
CREATE TABLE Formato_DataMatrix_Encabezado (
    Id_Formato int NULL,
    Descripcion_Formato varchar(255) NULL,
    Formato_Interno bit NULL,
    Emp_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TFormatoIdentificacion.vb:58
CREATE TABLE formato_identificacion (
    Emp_id int NULL,
    Formato_id int NULL,
    Formato_Nombre varchar(255) NULL,
    Formato_Codigo_Interfaz varchar(255) NULL,
    Formato_Dato varchar(255) NULL,
    Formato_Extranjero bit NULL,
    Formato_Fec_Actualiza datetime NULL,
    Formato_Validar_API varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TImpuesto.vb:403
CREATE TABLE Gasto_Impuesto (
    Emp_Id int NULL,
    Impuesto_Id int NULL,
    Gasto_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TGLN.vb:45
CREATE TABLE GLN (
    Emp_Id int NULL,
    GLN_Id varchar(255) NULL,
    Nivel1_Id int NULL,
    Nivel2_Id int NULL,
    Nivel3_Id int NULL,
    GLN_Descripcion varchar(255) NULL,
    GLN_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TImagenFS.vb:61
CREATE TABLE Imagen_FS (
    Id int IDENTITY(1,1) NOT NULL,
    Consecutivo int NULL,
    Emp_Id int NULL,
    Usuario_Id int NULL,
    Imagen varbinary(max) NULL,
    Fecha datetime NULL,
    Nombre varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCaja.vb:455
CREATE TABLE Inv_Bitacora_Cambio_Num_Factura (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Bitacora_Id bigint NULL,
    Bitacora_Fecha datetime NULL,
    Usuario_Id int NULL,
    Bitacora_Numero_Original varchar(255) NULL,
    Bitacora_Numero_Cambio bigint NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TEmpaque.vb:425
CREATE TABLE Inv_Cola_Empaque (
    Emp_Id int NULL,
    Empaque_Codigo varchar(255) NULL,
    Suc_Origen int NULL,
    Suc_Destino int NULL,
    Documento varchar(255) NULL,
    SubDocumento varchar(255) NULL,
    Tipo_Documento int NULL,
    Estado varchar(255) NULL,
    Cola_Fecha datetime NULL,
    Usuario_Id_Aplica int NULL,
    Comentario varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TConteoDiasNoContar.vb:36
CREATE TABLE Inv_Conteo_DiasNoContar (
    Emp_id int NULL,
    NoCont_Dia int NULL,
    NoCont_Mes int NULL,
    Mes int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TEmpaque.vb:338
CREATE TABLE Inv_Despacho_Detalle_Empaque (
    Pedido_Id int NULL,
    Emp_Id int NULL,
    CEDI_Id int NULL,
    Suc_Id int NULL,
    SubPedido_Id bigint NULL,
    Empaque_Codigo varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TImpresor_PickinList.vb:32
CREATE TABLE Inv_Impresor_PickinList (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Impresor_Id int NULL,
    Impresor_Nombre varchar(255) NULL,
    Impresor_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TArchivo.vb:273
CREATE TABLE Inv_Pedido_Web_Detalle (
    Emp_Id int NULL,
    PedidoWeb_id bigint NULL,
    Suc_Id int NULL,
    Detalle_id int NULL,
    Articulo_Id varchar(255) NULL,
    Detalle_Cantidad float NULL,
    Detalle_Fec_Transaccion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TKiosco.vb:51
CREATE TABLE Kiosco (
    Kiosco_Id int NULL,
    Kiosco_Nombre varchar(255) NULL,
    Kiosco_Tipo_Id int NULL,
    Kiosco_Fecha_Ult_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TKiosco.vb:304
CREATE TABLE Kiosco_Imagenes (
    Kiosco_Id int NULL,
    Imagen_Path varchar(255) NULL,
    Imagen_Activa bit NULL,
    Imagen_Uso varchar(255) NULL,
    Imagen_Fec_Actualizacion datetime NULL,
    Imagen_Id bigint NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTipoKiosco.vb:39
CREATE TABLE Kiosco_Tipo (
    Kiosco_Tipo_Nombre varchar(255) NULL,
    Kiosco_Tipo_Fecha_Ult_Actualizacion datetime NULL,
    Kiosco_Tipo_Id int NULL,
    Emp_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TKiosco.vb:326
CREATE TABLE Kiosco_Video_FS (
    Kiosco_Id int NULL,
    Id int NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Video varbinary(max) NULL,
    Video_Nombre varchar(255) NULL,
    Video_Fec_Actualizacion datetime NULL,
    Video_Duracion int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TKiosco.vb:348
CREATE TABLE Kiosco_x_Sucursal (
    Kiosco_Id int NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Kiosko_Fec_Ult_Actualizacion datetime NULL,
    Kiosco_Terminal varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TSucursal.8.vb:196
CREATE TABLE LDCOM_Alerta_x_Sucursal (
    Emp_Id int NULL,
    Suc_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TLDControlDBLocal.vb:39
CREATE TABLE LDControlDBLocal (
    Control_Id int NULL,
    Control_Version int NULL,
    Control_Orden int NULL,
    Control_SQL varchar(255) NULL,
    Emp_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TLDControlDBLocal.vb:198
CREATE TABLE LDControlDBLocalAutomatico (
    Control_Id int NULL,
    Consecutivo int NULL,
    Script varchar(255) NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TMarcaComercialxCadena.vb:36
CREATE TABLE Marca_Comercial_x_Cadena (
    Marca_Comercial_Id int NULL,
    Cadena_Id int NULL,
    Cliente_Id int NULL,
    Usuario_Id int NULL,
    Fec_Actualizacion datetime NULL,
    Marca_Comercial_x_Cadena_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TMarcaComercialxSucursal.vb:123
CREATE TABLE Marca_Comercial_x_Sucursal (
    Marca_Comercial_x_Sucursal_Id bigint IDENTITY(1,1) NOT NULL,
    Marca_Comercial_Id bigint NULL,
    Suc_Id int NULL,
    Marca_Principal bit NULL,
    Marca_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TMonederoCobroAdministrativo.vb:335
CREATE TABLE Monedero_Cobro_Administrativo_Detalle (
    Emp_Id int NULL,
    Monedero_Id int NULL,
    Cobro_Id int NULL,
    Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TMonederoXCadena.vb:31
CREATE TABLE Monedero_Plan_x_Cadena (
    Monedero_Id int NULL,
    Cadena_Id int NULL,
    Cliente_Id int NULL,
    Usuario_Id int NULL,
    Fec_Actualizacion datetime NULL,
    Aseguradora_Id int NULL,
    Monedero_Plan_x_Cadena_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TMonederoTarjetaActiva.vb:27
CREATE TABLE Monedero_Tarjetas_Activas (
    Emp_Id int NULL,
    MonederoAct_Id int NULL,
    MonederoAct_Desc varchar(255) NULL,
    MonederoAct_Ingreso datetime NULL,
    MonederoAct_Desde int NULL,
    MonederoAct_Hasta int NULL,
    MonederoAct_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TMonederoTarjeta.vb:878
CREATE TABLE Monedero_Tarjetas_Mov_Histo_Temporal (
    Mov_Acumula float NULL,
    Emp_Id int NULL,
    MonederoTarj_Id varchar(255) NULL,
    Factura_Fecha_Doc_Origen datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TMonederoWSBitacora.vb:35
CREATE TABLE Monedero_WS_Bitacora (
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Documento_Id int NULL,
    Documento_Tipo varchar(255) NULL,
    Detalle_Id int NULL,
    MonederoTarj_id varchar(255) NULL,
    Monedero_WS_Fecha datetime NULL,
    Monedero_WS_Consecutivo varchar(255) NULL,
    Monedero_WS_Estado varchar(255) NULL,
    Monedero_WS_Respuesta_Fecha datetime NULL,
    Monedero_WS_Respuesta varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TNauca_x_Pais.vb:34
CREATE TABLE Nauca_x_Pais (
    Emp_Id int NULL,
    Nauca_Id varchar(255) NULL,
    Pais_Id varchar(255) NULL,
    Nauca_DAI float NULL,
    Nauca_Selectivo float NULL,
    Nauca_Ley6946 float NULL,
    Nauca_IDA float NULL,
    Nauca_IFAM float NULL,
    Nauca_Especifico float NULL,
    Nauca_Otro float NULL,
    Nauca_Ganancia_Estimada float NULL,
    Nauca_Sobretasa float NULL,
    Nauca_Venta float NULL,
    Nauca_Fec_Actualizacion datetime NULL,
    Usuario_id int NULL,
    Nauca_Nombre varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TNivel4.vb:29
CREATE TABLE Nivel4 (
    Emp_id int NULL,
    Nivel1_id int NULL,
    Nivel2_id int NULL,
    Nivel3_id int NULL,
    Nivel4_id int NULL,
    Nivel4_Nombre varchar(255) NULL,
    Nivel4_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TNoticias.vb:224
CREATE TABLE Noticias_x_Sucursal (
    Emp_id int NULL,
    Suc_Id int NULL,
    Noticias_id bigint NULL,
    NxS_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TObservacionGrupoEncabezado.vb:32
CREATE TABLE Observacion_Grupo_Encabezado (
    Emp_Id int NULL,
    Grupo_Observ_Id int NULL,
    Grupo_Observ_Nombre varchar(255) NULL,
    Grupo_Observ_Receta bit NULL,
    Grupo_Observ_Imprimir_Venta bit NULL,
    Grupo_Observ_Agregar_PV bit NULL,
    Grupo_Observ_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TKiosco.vb:282
CREATE TABLE Parametro_Kiosco (
    Kiosco_Id int NULL,
    Parametro_Nombre varchar(255) NULL,
    Parametro_Valor varchar(255) NULL,
    Parametro_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TMonederoPlanCriterio.vb:36
CREATE TABLE Plan_Monedero_Criterio (
    Emp_Id int NULL,
    Monedero_Criterio_Id int NULL,
    Monedero_Criterio_Nombre varchar(255) NULL,
    Monedero_Criterio_Tipo int NULL,
    Monedero_Criterio_Prioridad int NULL,
    Monedero_Criterio_Valor float NULL,
    Monedero_Criterio_Periodo int NULL,
    Monedero_Criterio_Plan int NULL,
    Monedero_Criterio_Activo bit NULL,
    Monedero_Criterio_Fecha_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TSucursal.3.vb:68
CREATE TABLE Precio_Futuro_Det_Sucursal (
    Emp_Id int NULL,
    Suc_Id int NULL,
    PF_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/Tpreguntas.vb:274
CREATE TABLE Preguntas_x_Sucursal (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Pregunta_Id int NULL,
    PxS_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TArchivo.vb:209
CREATE TABLE pritarix_Archivo_Encabezado (
    Emp_Id int NULL,
    PedidoWeb_id bigint NULL,
    Suc_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TPromocionPatrocinadorCupon.vb:51
CREATE TABLE Promocion_Patrocinador_Cupon (
    Emp_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Monto_Cupon float NULL,
    Promocion_Monto_Genera_Cupon float NULL,
    Promocion_Politica_Cupon int NULL,
    Promocion_Fecha_Inicio datetime NULL,
    Promocion_Fecha_Final datetime NULL,
    Promocion_Hora_Inicio datetime NULL,
    Promocion_Hora_Final datetime NULL,
    Promocion_Fecha_Limite datetime NULL,
    Promocion_Dia1 bit NULL,
    Promocion_Dia2 bit NULL,
    Promocion_Dia3 bit NULL,
    Promocion_Dia4 bit NULL,
    Promocion_Dia5 bit NULL,
    Promocion_Dia6 bit NULL,
    Promocion_Dia7 bit NULL,
    Promocion_Aplica_Venta_Monedero bit NULL,
    Promocion_Aplica_Tipo_Cliente bit NULL,
    Promocion_Aplica_Marca_Comercial bit NULL,
    Promocion_Acumula_Monedero_Redimir_Cupon bit NULL,
    Promocion_Monedero_Multiplica_Cupon bit NULL,
    Promocion_Factor_Multiplicador_Monedero float NULL,
    Promocion_Activa bit NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Promocion_Patrocinador_Cupon_Id int IDENTITY(1,1) NOT NULL,
    Promocion_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TPromocionPatrocinadorCupon.vb:927
CREATE TABLE Promocion_Patrocinador_Cupon_Articulo (
    Promocion_Patrocinador_Cupon_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Factor_Multiplicador float NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Promocion_Patrocinador_Cupon_Articulo_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TPromocionPatrocinadorCupon.2.vb:29
CREATE TABLE Promocion_Patrocinador_Cupon_Articulo_Canje (
    Promocion_Patrocinador_Cupon_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Monto_Maximo_Cupones float NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Promocion_Patrocinador_Cupon_Articulo_Canje_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TPromocionPatrocinadorCupon.vb:962
CREATE TABLE Promocion_Patrocinador_Cupon_Formato (
    Promocion_Patrocinador_Cupon_Id int NULL,
    Cupon_Encabezado varchar(255) NULL,
    Cupon_Seccion1 varchar(255) NULL,
    Cupon_Seccion2 varchar(255) NULL,
    Cupon_PiePagina varchar(255) NULL,
    Cupon_Imagen_Path varchar(255) NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Promocion_Patrocinador_Cupon_Formato_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TPromocionPatrocinadorCupon.vb:893
CREATE TABLE Promocion_Patrocinador_Cupon_Marca_Comercial (
    Promocion_Patrocinador_Cupon_Id int NULL,
    Marca_Comercial_Id int NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Promocion_Patrocinador_Cupon_Marca_Comercial_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TPromoPatrocinadorSucursal.vb:44
CREATE TABLE Promocion_Patrocinador_Cupon_Sucursal (
    Promocion_Patrocinador_Cupon_Id int NULL,
    Suc_Id int NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Promocion_Patrocinador_Cupon_Sucursal_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TPromocionPatrocinadorCupon.vb:859
CREATE TABLE Promocion_Patrocinador_Cupon_Tipo_Cliente (
    Promocion_Patrocinador_Cupon_Id int NULL,
    Tipo_Cliente_Id int NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Promocion_Patrocinador_Cupon_Tipo_Cliente_Id int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TProveedorAgenciaFtp.vb:47
CREATE TABLE Proveedor_Agencia_Ftp (
    Emp_Id int NULL,
    Prov_Id int NULL,
    Agencia_Id int NULL,
    Ftp_id varchar(255) NULL,
    Agencia_FTP_URL varchar(255) NULL,
    Agencia_FTP_Fec_Actualizacion datetime NULL,
    Agencia_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TArticuloXProveedor.3.vb:208
CREATE TABLE Proveedor_Agencia_x_Sucursal (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Prov_Id int NULL,
    Agencia_Id int NULL,
    PXS_Dias_Compra varchar(255) NULL,
    PXS_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TSucursal.14.vb:270
CREATE TABLE Proveedor_Cedi_x_Cadena (
    Emp_Id int NULL,
    Cedi_Id int NULL,
    Cadena_Id int NULL,
    Prov_Id int NULL,
    Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TProveedorClasificacion.vb:34
CREATE TABLE Proveedor_Clasificacion (
    Emp_Id int NULL,
    Clasificacion_Id int NULL,
    Clasificacion_Nombre varchar(255) NULL,
    Clasificacion_Porc_Percepcion float NULL,
    Clasificacion_Porc_Retencion float NULL,
    Clasificacion_Monto_Percepcion float NULL,
    Clasificacion_Monto_Retencion float NULL,
    Clasificacion_Es_Percepcion bit NULL,
    Clasificacion_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TProveedorDescuentoCalculo.vb:28
CREATE TABLE Proveedor_Descuento_Calculo (
    Calculo_Tipo varchar(255) NULL,
    Calculo_Aplica_Impuesto bit NULL,
    Calculo_Orden int NULL,
    Calculo_Fec_Actualizacion datetime NULL,
    Emp_Id int NULL,
    Prov_Id int NULL,
    DefDesc_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TProveedor_Formato_Archivo_Encabezado.vb:94
CREATE TABLE Proveedor_Formato_Archivo_Detalle (
    Emp_id int NULL,
    Formato_Archivo_Id int NULL,
    Formato_Archivo_EncaDeta varchar(255) NULL,
    Formato_Archivo_Codigo varchar(255) NULL,
    Formato_Archivo_Inicio varchar(255) NULL,
    Formato_Archivo_Largo varchar(255) NULL,
    Formato_Archivo_Tipo varchar(255) NULL,
    Formato_Archivo_Formato varchar(255) NULL,
    Formato_Archivo_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TProveedor_Formato_Archivo_Encabezado.vb:37
CREATE TABLE Proveedor_Formato_Archivo_Encabezado (
    Emp_Id int NULL,
    Formato_Archivo_Id int NULL,
    Formato_Archivo_Nombre varchar(255) NULL,
    Formato_Archivo_Formato varchar(255) NULL,
    Formato_Archivo_Tiene_Encabezado bit NULL,
    Formato_Archivo_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/Cat_Proveedor.Ftp.vb:32
CREATE TABLE Proveedor_Ftp (
    Emp_Id int NULL,
    Ftp_id int NULL,
    FTP_Nombre varchar(255) NULL,
    Ftp_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TAnalisisCajasOnLine.vb:26
CREATE TABLE PV_Analisis_Cajas_OnLine (
    Caja_id int NULL,
    Emp_id int NULL,
    Caja_Activa varchar(255) NULL,
    Cierre_Estado varchar(255) NULL,
    Suc_id int NULL,
    Cierre_id int NULL,
    Usuario_id int NULL,
    Cierre_Fecha_Apertura datetime NULL,
    Cierre_Fecha_Cierre datetime NULL,
    Fecha_Ultima_Sincronizacion datetime NULL,
    Bit_MacAddress varchar(255) NULL,
    Bit_IpAddress varchar(255) NULL,
    Bit_ComputerName varchar(255) NULL,
    Bit_Fecha datetime NULL,
    Bit_Cierre_id int NULL,
    Bit_Usuario_id int NULL,
    Estatus_Ultima_Sincronizacion varchar(255) NULL,
    Analisis_Fecha_Ejecucion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TPVBitacoraControlExpress.vb:35
CREATE TABLE PV_Bitacora_Control_Express (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Bitacora_Fecha datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TArticuloFavoritos.vb:55
CREATE TABLE PV_Favoritos_Articulos (
    Emp_Id int NULL,
    Categoria_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Articulo_Orden int NULL,
    Articulo_Fec_Actualizacion datetime NULL,
    Usuario_Id int NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TCategoriaFavoritos.vb:46
CREATE TABLE PV_Favoritos_Categorias (
    Emp_Id int NULL,
    Categoria_Id int NULL,
    Categoria_Orden int NULL,
    Categoria_Fec_Actualizacion datetime NULL,
    Usuario_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TFORMAT_DOC_ENCABEZADO.vb:204
CREATE TABLE Pv_Format_Doc_Detalle (
    Documento varchar(255) NULL,
    Datos varchar(255) NULL,
    X varchar(255) NULL,
    Y varchar(255) NULL,
    Font varchar(255) NULL,
    Size varchar(255) NULL,
    Align varchar(255) NULL,
    Incremento int NULL,
    Ignorar varchar(255) NULL,
    Imprimir_Contenido varchar(255) NULL,
    Contenido varchar(255) NULL,
    Campo_BD varchar(255) NULL,
    Formato varchar(255) NULL,
    Detalle int NULL,
    Longitud int NULL,
    Observ_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TFORMAT_DOC_ENCABEZADO.vb:35
CREATE TABLE Pv_Format_Doc_Encabezado (
    Documento varchar(255) NULL,
    Width int NULL,
    Height int NULL,
    Incremento int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TFormat_Ticket_Encabezado.vb:100
CREATE TABLE PV_Format_Ticket_Detalle (
    Formato_Id int NULL,
    Formato_Parte varchar(255) NULL,
    Formato_Linea int NULL,
    Formato_Nombre varchar(255) NULL,
    Formato_Codigo varchar(255) NULL,
    Formato_Formato varchar(255) NULL,
    Formato_Alineado varchar(255) NULL,
    Formato_Largo int NULL,
    Formato_Inicio int NULL,
    Formato_Minimo int NULL,
    Formato_Final int NULL,
    Formato_Maximo int NULL,
    Formato_Encabezado bit NULL,
    Formato_Evaluar varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TFormat_Ticket_Encabezado.vb:39
CREATE TABLE Pv_Format_Ticket_Encabezado (
    Formato_Id int NULL,
    Formato_Nombre varchar(255) NULL,
    Formato_Mostrar_SubTotal bit NULL,
    Formato_Mostrar_Impuesto bit NULL,
    Formato_Mostrar_Descuento bit NULL,
    Formato_Mostrar_Gasto bit NULL,
    Formato_Mostrar_Redondeo bit NULL,
    Formato_Mostrar_Servicios bit NULL,
    Formato_Desc_Imp_Post_Total bit NULL,
    Formato_Mostrar_Datos_Cliente bit NULL,
    Formato_Mostrar_Peso_Articulo bit NULL,
    Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTransferenciaBancaria.vb:41
CREATE TABLE PV_Transferencia_Bancaria_Control (
    Emp_Id int NULL,
    Transferencia_Estado varchar(255) NULL,
    Usuario_Id_Aplica int NULL,
    Transferencia_Fecha_Aplicacion datetime NULL,
    Usuario_Id_Rechaza int NULL,
    Transferencia_Fecha_Rechazo datetime NULL,
    Usuario_Id_Factura int NULL,
    Transferencia_Fecha_Facturacion datetime NULL,
    Consecutivo int NULL,
    Id uniqueidentifier NULL,
    Suc_Id int NULL,
    Venta_Id int NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Socio_Nombre varchar(255) NULL,
    Socio_Correo varchar(255) NULL,
    Socio_Telefono varchar(255) NULL,
    Banco_Id int NULL,
    Cuenta_Id int NULL,
    Cuenta_Numero varchar(255) NULL,
    Transferencia_Numero varchar(255) NULL,
    Moneda_Id int NULL,
    Transferencia_Total float NULL,
    Transferencia_Total_Moneda float NULL,
    Transferencia_Total_Tipo_Cambio float NULL,
    Transferencia_Comprobante varbinary(max) NULL,
    Transferencia_Fecha datetime NULL,
    TipoDoc_Id_Ref int NULL,
    Suc_Id_Ref int NULL,
    Caja_Id_Ref int NULL,
    Factura_Id_Ref int NULL,
    Cierre_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TRedondeoRangosVentas.vb:43
CREATE TABLE Rangos_Venta_Bajo_Costo (
    Emp_Id int NULL,
    Rango_Desde float NULL,
    Rango_Hasta float NULL,
    Porcentaje_Utilidad float NULL,
    Rango_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TRedondeoRangos.vb:38
CREATE TABLE Redondeo_Rangos (
    Emp_id int NULL,
    Redondeo_Desde float NULL,
    Redondeo_Hasta float NULL,
    Redondeo_Nivel int NULL,
    Redondeo_Fec_Actualizacion datetime NULL,
    Redondeo_Limite int NULL,
    Redondeo_Factor float NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TServicioExternoBitacoraActualizacion.vb:26
CREATE TABLE Servicio_Externo_Bitacora_Actualizacion (
    Emp_Id int NULL,
    Autorizador_Id int NULL,
    Servicio_Id int NULL,
    Proceso_Id int NULL,
    Proceso_Nombre varchar(255) NULL,
    Proceso_Estado varchar(255) NULL,
    Proceso_Mensaje varchar(255) NULL,
    Proceso_Fec_Insercion datetime NULL,
    Bitacora_Id bigint IDENTITY(1,1) NOT NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TServicioExternoComision.vb:41
CREATE TABLE Servicio_Externo_Comision (
    Emp_Id int NULL,
    Servicio_Id int NULL,
    Autorizador_Id int NULL,
    Comision_Id int NULL,
    Comision_Tipo int NULL,
    Comision_Monto_Minimo float NULL,
    Comision_Monto_Maximo float NULL,
    Comision_Porcentaje float NULL,
    Comision_Monto_Fijo float NULL,
    Comision_Nombre varchar(255) NULL,
    Comision_Porcentaje_Monto_Minimo float NULL,
    Comision_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TSubCategoriaProv.vb:39
CREATE TABLE SubCategoria_Proveedor (
    Emp_Id int NULL,
    Categoria_Id int NULL,
    SubCategoria_id int NULL,
    SubCategoria_Nombre varchar(255) NULL,
    SubCategoria_Prov_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TSucursal.14.vb:117
CREATE TABLE Sucursal_Min_Max (
    Emp_Id int NULL,
    Suc_Id int NULL,
    PV_Min float NULL,
    PV_Max float NULL,
    Rotacion_Dias bit NULL,
    Minimo float NULL,
    Maximo float NULL,
    SMM_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TSucursalResolucion.vb:45
CREATE TABLE Sucursal_Resolucion (
    Emp_Id int NULL,
    Suc_Id int NULL,
    SubDoc_Tipo_Consecutivo varchar(255) NULL,
    Detalle_Id int NULL,
    Serie_Id varchar(255) NULL,
    Resolucion_Id varchar(255) NULL,
    Resolucion_Fecha datetime NULL,
    Resolucion_Fec_Ingreso datetime NULL,
    Resolucion_Doc_Inicio int NULL,
    Resolucion_Doc_Final int NULL,
    Resolucion_Estado varchar(255) NULL,
    Resolucion_Fec_Vencimiento datetime NULL,
    Resolucion_Tipo_Comprobante_FE varchar(255) NULL,
    Usuario_id int NULL,
    Resolucion_Doc_Sig_Numero int NULL,
    Resolucion_Establecimiento int NULL,
    Resolucion_Punto_Emision int NULL,
    Fec_Ult_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTallerAsignacionTecnicoBitacora.vb:38
CREATE TABLE Taller_Asignacion_Tecnico_Bitacora (
    Emp_Id int NULL,
    Taller_Id int NULL,
    Reparacion_Id bigint NULL,
    Tecnico_Id bigint NULL,
    Asignacion_Id int NULL,
    Asignacion_Fecha datetime NULL,
    TATB_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTallerComentario.vb:34
CREATE TABLE Taller_Comentario (
    Emp_Id int NULL,
    Taller_Id int NULL,
    Reparacion_Id bigint NULL,
    Comentario_Id int NULL,
    Suc_Id int NULL,
    Usuario_Id int NULL,
    Tecnico_Id int NULL,
    Reparacion_Estado int NULL,
    Comentario_Fecha datetime NULL,
    Comentario_Descripcion varchar(255) NULL,
    Comentario_Importancia int NULL,
    TC_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTallerDesperfecto.vb:42
CREATE TABLE Taller_Desperfecto (
    Emp_Id int NULL,
    Categoria_Id int NULL,
    Subcategoria_Id int NULL,
    Marca_Id int NULL,
    Desperfecto_Id int NULL,
    Desperfecto_Nombre varchar(255) NULL,
    Desperfecto_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTallerDesperfectosXReparacion.vb:40
CREATE TABLE Taller_Desperfecto_x_Reparacion (
    Emp_Id int NULL,
    Taller_Id int NULL,
    Reparacion_Id bigint NULL,
    Categoria_Id int NULL,
    Subcategoria_Id int NULL,
    Marca_Id int NULL,
    Desperfecto_Id int NULL,
    TDxR_Fec_Actualizacion datetime NULL,
    Casa_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTallerEstado.vb:72
CREATE TABLE Taller_Reparacion_Estados (
    Estado_Id int NULL,
    Estado_Nombre varchar(255) NULL,
    Estado_Descripcion varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTallerRepuesto.vb:38
CREATE TABLE Taller_Reparacion_Repuesto (
    Emp_Id int NULL,
    Taller_Id int NULL,
    Reparacion_Id bigint NULL,
    Repuesto_Id bigint NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Usuario_Id int NULL,
    Tecnico_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Repuesto_Fecha datetime NULL,
    Repuesto_Cantidad bigint NULL,
    Repuesto_Estado varchar(255) NULL,
    Repuesto_Fec_Actualizacion datetime NULL,
    Repuesto_Fecha_Aplicado datetime NOT NULL DEFAULT '1900-01-01',
    Repuesto_Costo float NOT NULL DEFAULT 0,
    Repuesto_Descuento float NOT NULL DEFAULT 0,
    Repuesto_Impuesto float NOT NULL DEFAULT 0,
    Repuesto_Servicio float NOT NULL DEFAULT 0,
    Repuesto_Precio float NOT NULL DEFAULT 0,
    Caja_Id int NOT NULL DEFAULT 0,
    Factura_Id bigint NOT NULL DEFAULT 0,
    Mov_Id int NOT NULL DEFAULT 0
)
GO
-- 011_WELVAVEXCatalogos/src/TTallerTecnico.vb:33
CREATE TABLE Taller_Tecnico (
    Emp_Id int NULL,
    Tecnico_Id bigint NULL,
    Taller_Id int NULL,
    Tecnico_Nombre varchar(255) NULL,
    Tecnico_Estado int NULL,
    Tecnico_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTareaDefinicion.vb:32
CREATE TABLE Tarea_Definicion (
    Emp_id int NULL,
    Suc_id int NULL,
    Tarea_Id int NULL,
    Tarea_Nombre varchar(255) NULL,
    Tarea_Descripcion varchar(255) NULL,
    Tarea_Habilitar int NULL,
    Tarea_Tipo_Frecuencia int NULL,
    Tarea_Inicio_Incremento int NULL,
    Tarea_Incremento_Frecuencia int NULL,
    Tarea_Tipo_Periodicidad int NULL,
    Tarea_Arranque_Ejecucion_Unica datetime NULL,
    Tarea_Periodicidad_Recurrente int NULL,
    Tarea_Periodicidad_Tiempo int NULL,
    Tarea_Hora_Inicio_Recurrente datetime NULL,
    Tarea_Hora_Final_Recurrente datetime NULL,
    Tarea_Fec_Inicio datetime NULL,
    Tarea_Fec_Final datetime NULL,
    Tarea_Estatus varchar(255) NULL,
    Tarea_Ultima_Corrida datetime NULL,
    Tarea_Proxima_Corrida datetime NULL,
    Tarea_Sin_Fin bit NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTarjetaRango.vb:39
CREATE TABLE Tarjeta_Rango (
    Emp_Id int NULL,
    Tarjeta_Id int NULL,
    Rango_Inicial varchar(255) NULL,
    Rango_Final varchar(255) NULL,
    Tarjeta_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TTipoForma_Pago.vb:31
CREATE TABLE Tipo_Forma_Pago (
    Consecutivo bigint NULL,
    Tipo_Id int NULL,
    Tipo_Nombre varchar(255) NULL,
    Tipo_Fec_Actualizacion datetime NULL,
    Codigo_Interfaz varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TBodega.vb:494
CREATE TABLE Tipo_Mov_Sucursal_Bodega (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Tipo_Id int NULL,
    Tipo_Movimiento_Fec_Actualizacion datetime NULL,
    Usuario_Id int NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TVideo.vb:30
CREATE TABLE Video (
    Emp_Id int NULL,
    Video_Id int NULL,
    Video_Nombre varchar(255) NULL,
    Video_Activo bit NULL,
    Video_Mute bit NULL,
    Video_Fec_Actualizacion datetime NULL,
    Video_Archivo varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TVideoFS.vb:89
CREATE TABLE Video_FS (
    Id int NULL,
    Consecutivo int NULL,
    Emp_Id int NULL,
    Video_Id int NULL,
    Video varbinary(max) NULL,
    Nombre varchar(255) NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TVideo.vb:271
CREATE TABLE Video_Programa (
    Emp_Id int NULL,
    Video_Id int NULL,
    Video_Fecha_Inicio datetime NULL,
    Video_Fecha_Final datetime NULL,
    Video_Hora_Inicio datetime NULL,
    Video_Hora_Final datetime NULL,
    Programa_Id int NULL,
    Programa_Nombre varchar(255) NULL,
    Video_Dia1 bit NULL,
    Video_Dia2 bit NULL,
    Video_Dia3 bit NULL,
    Video_Dia4 bit NULL,
    Video_Dia5 bit NULL,
    Video_Dia6 bit NULL,
    Video_Dia7 bit NULL,
    Video_Fec_Actualizacion datetime NULL
)
GO
-- 011_WELVAVEXCatalogos/src/TVideoXSucursal.vb:38
CREATE TABLE Video_X_Sucursal (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Video_Id int NULL,
    Video_Fecha_Inicio datetime NULL,
    Video_Fecha_Final datetime NULL,
    Video_Hora_Inicio datetime NULL,
    Video_Hora_Final datetime NULL,
    Video_Dia1 bit NULL,
    Video_Dia2 bit NULL,
    Video_Dia3 bit NULL,
    Video_Dia4 bit NULL,
    Video_Dia5 bit NULL,
    Video_Dia6 bit NULL,
    Video_Dia7 bit NULL,
    Video_Fec_Actualizacion datetime NULL
)
GO
-- Tables of 011 the notes did not list: commission settings (TComision), price change batches
-- (TCambioPrecios), future prices, partners (TTransferenciaBancaria), employee fingerprints,
-- repair log and the external service frames log.
CREATE TABLE Comision_Definicion (
    Emp_Id int NOT NULL PRIMARY KEY,
    Comision_Contado float NULL,
    Comision_Credito float NULL,
    Comision_Credito_Tipo varchar(50) NULL,
    Comision_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Comision_Forma_Pago (
    Emp_Id int NOT NULL,
    FP_Id int NOT NULL,
    FP_Porcentaje float NULL,
    FP_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, FP_Id)
)
GO
CREATE TABLE Cambio_Precios_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Precios_Id int NOT NULL,
    Precios_Descripcion varchar(255) NULL,
    Precios_Estado varchar(2) NULL,
    Precios_Corporativo bit NULL,
    Usuario_Crea int NULL,
    Fecha_Crea datetime NULL,
    Usuario_Aplica int NULL,
    Fecha_Aplica datetime NULL,
    Usuario_Anula int NULL,
    Fecha_Anula datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Precios_Id)
)
GO
CREATE TABLE Cambio_Precios_Detalle (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Precios_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Detalle_Precio1 float NULL,
    Detalle_Precio2 float NULL,
    Detalle_Precio3 float NULL,
    Detalle_Precio4 float NULL,
    Detalle_Precio5 float NULL,
    Detalle_Precio6 float NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Precios_Id, Articulo_Id)
)
GO
CREATE TABLE Precio_Futuro_Enc (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    PF_Id int NOT NULL,
    PF_Descripcion varchar(255) NULL,
    PF_Estado varchar(2) NULL,
    PF_Fecha_Aplicacion datetime NULL,
    Usuario_Id int NULL,
    PF_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, PF_Id)
)
GO
CREATE TABLE Precio_Futuro_Det (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    PF_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    PF_Precio float NULL,
    PF_Precio1 float NULL,
    PF_Precio2 float NULL,
    PF_Precio3 float NULL,
    PF_Precio4 float NULL,
    PF_Precio5 float NULL,
    PF_Precio6 float NULL
)
GO
CREATE TABLE Socio (
    Socio_Id int NOT NULL PRIMARY KEY,
    Socio_Nombre varchar(255) NULL,
    Socio_Identificacion varchar(50) NULL,
    Socio_Tarjeta varchar(50) NULL,
    Socio_Correo varchar(255) NULL,
    Socio_Telefono varchar(50) NULL
)
GO
CREATE TABLE Empleado_Huella (
    Empleado_Id int NOT NULL
)
GO
CREATE TABLE Taller_Reparacion_Bitacora (
    Emp_Id int NOT NULL,
    Taller_Id int NOT NULL,
    Reparacion_Id bigint NOT NULL,
    Bitacora_Id int NOT NULL,
    Bitacora_Fecha datetime NULL,
    Bitacora_Evento varchar(500) NULL,
    Usuario_Id int NULL,
    Usuario_Nombre varchar(255) NULL,
    TRB_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Autorizador_Servicio_Bitacora_Trama (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    TipoDoc_Id int NULL,
    Documento_Id bigint NULL,
    Autorizador_Id int NULL,
    Servicio_Id int NULL,
    Documento_Serv_Externo varchar(100) NULL,
    Bitacora_Fecha datetime NULL,
    Bitacora_Usuario int NULL,
    Bitacora_Trama varchar(max) NULL,
    Bitacora_Codigo_Respuesta varchar(50) NULL,
    Bitacora_Estado varchar(50) NULL,
    Bitacora_Referencia varchar(100) NULL
)
GO

-- Procedures of 011, worked out from their callers.
-- Activa_Resolucion_Sucursal (TSucursalResolucion.Activa_Resolucion_Sucursal): the branch's active range
-- of the document type ends (IN) and its first pending unexpired one (PE) becomes active (AC); the
-- caller reloads the active range (the trailing values are passed but not read back).
CREATE PROCEDURE dbo.Activa_Resolucion_Sucursal @Emp_Id int, @Suc_Id int, @SubDoc_Tipo_Consecutivo varchar(255),
    @Resolucion_Doc_Sig_Numero bigint = NULL, @Serie_Id varchar(255) = NULL, @Resolucion_Id varchar(255) = NULL,
    @Resolucion_Fecha datetime = NULL, @Resolucion_Fec_Vencimiento datetime = NULL, @Resolucion_Doc_Inicio bigint = NULL,
    @Resolucion_Doc_Final bigint = NULL, @Resolucion_Tipo_Comprobante_FE varchar(255) = NULL,
    @Resolucion_Establecimiento int = NULL, @Resolucion_Punto_Emision int = NULL AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Detalle_Id int
    SELECT @Detalle_Id = MIN(Detalle_Id) FROM Sucursal_Resolucion
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND SubDoc_Tipo_Consecutivo = @SubDoc_Tipo_Consecutivo
      AND Resolucion_Estado = 'PE' AND (Resolucion_Fec_Vencimiento IS NULL OR Resolucion_Fec_Vencimiento > GETDATE())
    IF @Detalle_Id IS NULL RETURN;
    UPDATE Sucursal_Resolucion SET Resolucion_Estado = 'IN', Fec_Ult_Actualizacion = GETDATE()
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND SubDoc_Tipo_Consecutivo = @SubDoc_Tipo_Consecutivo AND Resolucion_Estado = 'AC'
    UPDATE Sucursal_Resolucion SET Resolucion_Estado = 'AC', Fec_Ult_Actualizacion = GETDATE(),
        Resolucion_Doc_Sig_Numero = ISNULL(Resolucion_Doc_Sig_Numero, Resolucion_Doc_Inicio)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND SubDoc_Tipo_Consecutivo = @SubDoc_Tipo_Consecutivo AND Detalle_Id = @Detalle_Id
END
GO
-- AXB_Conjunto_Articulos (TArticuloXBodega.AXB_Conjunto_Articulos): the listed articles with their stock
-- at the origin warehouse and at the destination warehouse.
CREATE PROCEDURE dbo.AXB_Conjunto_Articulos @Emp_Id int, @Suc_Id varchar(50), @Bodega_Id varchar(50),
    @Articulos varchar(max), @Suc_Destino varchar(50), @Bodega_Destino varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Articulo_Id, A.Articulo_Nombre, ISNULL(O.AxB_Existencia, 0) AS Existencia_Origen,
        ISNULL(D.AxB_Existencia, 0) AS Existencia_Destino,
        CASE WHEN D.Articulo_Id IS NULL THEN 0 ELSE 1 END AS Existe_Destino
    FROM Articulo A
    LEFT JOIN Articulo_x_Bodega O ON O.Emp_Id = A.Emp_Id AND O.Articulo_Id = A.Articulo_Id
        AND O.Suc_Id = CAST(@Suc_Id AS int) AND O.Bodega_Id = CAST(@Bodega_Id AS int)
    LEFT JOIN Articulo_x_Bodega D ON D.Emp_Id = A.Emp_Id AND D.Articulo_Id = A.Articulo_Id
        AND D.Suc_Id = CAST(@Suc_Destino AS int) AND D.Bodega_Id = CAST(@Bodega_Destino AS int)
    WHERE A.Emp_Id = @Emp_Id AND A.Articulo_Id IN (SELECT LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Articulos, ','))
    ORDER BY A.Articulo_Id
END
GO
-- Cambio_Precios_Equivalentes (TArticuloXSucursal.AXS_Conjunto_Articulos): the listed codes, an equivalent
-- code read as its article (Articulo_Equivalente), with the article's name, cost and prices at the branch.
CREATE PROCEDURE dbo.Cambio_Precios_Equivalentes @Emp_Id int, @Suc_Id varchar(50), @Articulos varchar(max) AS
BEGIN
    SET NOCOUNT ON;
    SELECT L.Codigo, S.Articulo_Id, A.Articulo_Nombre, S.AxS_Costo_Actual, S.AxS_Precio1, S.AxS_Precio2, S.AxS_Precio3,
        S.AxS_Precio4, S.AxS_Precio5, S.AxS_Precio6
    FROM (SELECT DISTINCT LTRIM(RTRIM(value)) AS Codigo FROM STRING_SPLIT(@Articulos, ',')) L
    INNER JOIN Articulo_x_Sucursal S ON S.Emp_Id = @Emp_Id AND S.Suc_Id = CAST(@Suc_Id AS int)
        AND S.Articulo_Id = ISNULL((SELECT MAX(E.Articulo_Id) FROM Articulo_Equivalente E
            WHERE E.Emp_Id = @Emp_Id AND E.Equivalente_Id = L.Codigo), L.Codigo)
    LEFT JOIN Articulo A ON A.Emp_Id = S.Emp_Id AND A.Articulo_Id = S.Articulo_Id
END
GO
-- Inv_Ajuste_Costo_Verifica_Articulos (TArticuloXSucursal.AXS_Verifica_Articulos_Ajuste_Costos): the listed
-- articles with their costs at the branch; Existe = 0 for an article the branch does not carry.
CREATE PROCEDURE dbo.Inv_Ajuste_Costo_Verifica_Articulos @Emp_Id int, @Suc_Id int, @Articulos varchar(max) AS
BEGIN
    SET NOCOUNT ON;
    SELECT L.Articulo_Id, A.Articulo_Nombre, ISNULL(S.AxS_Costo_Actual, 0) AS AxS_Costo_Actual,
        ISNULL(S.AxS_Costo_Actual_Dolar, 0) AS AxS_Costo_Actual_Dolar, ISNULL(S.AxS_Ultimo_Costo, 0) AS AxS_Ultimo_Costo,
        CASE WHEN S.Articulo_Id IS NULL THEN 0 ELSE 1 END AS Existe
    FROM (SELECT DISTINCT LTRIM(RTRIM(value)) AS Articulo_Id FROM STRING_SPLIT(@Articulos, ',')) L
    LEFT JOIN Articulo A ON A.Emp_Id = @Emp_Id AND A.Articulo_Id = L.Articulo_Id
    LEFT JOIN Articulo_x_Sucursal S ON S.Emp_Id = @Emp_Id AND S.Suc_Id = @Suc_Id AND S.Articulo_Id = L.Articulo_Id
    WHERE L.Articulo_Id <> ''
END
GO
-- CU_Asociar_Articulo (TArticulo, child article): the child article is carried at every branch and
-- warehouse its parent is, with the parent's prices when it has none.
CREATE PROCEDURE dbo.CU_Asociar_Articulo @Emp_Id int, @Codigo_Padre varchar(50), @Articulo_Id varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Precio1, AxS_Precio2, AxS_Precio3, AxS_Precio4, AxS_Precio5, AxS_Precio6, AxS_Costo_Actual, AxS_Activo_Venta, AxS_Fec_Actualizacion)
    SELECT P.Emp_Id, P.Suc_Id, @Articulo_Id, P.AxS_Precio1, P.AxS_Precio2, P.AxS_Precio3, P.AxS_Precio4, P.AxS_Precio5,
        P.AxS_Precio6, P.AxS_Costo_Actual, P.AxS_Activo_Venta, GETDATE()
    FROM Articulo_x_Sucursal P
    WHERE P.Emp_Id = @Emp_Id AND P.Articulo_Id = @Codigo_Padre
      AND NOT EXISTS (SELECT 1 FROM Articulo_x_Sucursal H WHERE H.Emp_Id = P.Emp_Id AND H.Suc_Id = P.Suc_Id AND H.Articulo_Id = @Articulo_Id)
    INSERT INTO Articulo_x_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido, AxB_Activo, AxB_Fec_Actualizacion)
    SELECT P.Emp_Id, P.Suc_Id, P.Bodega_Id, @Articulo_Id, 0, 0, P.AxB_Activo, GETDATE()
    FROM Articulo_x_Bodega P
    WHERE P.Emp_Id = @Emp_Id AND P.Articulo_Id = @Codigo_Padre
      AND NOT EXISTS (SELECT 1 FROM Articulo_x_Bodega H WHERE H.Emp_Id = P.Emp_Id AND H.Suc_Id = P.Suc_Id
          AND H.Bodega_Id = P.Bodega_Id AND H.Articulo_Id = @Articulo_Id)
END
GO
-- CU_Asociar_Articulos_Variables (TArticulo.CrearRelaciones_ArticuloVariable): the variant article takes
-- the base article's characteristics and/or frequent questions it lacks.
CREATE PROCEDURE dbo.CU_Asociar_Articulos_Variables @Emp_Id int, @Articulo_Base varchar(50), @Articulo_Variable varchar(50),
    @Caracteristicas bit, @Frecuentes bit AS
BEGIN
    SET NOCOUNT ON;
    IF @Caracteristicas = 1
        INSERT INTO Caracteristica_x_Articulo (Emp_Id, Articulo_Id, CaracterSubGrupoDet_Id, Usuario_Id, Fecha_Ultima_Actualizacion)
        SELECT B.Emp_Id, @Articulo_Variable, B.CaracterSubGrupoDet_Id, B.Usuario_Id, GETDATE() FROM Caracteristica_x_Articulo B
        WHERE B.Emp_Id = @Emp_Id AND B.Articulo_Id = @Articulo_Base
          AND NOT EXISTS (SELECT 1 FROM Caracteristica_x_Articulo V WHERE V.Emp_Id = B.Emp_Id AND V.Articulo_Id = @Articulo_Variable
              AND V.CaracterSubGrupoDet_Id = B.CaracterSubGrupoDet_Id)
    IF @Frecuentes = 1
        INSERT INTO Articulo_PregFrecuentes (Emp_Id, PregFrec_id, Articulo_Id, PregFrec_Descripcion, PregFrec_Orden, PregFrec_Fec_Actualizacion)
        SELECT B.Emp_Id, B.PregFrec_id, @Articulo_Variable, B.PregFrec_Descripcion, B.PregFrec_Orden, GETDATE() FROM Articulo_PregFrecuentes B
        WHERE B.Emp_Id = @Emp_Id AND B.Articulo_Id = @Articulo_Base
          AND NOT EXISTS (SELECT 1 FROM Articulo_PregFrecuentes V WHERE V.Emp_Id = B.Emp_Id AND V.Articulo_Id = @Articulo_Variable
              AND V.PregFrec_id = B.PregFrec_id)
END
GO
-- CU_Actualizar_Catalogo_Agencia_Proveedor (TProveedorAgencia): the destination agency of the supplier
-- gets the articles of the origin agency it does not list yet, with their costs and conditions.
CREATE PROCEDURE dbo.CU_Actualizar_Catalogo_Agencia_Proveedor @Emp_Id int, @Prov_Id int, @Agencia_Origen_Id int,
    @Agencia_Destino_Id int AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO Articulo_x_Proveedor_Agencia (Emp_Id, Articulo_Id, Prov_Id, Agencia_Id, AxPA_Costo, AxPA_Bonificacion_Monto, AxPA_Impuesto_Especifico, AxPA_Monto_Estiba, AxPA_Desc_Comercial, AxPA_Desc_Financiero, AxPA_Disponible, AxPA_Factor_Empaque, AxPA_Fec_Actualizacion, AxPA_Parte, AxPA_Precio_Maximo)
    SELECT O.Emp_Id, O.Articulo_Id, O.Prov_Id, @Agencia_Destino_Id, O.AxPA_Costo, O.AxPA_Bonificacion_Monto,
        O.AxPA_Impuesto_Especifico, O.AxPA_Monto_Estiba, O.AxPA_Desc_Comercial, O.AxPA_Desc_Financiero, O.AxPA_Disponible,
        O.AxPA_Factor_Empaque, GETDATE(), O.AxPA_Parte, O.AxPA_Precio_Maximo
    FROM Articulo_x_Proveedor_Agencia O
    WHERE O.Emp_Id = @Emp_Id AND O.Prov_Id = @Prov_Id AND O.Agencia_Id = @Agencia_Origen_Id
      AND NOT EXISTS (SELECT 1 FROM Articulo_x_Proveedor_Agencia D WHERE D.Emp_Id = O.Emp_Id AND D.Prov_Id = O.Prov_Id
          AND D.Agencia_Id = @Agencia_Destino_Id AND D.Articulo_Id = O.Articulo_Id)
END
GO
-- Cambio_Precios_Carga_Masiva (TCargaXTabla, bulk price load): the prices of the load's detail rows go to
-- the articles at their branches (a price of 0 leaves that price as it was).
CREATE PROCEDURE dbo.Cambio_Precios_Carga_Masiva @Emp_Id int, @Precios_Id int AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Articulo_x_Sucursal SET
        AxS_Precio1 = CASE WHEN ISNULL(D.Detalle_Precio1, 0) = 0 THEN Articulo_x_Sucursal.AxS_Precio1 ELSE D.Detalle_Precio1 END,
        AxS_Precio2 = CASE WHEN ISNULL(D.Detalle_Precio2, 0) = 0 THEN Articulo_x_Sucursal.AxS_Precio2 ELSE D.Detalle_Precio2 END,
        AxS_Precio3 = CASE WHEN ISNULL(D.Detalle_Precio3, 0) = 0 THEN Articulo_x_Sucursal.AxS_Precio3 ELSE D.Detalle_Precio3 END,
        AxS_Precio4 = CASE WHEN ISNULL(D.Detalle_Precio4, 0) = 0 THEN Articulo_x_Sucursal.AxS_Precio4 ELSE D.Detalle_Precio4 END,
        AxS_Precio5 = CASE WHEN ISNULL(D.Detalle_Precio5, 0) = 0 THEN Articulo_x_Sucursal.AxS_Precio5 ELSE D.Detalle_Precio5 END,
        AxS_Precio6 = CASE WHEN ISNULL(D.Detalle_Precio6, 0) = 0 THEN Articulo_x_Sucursal.AxS_Precio6 ELSE D.Detalle_Precio6 END,
        AxS_Fec_Actualizacion = GETDATE()
    FROM Carga_Masiva_Precio_Detalle D
    WHERE D.Emp_Id = @Emp_Id AND D.Precios_Id = @Precios_Id AND Articulo_x_Sucursal.Emp_Id = D.Emp_Id
      AND Articulo_x_Sucursal.Suc_Id = D.Suc_Id AND Articulo_x_Sucursal.Articulo_Id = D.Articulo_Id
END
GO
-- PV_Prefactura_Determina_Lista_Pendiente[_Detalle] (TArchivo): the company's web orders not processed
-- yet, and their lines.
CREATE PROCEDURE dbo.PV_Prefactura_Determina_Lista_Pendiente @Emp_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Emp_Id, A.PedidoWeb_id, A.Suc_Id, A.Bodega_id, A.Cliente_Id, A.Usuario_Id, A.PedidoWeb_Fec_Transaccion
    FROM Inv_Pedido_Web_Encabezado A
    WHERE A.Emp_Id = @Emp_Id AND ISNULL(A.PedidoWeb_Procesado, 0) = 0
    ORDER BY A.Suc_Id, A.PedidoWeb_id
END
GO
CREATE PROCEDURE dbo.PV_Prefactura_Determina_Lista_Pendiente_Detalle @Emp_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT D.Emp_Id, D.PedidoWeb_id, D.Suc_Id, D.Detalle_id, D.Articulo_Id, D.Detalle_Cantidad
    FROM Inv_Pedido_Web_Detalle D
    INNER JOIN Inv_Pedido_Web_Encabezado A ON A.Emp_Id = D.Emp_Id AND A.Suc_Id = D.Suc_Id AND A.PedidoWeb_id = D.PedidoWeb_id
    WHERE D.Emp_Id = @Emp_Id AND ISNULL(A.PedidoWeb_Procesado, 0) = 0
    ORDER BY D.Suc_Id, D.PedidoWeb_id, D.Detalle_id
END
GO
-- CU_Copiar_Datos_Sucursal_Bodega (TSucursal.Copiar_Informacion): the destination branch takes the articles
-- of the origin branch it does not carry (with their prices and costs) and the destination warehouse the
-- articles of the origin warehouse (no stock); copy type 0 = existing warehouse, 1 = a new one.
CREATE PROCEDURE dbo.CU_Copiar_Datos_Sucursal_Bodega @Emp_Id int, @Suc_Id int, @Bodega_Origen_Id int, @Tipo_Copia int,
    @Suc_Destino_Id int, @Bodega_Destino_Id int AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Precio1, AxS_Precio2, AxS_Precio3, AxS_Precio4, AxS_Precio5, AxS_Precio6, AxS_Margen1, AxS_Margen2, AxS_Margen3, AxS_Margen4, AxS_Margen5, AxS_Margen6, AxS_Costo_Actual, AxS_Activo_Venta, AxS_Fec_Actualizacion)
    SELECT O.Emp_Id, @Suc_Destino_Id, O.Articulo_Id, O.AxS_Precio1, O.AxS_Precio2, O.AxS_Precio3, O.AxS_Precio4, O.AxS_Precio5,
        O.AxS_Precio6, O.AxS_Margen1, O.AxS_Margen2, O.AxS_Margen3, O.AxS_Margen4, O.AxS_Margen5, O.AxS_Margen6, O.AxS_Costo_Actual,
        O.AxS_Activo_Venta, GETDATE()
    FROM Articulo_x_Sucursal O
    WHERE O.Emp_Id = @Emp_Id AND O.Suc_Id = @Suc_Id AND @Suc_Destino_Id <> @Suc_Id
      AND NOT EXISTS (SELECT 1 FROM Articulo_x_Sucursal D WHERE D.Emp_Id = O.Emp_Id AND D.Suc_Id = @Suc_Destino_Id AND D.Articulo_Id = O.Articulo_Id)
    INSERT INTO Articulo_x_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido, AxB_Activo, AxB_Fec_Actualizacion)
    SELECT O.Emp_Id, @Suc_Destino_Id, @Bodega_Destino_Id, O.Articulo_Id, 0, 0, O.AxB_Activo, GETDATE()
    FROM Articulo_x_Bodega O
    WHERE O.Emp_Id = @Emp_Id AND O.Suc_Id = @Suc_Id AND O.Bodega_Id = @Bodega_Origen_Id
      AND NOT EXISTS (SELECT 1 FROM Articulo_x_Bodega D WHERE D.Emp_Id = O.Emp_Id AND D.Suc_Id = @Suc_Destino_Id
          AND D.Bodega_Id = @Bodega_Destino_Id AND D.Articulo_Id = O.Articulo_Id)
END
GO
-- INV_Prefactura_BuscarArt (TArticulo.BuscarXNombre): the articles whose name holds the text, with the
-- price of the customer's tier at the branch (tier 1 without a customer) and the warehouse stock.
CREATE PROCEDURE dbo.INV_Prefactura_BuscarArt @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Nombre varchar(255), @Cliente_Id int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Precio int = 1
    SELECT @Precio = ISNULL(Cliente_Precio, 1) FROM Cliente WHERE Emp_Id = @Emp_Id AND Cliente_Id = @Cliente_Id
    SELECT A.Articulo_Id, A.Articulo_Nombre,
        CASE @Precio WHEN 2 THEN S.AxS_Precio2 WHEN 3 THEN S.AxS_Precio3 WHEN 4 THEN S.AxS_Precio4
            WHEN 5 THEN S.AxS_Precio5 WHEN 6 THEN S.AxS_Precio6 ELSE S.AxS_Precio1 END AS Precio,
        ISNULL(B.AxB_Existencia, 0) AS Existencia
    FROM Articulo A
    INNER JOIN Articulo_x_Sucursal S ON S.Emp_Id = A.Emp_Id AND S.Suc_Id = @Suc_Id AND S.Articulo_Id = A.Articulo_Id
    LEFT JOIN Articulo_x_Bodega B ON B.Emp_Id = A.Emp_Id AND B.Suc_Id = @Suc_Id AND B.Bodega_Id = @Bodega_Id AND B.Articulo_Id = A.Articulo_Id
    WHERE A.Emp_Id = @Emp_Id AND A.Articulo_Nombre LIKE '%' + @Nombre + '%'
    ORDER BY A.Articulo_Nombre
END
GO
-- CU_Cliente_Frecuente_Reiniciar (TClienteFrecuente.Reiniciar_Plan): the cards of the plan start again
-- with no points won or redeemed.
CREATE PROCEDURE dbo.CU_Cliente_Frecuente_Reiniciar @Emp_Id int, @CF_Id int AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Cliente_Frecuente_Tarjeta SET CF_Tarjeta_Punto_Gl_Ganado = 0, CF_Tarjeta_Punto_Gl_Canjeado = 0,
        CF_Tarjeta_Punto_Lc_Ganado = 0, CF_Tarjeta_Punto_Lc_Canjeado = 0, CF_Tarjeta_Fec_Actualizacion = GETDATE()
    WHERE Emp_Id = @Emp_Id AND CF_Id = @CF_Id
END
GO
-- Cliente_Frecuente_Asignar_Acciones (TCFSorteo.Asignar_Acciones): each card of the plan gets, for the draw,
-- one action per Sorteo_Valor_Accion points it holds (won less redeemed); a draw that resets points
-- redeems the points the actions used.
CREATE PROCEDURE dbo.Cliente_Frecuente_Asignar_Acciones @Emp_Id int, @CF_Id int, @Sorteo_Id bigint AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Valor bigint = 0
    DECLARE @Inicializa bit = 0
    SELECT @Valor = ISNULL(Sorteo_Valor_Accion, 0), @Inicializa = ISNULL(Sorteo_Inicializa_Puntos, 0)
    FROM Cliente_Frecuente_Sorteo WHERE Emp_Id = @Emp_Id AND CF_Id = @CF_Id AND Sorteo_Id = @Sorteo_Id
    IF @Valor <= 0 RETURN;
    DELETE FROM Cliente_Frecuente_Sorteo_Detalle WHERE Emp_Id = @Emp_Id AND CF_Id = @CF_Id AND Sorteo_Id = @Sorteo_Id
    INSERT INTO Cliente_Frecuente_Sorteo_Detalle (Emp_Id, CF_Id, Sorteo_Id, CF_Tarjeta_Id, Detalle_Accion)
    SELECT T.Emp_Id, T.CF_Id, @Sorteo_Id, T.CF_Tarjeta_Id,
        FLOOR((ISNULL(T.CF_Tarjeta_Punto_Gl_Ganado, 0) - ISNULL(T.CF_Tarjeta_Punto_Gl_Canjeado, 0)) / @Valor)
    FROM Cliente_Frecuente_Tarjeta T
    WHERE T.Emp_Id = @Emp_Id AND T.CF_Id = @CF_Id
      AND ISNULL(T.CF_Tarjeta_Punto_Gl_Ganado, 0) - ISNULL(T.CF_Tarjeta_Punto_Gl_Canjeado, 0) >= @Valor
    IF @Inicializa = 1
        UPDATE Cliente_Frecuente_Tarjeta SET CF_Tarjeta_Punto_Gl_Canjeado = ISNULL(CF_Tarjeta_Punto_Gl_Canjeado, 0)
            + FLOOR((ISNULL(CF_Tarjeta_Punto_Gl_Ganado, 0) - ISNULL(CF_Tarjeta_Punto_Gl_Canjeado, 0)) / @Valor) * @Valor,
            CF_Tarjeta_Fec_Actualizacion = GETDATE()
        WHERE Emp_Id = @Emp_Id AND CF_Id = @CF_Id
          AND ISNULL(CF_Tarjeta_Punto_Gl_Ganado, 0) - ISNULL(CF_Tarjeta_Punto_Gl_Canjeado, 0) >= @Valor
    UPDATE Cliente_Frecuente_Sorteo SET Sorteo_Ult_Fecha_Actualizacion = GETDATE()
    WHERE Emp_Id = @Emp_Id AND CF_Id = @CF_Id AND Sorteo_Id = @Sorteo_Id
END
GO
-- Comi_Comisiones_Calcular (TComision.CalcularComisiones): the commission's payment rows of the period's
-- month (COMI_Comision_Pago, replaced): per branch and seller of the commission, the invoiced amount; it is
-- commissionable when the branch's total falls in the branch's range, at the seller's percentage.
CREATE PROCEDURE dbo.Comi_Comisiones_Calcular @Emp_Id int, @Comision_Id int, @Desde datetime, @Hasta datetime, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Ano int = YEAR(@Hasta)
    DECLARE @Mes int = MONTH(@Hasta)
    DELETE FROM COMI_Comision_Pago WHERE Emp_Id = @Emp_Id AND Comision_Id = @Comision_Id AND ComPago_Ano = @Ano AND ComPago_Mes = @Mes
    INSERT INTO COMI_Comision_Pago (Emp_Id, Comision_Id, Suc_Id, Vendedor_Id, ComPago_Vend_Principal, ComPago_Monto_Vendido_Tot, ComPago_Porc_Sucursal, ComPago_Monto_Vendido, ComPago_Monto_Comisionable, ComPago_Porc_Comision, ComPago_Monto_Comision, Usuario_Id, ComPago_Fecha_Crea, ComPago_Ano, ComPago_Mes)
    SELECT V.Emp_id, V.Comision_id, V.Suc_id, V.Vendedor_Id, 'S', T.Total, S.Porcentaje, ISNULL(F.Vendido, 0),
        CASE WHEN T.Total >= ISNULL(S.Comision_Rango_Minimo, 0) AND (ISNULL(S.Comision_Rango_Maximo, 0) = 0 OR T.Total <= S.Comision_Rango_Maximo)
            THEN ISNULL(F.Vendido, 0) ELSE 0 END,
        ISNULL(V.Porcentaje_Contado, 0),
        CASE WHEN T.Total >= ISNULL(S.Comision_Rango_Minimo, 0) AND (ISNULL(S.Comision_Rango_Maximo, 0) = 0 OR T.Total <= S.Comision_Rango_Maximo)
            THEN ROUND(ISNULL(F.Vendido, 0) * ISNULL(V.Porcentaje_Contado, 0) / 100, 2) ELSE 0 END,
        @Usuario_Id, GETDATE(), @Ano, @Mes
    FROM COMI_Comision_X_Vendedor V
    INNER JOIN COMI_Comision_X_Sucursal S ON S.Emp_id = V.Emp_id AND S.Comision_id = V.Comision_id AND S.Suc_id = V.Suc_id
    INNER JOIN (SELECT Suc_Id, SUM(ISNULL(Factura_Total, 0)) AS Total FROM Factura_Encabezado
        WHERE Emp_Id = @Emp_Id AND Factura_Fecha >= @Desde AND Factura_Fecha < DATEADD(day, 1, @Hasta) GROUP BY Suc_Id) T ON T.Suc_Id = V.Suc_id
    LEFT JOIN (SELECT Suc_Id, Vendedor_Id, SUM(ISNULL(Factura_Total, 0)) AS Vendido FROM Factura_Encabezado
        WHERE Emp_Id = @Emp_Id AND Factura_Fecha >= @Desde AND Factura_Fecha < DATEADD(day, 1, @Hasta) GROUP BY Suc_Id, Vendedor_Id) F
        ON F.Suc_Id = V.Suc_id AND F.Vendedor_Id = V.Vendedor_Id
    WHERE V.Emp_id = @Emp_Id AND V.Comision_id = @Comision_Id
END
GO
-- Genera_Archivo_Texto (TTipo_Articulo.GeneraArchivoTexto): the lines of the text file of an article type
-- for a branch: its articles whose branch data changed since the date, with their price.
CREATE PROCEDURE dbo.Genera_Archivo_Texto @Emp_Id int, @Suc_Id int, @Fecha datetime, @Tipo_Articulo_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Articulo_Id, A.Articulo_Nombre, S.AxS_Precio1 AS Precio,
        A.Articulo_Id + ';' + A.Articulo_Nombre + ';' + CAST(S.AxS_Precio1 AS varchar(30)) AS Linea
    FROM Articulo A
    INNER JOIN Articulo_x_Sucursal S ON S.Emp_Id = A.Emp_Id AND S.Suc_Id = @Suc_Id AND S.Articulo_Id = A.Articulo_Id
    WHERE A.Emp_Id = @Emp_Id AND A.Tipo_Articulo_Id = @Tipo_Articulo_Id AND ISNULL(S.AxS_Fec_Actualizacion, A.Articulo_Fec_Actualizacion) >= @Fecha
    ORDER BY A.Articulo_Id
END
GO
-- Inv_Articulo_Sin_Movimiento (TDescuento.Generar_Datos): at the listed branches, the articles with stock
-- that have not sold for the given days, with the price the given discount percentage leaves.
CREATE PROCEDURE dbo.Inv_Articulo_Sin_Movimiento @Emp_Id int, @Dias int, @Porc_Venta float, @Sucursales varchar(max) AS
BEGIN
    SET NOCOUNT ON;
    SELECT B.Suc_Id, A.Articulo_Id, A.Articulo_Nombre, SUM(ISNULL(B.AxB_Existencia, 0)) AS Existencia, MAX(B.AxB_Fec_Ult_Venta) AS Ultima_Venta,
        MAX(S.AxS_Precio1) AS Precio, ROUND(MAX(S.AxS_Precio1) * (100 - @Porc_Venta) / 100, 2) AS Precio_Descuento, @Porc_Venta AS Porcentaje
    FROM Articulo_x_Bodega B
    INNER JOIN Articulo A ON A.Emp_Id = B.Emp_Id AND A.Articulo_Id = B.Articulo_Id
    LEFT JOIN Articulo_x_Sucursal S ON S.Emp_Id = B.Emp_Id AND S.Suc_Id = B.Suc_Id AND S.Articulo_Id = B.Articulo_Id
    WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id IN (SELECT CAST(value AS int) FROM STRING_SPLIT(@Sucursales, ',') WHERE LTRIM(value) <> '')
    GROUP BY B.Suc_Id, A.Articulo_Id, A.Articulo_Nombre
    HAVING SUM(ISNULL(B.AxB_Existencia, 0)) > 0 AND (MAX(B.AxB_Fec_Ult_Venta) IS NULL OR MAX(B.AxB_Fec_Ult_Venta) < DATEADD(day, -@Dias, GETDATE()))
    ORDER BY B.Suc_Id, A.Articulo_Id
END
GO
-- Sucursal_Meta: the monthly goals of a branch (TSucursalMeta), read by the dashboard
-- consolidation (020 TDashboardFacturacion, 017 TDashboardData) by company, branch and Periodo.
CREATE TABLE Sucursal_Meta (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Periodo varchar(20) NOT NULL,
    Meta_Monto float NULL,
    Meta_Dias_Habiles int NULL,
    Porc_Merma float NULL,
    Monto_Ticket_Promedio float NULL,
    Meta_Fecha_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Periodo)
)
GO
-- Tipo_Mov_Inventario: the inventory movement types (TTipoMovimiento); Tipo_Mov_Merma marks
-- those the dashboard counts as shrinkage.
CREATE TABLE Tipo_Mov_Inventario (
    Emp_Id int NOT NULL,
    Tipo_Id int NOT NULL,
    Tipo_Nombre varchar(100) NULL,
    Tipo_Estadistica bit NULL,
    Tipo_Tipo_Movimiento int NULL,
    Tipo_InterBodega bit NULL,
    Tipo_Suma_Inventario bit NULL,
    Tipo_Fec_Actualizacion datetime NULL,
    Tipo_Mov_Merma bit NULL,
    Tipo_Activo bit NULL,
    PRIMARY KEY (Emp_Id, Tipo_Id)
)
GO
CREATE TABLE Tipo_Articulo (
    Emp_Id int NOT NULL,
    Tipo_Articulo_Id int NOT NULL,
    Tipo_Articulo_Nombre varchar(255) NULL,
    Tipo_Articulo_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Tipo_Articulo_Id)
)
GO
CREATE TABLE Descuento_Venta (
    Emp_Id int NOT NULL,
    Descuento_Id int NOT NULL,
    Tipo_Id int NULL,
    Descuento_Nombre varchar(255) NULL,
    Descuento_Monto float NULL,
    Descuento_Monto_Credito float NULL,
    Descuento_Monto_Tarjeta float NULL,
    Descuento_Precio int NULL,
    Descuento_Precio_Default bit NULL,
    Descuento_Fecha_Inicio datetime NULL,
    Descuento_Fecha_Final datetime NULL,
    Descuento_Hora_Inicio datetime NULL,
    Descuento_Hora_Final datetime NULL,
    Descuento_Dia1 bit NULL,
    Descuento_Dia2 bit NULL,
    Descuento_Dia3 bit NULL,
    Descuento_Dia4 bit NULL,
    Descuento_Dia5 bit NULL,
    Descuento_Dia6 bit NULL,
    Descuento_Dia7 bit NULL,
    Descuento_Aplica_Express bit NULL,
    Descuento_Aplica_Automatico bit NULL,
    Descuento_Aplica_Pago_Tarjeta bit NULL,
    Descuento_Aplica_Cliente bit NULL,
    Descuento_Aplica_Tipo_Cliente bit NULL,
    Descuento_Aplica_Marca_Comercial bit NULL,
    Descuento_Aplica_Volumen bit NULL,
    Descuento_Global bit NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Descuento_Dia float NULL,
    Articulo_Activo_Venta bit NULL,
    PRIMARY KEY (Emp_Id, Descuento_Id)
)
GO
CREATE TABLE Descuento_Venta_Sucursal (
    Emp_Id int NOT NULL,
    Descuento_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Articulo_Activo_Venta bit NULL,
    Articulo_Id varchar(50) NULL,
    PRIMARY KEY (Emp_Id, Descuento_Id, Suc_Id)
)
GO
CREATE TABLE Descuento_Venta_Articulo (
    Emp_Id int NOT NULL,
    Descuento_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Descuento_Porcentaje float NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Categoria_Id int NULL,
    Porcentaje_Contado float NULL,
    SubCategoria_Id int NULL,
    SubCategoria2_Id int NULL,
    SubCategoria3_Id int NULL,
    SubCategoria4_Id int NULL,
    Porcentaje_Credito float NULL,
    Depto_Id int NULL,
    PRIMARY KEY (Emp_Id, Descuento_Id, Articulo_Id)
)
GO
CREATE TABLE Descuento_Venta_Categoria (
    Emp_Id int NOT NULL,
    Descuento_Id int NOT NULL,
    Categoria_Id int NOT NULL,
    SubCategoria_Id int NULL,
    SubCategoria2_Id int NULL,
    SubCategoria3_Id int NULL,
    SubCategoria4_Id int NULL,
    Porcentaje_Contado float NULL,
    Porcentaje_Credito float NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Prov_Id int NULL
)
GO
CREATE TABLE Descuento_Venta_Departamento (
    Emp_Id int NOT NULL,
    Descuento_Id int NOT NULL,
    Depto_Id int NOT NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    PRIMARY KEY (Emp_Id, Descuento_Id, Depto_Id)
)
GO
CREATE TABLE Descuento_Venta_Proveedor (
    Emp_Id int NOT NULL,
    Descuento_Id int NOT NULL,
    Prov_Id int NOT NULL,
    Categoria_Id int NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Articulo_Activo_Venta bit NULL
)
GO
-- TYS_Aplicar_Repuestos (TTallerRepuesto.Aplicar, after the pending "PE" parts are saved): the pending parts
-- of the repair become applied ("AP"); outside warranty they leave the stock of their branch warehouse
-- (Articulo_x_Bodega); under warranty the repair is marked as such (Articulo_Garantia) and no stock moves.
-- An applied part takes the article's current cost; it is not invoiced yet (no cash, invoice or movement: 0).
CREATE PROCEDURE dbo.TYS_Aplicar_Repuestos @Emp_Id int, @Taller_Id int, @Reparacion_Id bigint, @EsGarantia bit, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    IF @EsGarantia = 0
        UPDATE Articulo_x_Bodega SET AxB_Existencia = AxB_Existencia - (SELECT SUM(R.Repuesto_Cantidad) FROM Taller_Reparacion_Repuesto R
                WHERE R.Emp_Id = @Emp_Id AND R.Taller_Id = @Taller_Id AND R.Reparacion_Id = @Reparacion_Id AND R.Repuesto_Estado = 'PE'
                  AND R.Suc_Id = Articulo_x_Bodega.Suc_Id AND R.Bodega_Id = Articulo_x_Bodega.Bodega_Id AND R.Articulo_Id = Articulo_x_Bodega.Articulo_Id),
            AxB_Fec_Actualizacion = GETDATE()
        WHERE Emp_Id = @Emp_Id AND EXISTS (SELECT 1 FROM Taller_Reparacion_Repuesto R
                WHERE R.Emp_Id = @Emp_Id AND R.Taller_Id = @Taller_Id AND R.Reparacion_Id = @Reparacion_Id AND R.Repuesto_Estado = 'PE'
                  AND R.Suc_Id = Articulo_x_Bodega.Suc_Id AND R.Bodega_Id = Articulo_x_Bodega.Bodega_Id AND R.Articulo_Id = Articulo_x_Bodega.Articulo_Id);
    UPDATE Taller_Reparacion_Repuesto SET Repuesto_Estado = 'AP', Repuesto_Fecha_Aplicado = GETDATE(), Repuesto_Fec_Actualizacion = GETDATE(), Usuario_Id = @Usuario_Id,
        Repuesto_Costo = ISNULL((SELECT A.Articulo_Costo_Actual FROM Articulo A WHERE A.Emp_Id = @Emp_Id AND A.Articulo_Id = Taller_Reparacion_Repuesto.Articulo_Id), 0),
        Repuesto_Descuento = ISNULL(Repuesto_Descuento, 0), Repuesto_Impuesto = ISNULL(Repuesto_Impuesto, 0), Repuesto_Servicio = ISNULL(Repuesto_Servicio, 0),
        Repuesto_Precio = ISNULL(Repuesto_Precio, 0), Caja_Id = ISNULL(Caja_Id, 0), Factura_Id = ISNULL(Factura_Id, 0), Mov_Id = ISNULL(Mov_Id, 0)
    WHERE Emp_Id = @Emp_Id AND Taller_Id = @Taller_Id AND Reparacion_Id = @Reparacion_Id AND Repuesto_Estado = 'PE';
    UPDATE Taller_Reparacion SET Reparacion_Repuesto_Aplicado = '1', Reparacion_Fecha_Aplicado = GETDATE(), Reparacion_Fec_Actualizacion = GETDATE()
    WHERE Emp_Id = @Emp_Id AND Taller_Id = @Taller_Id AND Reparacion_Id = @Reparacion_Id;
    IF @EsGarantia = 1
        UPDATE Taller_Reparacion SET Articulo_Garantia = 1 WHERE Emp_Id = @Emp_Id AND Taller_Id = @Taller_Id AND Reparacion_Id = @Reparacion_Id;
END
GO
-- TYS_Desaplicar_Repuestos: reverses TYS_Aplicar_Repuestos: the applied parts of the repair go back to pending,
-- outside warranty their quantities return to the stock of their warehouse, and the repair has no parts applied
-- (its applied date goes back to the column's empty date, 1900-01-01, which TTallerReparacion reads as a date).
CREATE PROCEDURE dbo.TYS_Desaplicar_Repuestos @Emp_Id int, @Taller_Id int, @Reparacion_Id bigint, @EsGarantia bit, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    IF @EsGarantia = 0
        UPDATE Articulo_x_Bodega SET AxB_Existencia = AxB_Existencia + (SELECT SUM(R.Repuesto_Cantidad) FROM Taller_Reparacion_Repuesto R
                WHERE R.Emp_Id = @Emp_Id AND R.Taller_Id = @Taller_Id AND R.Reparacion_Id = @Reparacion_Id AND R.Repuesto_Estado = 'AP'
                  AND R.Suc_Id = Articulo_x_Bodega.Suc_Id AND R.Bodega_Id = Articulo_x_Bodega.Bodega_Id AND R.Articulo_Id = Articulo_x_Bodega.Articulo_Id),
            AxB_Fec_Actualizacion = GETDATE()
        WHERE Emp_Id = @Emp_Id AND EXISTS (SELECT 1 FROM Taller_Reparacion_Repuesto R
                WHERE R.Emp_Id = @Emp_Id AND R.Taller_Id = @Taller_Id AND R.Reparacion_Id = @Reparacion_Id AND R.Repuesto_Estado = 'AP'
                  AND R.Suc_Id = Articulo_x_Bodega.Suc_Id AND R.Bodega_Id = Articulo_x_Bodega.Bodega_Id AND R.Articulo_Id = Articulo_x_Bodega.Articulo_Id);
    UPDATE Taller_Reparacion_Repuesto SET Repuesto_Estado = 'PE', Repuesto_Fec_Actualizacion = GETDATE(), Usuario_Id = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND Taller_Id = @Taller_Id AND Reparacion_Id = @Reparacion_Id AND Repuesto_Estado = 'AP';
    UPDATE Taller_Reparacion SET Reparacion_Repuesto_Aplicado = '0', Reparacion_Fecha_Aplicado = '19000101', Reparacion_Fec_Actualizacion = GETDATE()
    WHERE Emp_Id = @Emp_Id AND Taller_Id = @Taller_Id AND Reparacion_Id = @Reparacion_Id;
    IF @EsGarantia = 1
        UPDATE Taller_Reparacion SET Articulo_Garantia = 0 WHERE Emp_Id = @Emp_Id AND Taller_Id = @Taller_Id AND Reparacion_Id = @Reparacion_Id;
END
GO
