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
