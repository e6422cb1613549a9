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
