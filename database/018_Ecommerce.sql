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
    Emp_Cedula varchar(255) NULL,
    Emp_Direccion varchar(255) NULL,
    Emp_Email varchar(255) NULL,
    Emp_Fax varchar(255) NULL,
    Emp_Telefono varchar(255) NULL,
    Emp_Site varchar(255) NULL,
    Emp_Mision varchar(255) NULL,
    Emp_Razon_Social varchar(255) NULL,
    Emp_Nombre_Comercial varchar(255) NULL,
    Emp_Facebook varchar(255) NULL,
    Emp_Youtube varchar(255) NULL,
    Emp_Instagram varchar(255) NULL,
    Emp_Twitter varchar(255) NULL,
    Emp_Pinterest varchar(255) NULL,
    Emp_Fecha_Actualizacion datetime NULL,
    Emp_Estado varchar(255) NULL,
    Calendario_Id int NULL,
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

-- Tables the code of this part (and its 015 facade methods) reads or writes.
-- TEcoArticulo.10.vb:129
CREATE TABLE Eco_Articulo_Atributo (
    Articulo_Atributo_Id int NULL,
    Representar_Imagen varchar(255) NULL,
    Emp_Id smallint NULL,
    Atributo_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Variacion bit NULL
)
GO

-- TEcoArticulo.10.vb:129
CREATE TABLE Eco_Articulo_Atributo_Detalle (
    Articulo_Atributo_Id int NULL,
    Atributo_Detalle_Id int NULL,
    Valor varchar(255) NULL,
    Articulo_Id varchar(255) NULL,
    Imagen_Path varchar(255) NULL,
    id int NULL,
    Base bit NULL,
    Fec_Actualizacion datetime NULL,
    Articulo_Atributo_Detalle_Id int NULL
)
GO

-- TEcoCaracteristicas.vb:101
CREATE TABLE Eco_Articulo_Caracteristicas (
    Emp_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Caract_Nombre varchar(255) NULL,
    caract_descripcion varchar(255) NULL,
    Caract_Id int NULL,
    Caract_Orden int NULL,
    Caract_Fec_Actualizacion datetime NULL
)
GO

-- TEcoArticulo.10.vb:26
CREATE TABLE Eco_Articulo_Imagenes (
    Emp_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Imagen_Path varchar(255) NULL,
    Imagen_Id int NULL,
    Imagen_Principal bit NULL,
    Imagen_Fec_Actualizacion datetime NULL
)
GO

-- TEcoPregFrecuentes.vb:103
CREATE TABLE Eco_Articulo_PregFrecuentes (
    Emp_Id int NULL,
    Articulo_Id varchar(255) NULL,
    PregFrec_id int NULL,
    PregFrec_Descripcion varchar(255) NULL,
    PregFrec_Nombre varchar(255) NULL,
    PregFrec_Orden int NULL,
    PregFrec_Fec_Actualizacion datetime NULL
)
GO

-- TEcoArticuloSugerido.vb:101
CREATE TABLE Eco_Articulo_Sugerido (
    Emp_Id int NULL,
    Sustituto_Id varchar(50) NULL,
    Articulo_Id varchar(255) NULL,
    Articulo_Fec_Actualizacion datetime NULL,
    Consecutivo bigint NULL
)
GO

-- TEcoArticuloSustituto.vb:127
CREATE TABLE Eco_Articulo_Sustituto (
    Emp_Id int NULL,
    Sustituto_Id int NULL,
    Sustituto_Nombre varchar(255) NULL,
    Sustituto_Estado varchar(255) NULL,
    Usuario_Id int NULL,
    Sustituto_Fec_Actualizacion datetime NULL
)
GO

-- TEcoArticuloSustituto.vb:307
CREATE TABLE Eco_Articulo_Sustituto_detalle (
    Articulo_Id varchar(255) NULL,
    Sustituto_Id int NULL,
    Emp_Id int NULL,
    Sustituto_Fec_Actualizacion datetime NULL,
    Consecutivo bigint NULL
)
GO

-- TEcoArticulo.10.vb:208
CREATE TABLE Eco_Atributo (
    Atributo_Id int IDENTITY(1,1) NOT NULL,
    Nombre varchar(255) NULL,
    Emp_Id int NULL,
    Tipo_Orden varchar(255) NULL,
    Tipo varchar(255) NULL,
    Fec_Actualizacion datetime NULL
)
GO

-- TEcoArticulo.10.vb:196
CREATE TABLE Eco_Atributo_Detalle (
    Atributo_Detalle_Id int IDENTITY(1,1) NOT NULL,
    Atributo_Id int NULL,
    Nombre varchar(255) NULL,
    Fec_Actualizacion datetime NULL
)
GO

-- TEcoCarrito.vb:140
CREATE TABLE Eco_Carrito (
    Carrito_Id int IDENTITY(1,1) NOT NULL,
    Emp_Id int NULL,
    Suc_id int NULL,
    Socio_Id bigint NULL,
    Carrito_Fecha datetime NULL,
    Carrito_Tipo int NULL,
    Venta_Tipo_Entrega int NULL,
    Ubicacion_Direccion_Id int NULL,
    Suc_Id_Recoger int NULL
)
GO

-- TEcoCarrito.vb:339
CREATE TABLE Eco_Carrito_Detalle (
    Carrito_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Detalle_Cantidad int NULL,
    Detalle_Id int NULL
)
GO

-- TEcoArticulo.2.vb:24
CREATE TABLE Eco_Casa (
    Emp_Id int NULL,
    Casa_Id int NULL,
    Casa_Nombre varchar(255) NULL,
    Casa_Estado varchar(255) NULL,
    Casa_Fec_Actualizacion datetime NULL
)
GO

-- TEcoArticulo.11.vb:39
CREATE TABLE Eco_Categoria_Articulo (
    Emp_Id int NULL,
    Categoria_Id int NULL,
    Categoria_Nombre varchar(255) NULL,
    Categoria_Estado varchar(255) NULL,
    Categoria_Imagen_Menu varchar(255) NULL,
    Categoria_Imagen_Header varchar(255) NULL,
    Categoria_Etiqueta_Titulo varchar(255) NULL,
    Categoria_Meta_Descripcion varchar(255) NULL,
    Categoria_Fec_Actualizacion datetime NULL
)
GO

-- TEcoEsquemaSeccion.vb:124
CREATE TABLE Eco_Contenido_Orden (
    Contenido_Orden_Id int NULL,
    Contenido_Orden_Orden int NULL,
    Contenido_Orden_Tipo int NULL,
    Contenido_Orden_Nombre varchar(255) NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Contenido_Orden_Usuario_Id int NULL,
    Contenido_Orden_Fec_Actualizacion datetime NULL
)
GO

-- TEcoArticulo.2.vb:32
CREATE TABLE Eco_Departamento (
    Emp_Id int NULL,
    Depto_Id int NULL,
    Depto_Estado varchar(255) NULL,
    Depto_Imagen_Menu varchar(255) NULL,
    Depto_Imagen_Header varchar(255) NULL,
    Depto_Nombre varchar(255) NULL,
    Depto_Etiqueta_Titulo varchar(255) NULL,
    Depto_Meta_Descripcion varchar(255) NULL,
    Depto_Fec_Actualizacion datetime NULL
)
GO

-- TEcoGastoEnvio.vb:101
CREATE TABLE Eco_Gasto_Envio (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Gasto_Nombre varchar(255) NULL,
    Usuario_Id int NULL,
    Gasto_Peso_Base_Maximo decimal(18,4) NULL,
    Gasto_Monto_Base_Maximo float NULL,
    Gasto_Monto_Peso_Extra float NULL,
    Gasto_Retiro_En_Tienda bit NULL,
    Gasto_Fec_Actualizacion datetime NULL,
    Gasto_Id int IDENTITY(1,1) NOT NULL
)
GO

-- TEcoGastoEnvioXArticulo.vb:118
CREATE TABLE Eco_Gasto_Envio_X_Articulo (
    Emp_id smallint NULL,
    Gasto_Id int NULL,
    Articulo_id varchar(255) NULL,
    GEXA_Monto float NULL,
    Usuario_Id int NULL,
    GEXA_Fec_Actualizacion datetime NULL
)
GO

-- TEcoGastoEnvio.vb:300
CREATE TABLE Eco_Gasto_Envio_X_Nivel (
    Emp_Id int NULL,
    Suc_id int NULL,
    Nivel1_Id int NULL,
    Nivel2_Id int NULL,
    Nivel3_Id int NULL,
    Gasto_Id int NULL,
    CC_Id int NULL,
    Zona_Id int NULL
)
GO

-- TEcoGastoEnvioXNivel2.vb:144
CREATE TABLE Eco_Gasto_Envio_X_Nivel2 (
    Emp_id smallint NULL,
    Gasto_Id int NULL,
    Nivel1_Id int NULL,
    Nivel2_Id int NULL
)
GO

-- TEcoArticulo.11.vb:14
CREATE TABLE Eco_Historial_Socio_Articulo (
    Emp_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Suc_Id int NULL,
    Historial_Fec_Actualizacion datetime NULL,
    Socio_Id bigint NULL
)
GO

-- TEcoGastoEnvioXNivel.vb:178
CREATE TABLE Eco_Nivel1 (
    Nivel1_Nombre varchar(255) NULL,
    Emp_id int NULL,
    Nivel1_id int NULL,
    Nivel1_Estado varchar(255) NULL,
    Nivel1_Fec_Actualizacion datetime NULL
)
GO

-- TEcoGastoEnvioXNivel.vb:179
CREATE TABLE Eco_Nivel2 (
    Emp_id int NULL,
    Nivel2_id int NULL,
    Nivel1_id int NULL,
    Nivel2_Nombre varchar(255) NULL,
    Nivel2_Fec_Actualizacion datetime NULL,
    Nivel2_Estado varchar(255) NULL
)
GO

-- TEcoGastoEnvioXNivel.vb:180
CREATE TABLE Eco_Nivel3 (
    Nivel3_Nombre varchar(255) NULL,
    Emp_id int NULL,
    Nivel1_id int NULL,
    Nivel2_id int NULL,
    Nivel3_id int NULL,
    Nivel3_Fec_Actualizacion datetime NULL
)
GO

-- TEcoParametroEmpresa.vb:137
CREATE TABLE Eco_Parametro_Empresa (
    Eco_Parametro_Nombre varchar(255) NULL,
    Eco_Parametro_Valor varchar(255) NULL,
    Emp_Id smallint NULL,
    Eco_Parametro_Fec_Actualizacion datetime NULL
)
GO

-- TEcoSucursal.vb:536
CREATE TABLE Eco_Parametro_Sucursal (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Parametro_Nombre varchar(255) NULL,
    Parametro_Valor varchar(255) NULL
)
GO

-- TEcoArticulo.4.vb:45
CREATE TABLE Eco_SubCategoria_Articulo (
    Emp_Id int NULL,
    Categoria_Id int NULL,
    SubCategoria_Id int NULL,
    SubCategoria_Nombre varchar(255) NULL,
    SubCategoria_Etiqueta_Titulo varchar(255) NULL,
    SubCategoria_Meta_Descripcion varchar(255) NULL,
    SubCategoria_Imagen_Menu varchar(255) NULL,
    SubCategoria_Imagen_Header varchar(255) NULL,
    SubCategoria_Fec_Actualizacion datetime NULL
)
GO

-- TEcoGastoEnvio.vb:182
CREATE TABLE Eco_Sucursal (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Suc_Nombre varchar(255) NULL,
    Suc_Ecommerce bit NULL,
    Suc_Activo bit NULL,
    Nivel1_id int NULL,
    Nivel2_id int NULL,
    Nivel3_id int NULL,
    Suc_Direccion varchar(255) NULL,
    Suc_Email varchar(255) NULL,
    Suc_Fax varchar(255) NULL,
    Suc_Telefono varchar(255) NULL,
    Suc_Fec_Actualizacion datetime NULL,
    Suc_Facebook varchar(255) NULL,
    Suc_Instagram varchar(255) NULL,
    Suc_Twitter varchar(255) NULL,
    Suc_Pinterest varchar(255) NULL,
    Suc_Youtube varchar(255) NULL,
    Suc_Eco_Venta_Multiple_Suc bit NULL,
    Suc_Eco_EntregaDomicilio bit NULL,
    Suc_Eco_RecogerTienda bit NULL,
    Suc_Eco_TipoMenu smallint NULL,
    Suc_Eco_Etiqueta varchar(255) NULL,
    Suc_Horario varchar(255) NULL,
    Suc_Mobile_id int NULL,
    Sucursal_Estado varchar(255) NULL,
    Suc_Estado varchar(255) NULL
)
GO

-- TEcoOrden.vb:68
CREATE TABLE Eco_Tipo_Tarjeta (
    Tipo_Id int NULL,
    Emp_Id int NULL,
    Tipo_Nombre varchar(255) NULL,
    Tarjeta_Id int NULL,
    Tipo_Estado varchar(255) NULL,
    Tipo_CodigoSeguridad_Descripcion varchar(255) NULL,
    Tipo_CodigoSeguridad_Imagen varchar(255) NULL,
    Tipo_Fec_Actualizacion datetime NULL
)
GO

-- TEcoGastoEnvioXNivel.vb:181
CREATE TABLE Eco_Zona (
    Zona_Descripcion varchar(255) NULL,
    Emp_id smallint NULL,
    CC_id int NULL,
    Zona_id bigint NULL
)
GO

-- TEcoPromocionTerminoCondicion.vb:107
CREATE TABLE Promocion_Termino_Condicion (
    Emp_Id int NULL,
    Promocion_Id int NULL,
    Termino_Id int NULL,
    Suc_id int NULL,
    Termino_Tipo int NULL,
    Termino_Mensaje varchar(255) NULL,
    Termino_Fec_Actualizacion datetime NULL
)
GO
-- Tablas_Maestras.vb:223
CREATE TABLE Eco_Venta_Historial_Estado (
    Venta_Id int NULL,
    Venta_Estado varchar(10) NULL,
    Estado_Fecha datetime NULL,
    Estado_Comentario varchar(500) NULL
)
GO
