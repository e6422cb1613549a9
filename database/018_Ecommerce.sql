-- E-commerce tables (018_WELVAVEXEcommerce): the brand push (TEcoMarca.Marca_InsertaLDCOM), the
-- store's article table and the table copy of TEcoSincronizacion with its configuration,
-- per-branch tracking and the branch settings it reads (TEcoParametro.Load). SQL Server script;
-- one statement per batch. Columns as the code reads and writes them.
CREATE TABLE Eco_Marca (
    Emp_Id int NOT NULL,
    Marca_Id int NOT NULL,
    Marca_Nombre varchar(255) NULL,
    Marca_Estado varchar(1) NULL,
    Marca_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Marca_Id)
)
GO
-- Eco_Articulo: Consecutivo is numbered by TEcoArticulo.GetNext_Identity (max + 1 per company)
-- and copied as given by TEcoSincronizacion, so it is no IDENTITY.
CREATE TABLE Eco_Articulo (
    Emp_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Consecutivo bigint NULL,
    Articulo_Nombre varchar(255) NULL,
    Articulo_Nombre_Corto varchar(255) NULL,
    Categoria_Id int NULL,
    SubCategoria_Id int NULL,
    Marca_Id int NULL,
    Casa_Id int NULL,
    Depto_Id int NULL,
    Articulo_Codigo_Principal varchar(255) NULL,
    Articulo_Sugerencia varchar(255) NULL,
    Articulo_Peso_Empaque float NULL,
    Articulo_Nuevo_Eco bit NULL,
    Articulo_Nuevo_Eco_FecInicial datetime NULL,
    Articulo_Nuevo_Eco_FecFinal datetime NULL,
    Articulo_TopVentas int NULL,
    Articulo_TopVentas_Mostrar bit NULL,
    Articulo_Estado varchar(1) NULL,
    Articulo_Descripcion_Completa varchar(255) NULL,
    Articulo_Variable bit NULL,
    Articulo_Variable_Conjunto varchar(255) NULL,
    Articulo_Visibilidad varchar(255) NULL,
    Articulo_OcultoSinExistencia_Eco bit NULL,
    Articulo_Existencia_Eco bit NULL,
    Articulo_Precio1 float NULL,
    Articulo_Precio_Maximo float NULL,
    PRIMARY KEY (Emp_Id, Articulo_Id)
)
GO
CREATE TABLE Eco_Empresa (
    Emp_Id int NOT NULL PRIMARY KEY,
    Emp_Nombre varchar(255) NULL
)
GO
CREATE TABLE Eco_Parametro (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Eco_Parametro_Nombre varchar(100) NOT NULL,
    Eco_Parametro_Valor varchar(max) NULL,
    Eco_Parametro_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Eco_Parametro_Nombre)
)
GO
-- Eco_Sincroniza_Tablas: one row per table to copy; keys, filters and joins are comma lists
-- (see TEcoSincronizacion.Sincronizar_Tablas_Datos).
CREATE TABLE Eco_Sincroniza_Tablas (
    Tabla_Origen_Nombre varchar(100) NOT NULL PRIMARY KEY,
    Tabla_Orden int NULL,
    Tabla_Origen_Llaves varchar(255) NOT NULL DEFAULT '',
    Tabla_Origen_Filtro varchar(255) NOT NULL DEFAULT '',
    Tabla_Maximo int NOT NULL DEFAULT 0,
    Tabla_Nombre_Consecutivo varchar(255) NOT NULL DEFAULT '',
    Tabla_Join1_Nombre varchar(100) NOT NULL DEFAULT '',
    Tabla_Join1_Llaves varchar(255) NOT NULL DEFAULT '',
    Tabla_Join1_Filtro varchar(255) NOT NULL DEFAULT '',
    Tabla_Join2_Nombre varchar(100) NOT NULL DEFAULT '',
    Tabla_Join2_Llaves varchar(255) NOT NULL DEFAULT '',
    Tabla_Join2_Filtro varchar(255) NOT NULL DEFAULT '',
    Tabla_Destino_Nombre varchar(100) NOT NULL,
    Error_Mensaje varchar(200) NULL
)
GO
CREATE TABLE Eco_Sincroniza_Tablas_Sucursal (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Tabla_Nombre varchar(100) NOT NULL,
    Tabla_Fec_Sincroniza datetime NULL,
    Tabla_Consecutivo bigint NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Tabla_Nombre)
)
GO
