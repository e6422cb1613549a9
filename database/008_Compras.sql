-- Compras tables (008_WELVAVEXCompras): the purchase suggestion, its lines and discounts, and the
-- supplier agency costs and discount definitions a supplier change reads. Columns read from the
-- code (TSugerido*, TSugeridoDetalle, TReg* records in 002). SQL Server script; one statement per
-- batch.
-- Sugerido_Encabezado: one suggestion per Emp_ID and Sugerido_ID; Sugerido_Estado AP = applied.
CREATE TABLE Sugerido_Encabezado (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL,
    Sugerido_Tipo int NULL,
    Centro_Compras int NULL,
    Sugerido_Consignacion bit NULL,
    Sugerido_Redondeo_Dum14 bit NULL,
    Sugerido_Total float NULL,
    Sugerido_Lineas int NULL,
    Sugerido_Estado varchar(2) NULL,
    Sugerido_Parametros varchar(max) NULL,
    Sugerido_Usuario_Crea int NULL,
    Sugerido_Fecha_Crea datetime NULL,
    Sugerido_Usuario_Calcula int NULL,
    Sugerido_Fecha_Calcula datetime NULL,
    Sugerido_Usuario_Aplica int NULL,
    Sugerido_Fecha_Aplica datetime NULL,
    Sugerido_Usuario_Anula int NULL,
    Sugerido_Fecha_Anula datetime NULL,
    Sugerido_Recibe_CEDI int NULL,
    Sugerido_Tipo_PVD int NULL,
    Sugerido_Incluye_Demanda bit NULL,
    Sugerido_Incluye_Pedido_Esp bit NULL,
    Sugerido_Carga_Excel bit NULL,
    PRIMARY KEY (Emp_ID, Sugerido_ID)
)
GO
-- Sugerido_Detalle: a line per branch and article, keyed by Emp_ID, Sugerido_ID and Linea_ID.
CREATE TABLE Sugerido_Detalle (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL,
    Linea_ID int NOT NULL,
    Suc_ID int NULL,
    Articulo_ID varchar(50) NULL,
    Proveedor_ID int NULL,
    Casa_Id int NULL,
    Existencia float NULL,
    Existencia_Sucursal float NULL,
    Existencia_CEDI float NULL,
    Transito float NULL,
    Comprometido float NULL,
    Minimo_Existencia float NULL,
    Maximo_Existencia float NULL,
    Rotacion_EnDias bit NULL,
    PromedioVentaDiaria float NULL,
    PVD_Mensual float NULL,
    Sugerido float NULL,
    Cantidad float NULL,
    Cantidad_Minima float NULL,
    Factor_Empaque float NULL,
    Bonificado int NULL,
    Bonificacion_Monto float NULL,
    Costo float NULL,
    Costo_Promedio float NULL,
    Precio_IVI float NULL,
    ProntoPago float NULL,
    Descuento float NULL,
    ABC varchar(5) NULL,
    Detalle_Pedido_Esp int NULL,
    Detalle_Demanda int NULL,
    PRIMARY KEY (Emp_ID, Sugerido_ID, Linea_ID)
)
GO
-- Sugerido_Descuento: the discount definitions applied to an article of the suggestion.
CREATE TABLE Sugerido_Descuento (
    Emp_Id int NOT NULL,
    Sugerido_Id int NOT NULL,
    Prov_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    DefDesc_Id int NOT NULL,
    Detalle_Desc_Porc float NULL,
    Detalle_Desc_Monto float NULL
)
GO
-- Sugerido_Costo, Sugerido_Pedido_Especial, Sugerido_Demanda: rows the generating procedure
-- keeps per suggestion; this part's code only deletes them by Emp_ID and Sugerido_ID.
CREATE TABLE Sugerido_Costo (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL
)
GO
CREATE TABLE Sugerido_Pedido_Especial (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL
)
GO
CREATE TABLE Sugerido_Demanda (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL
)
GO
-- Sugerido_Pedido_Orden_Detalle: the orders applying a suggestion made (Tipo_Doc LOC = local
-- order, EXT = foreign order); e-mailing the suppliers walks them.
CREATE TABLE Sugerido_Pedido_Orden_Detalle (
    Emp_Id int NOT NULL,
    Sugerido_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Documento_ID bigint NOT NULL,
    Tipo_Doc varchar(3) NULL
)
GO
-- Proveedor_Agencia: a supplier's agencies (the first one gives the agency of a supplier change).
CREATE TABLE Proveedor_Agencia (
    Emp_Id int NOT NULL,
    Prov_Id int NOT NULL,
    Agencia_Id int NOT NULL,
    Agencia_Nombre varchar(100) NULL,
    Agencia_Email varchar(200) NULL,
    PRIMARY KEY (Emp_Id, Prov_Id, Agencia_Id)
)
GO
-- Articulo_x_Proveedor_Agencia: an article's cost at a supplier agency.
CREATE TABLE Articulo_x_Proveedor_Agencia (
    AxPA_Impuesto_Especifico float NULL, Cotizacion_Cliente varchar(255) NULL,
    Emp_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Prov_Id int NOT NULL,
    Agencia_Id int NOT NULL,
    AxPA_Costo float NULL,
    AxPA_Bonificacion_Monto float NULL,
    AxPA_Monto_Estiba float NULL,
    AxPA_Desc_Comercial int NULL,
    AxPA_Desc_Financiero int NULL,
    AxPA_Disponible bit NULL,
    AxPA_Factor_Empaque float NULL,
    AxPA_Fec_Actualizacion datetime NULL,
    AxPA_Parte varchar(255) NULL,
    AxPA_Precio_Maximo decimal(18,4) NULL,
    PRIMARY KEY (Emp_Id, Articulo_Id, Prov_Id, Agencia_Id)
)
GO
-- Prov_Def_Descuentos: discount definitions; DefDesc_Aplica_Fecha 1 = only within the dates of
-- the article's row in Articulo_Prov_Agencia_Descuento.
CREATE TABLE Prov_Def_Descuentos (
    Emp_Id int NOT NULL,
    DefDesc_Id int NOT NULL,
    DefDesc_Nombre varchar(100) NULL,
    DefDesc_Aplica_Fecha bit NULL,
    PRIMARY KEY (Emp_Id, DefDesc_Id),
    DefDesc_Aplica_Precio bit NULL,
    DefDesc_Fec_Actualizacion datetime NULL
)
GO
-- Articulo_Prov_Agencia_Descuento: the percentage of a definition for an article at an agency;
-- the dates are yyyymmdd text, compared with today's date in that form (style 112).
CREATE TABLE Articulo_Prov_Agencia_Descuento (
    Emp_Id int NOT NULL,
    Prov_Id int NOT NULL,
    Agencia_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    DefDesc_Id int NOT NULL,
    Detalle_Porcentaje float NULL,
    Detalle_Fecha_Inicial varchar(8) NULL,
    Detalle_Fecha_Final varchar(8) NULL,
    Detalle_Fec_Actualizacion datetime NULL
)
GO
-- Counters and functions (issue 33)
-- EsquemaEmail: the mail templates, one row per section and position of a mail type (TSugerido.EnviarEmail,
-- 025 TOrdenLocal/TOrdenExterior, 020 TEnvioCorreo.Genera_HTML, 027 TGeneral through ufn_EsquemaEmail).
CREATE TABLE EsquemaEmail (
    Email_Tipo int NOT NULL,
    Email_Seccion int NOT NULL,
    Email_Posicion int NOT NULL,
    Email_Html varchar(max) NULL,
    Email_Etiquetas varchar(500) NULL,
    Email_Cambiar_Posicion bit NULL,
    Email_Parametros int NULL,
    PRIMARY KEY (Email_Tipo, Email_Seccion, Email_Posicion)
)
GO
-- Tables first read by 008 (suggestion, purchase centre, negotiation, catalogues it joins).
-- Articulo_Bonificacion: first read at TSugeridoDetalle.vb.
CREATE TABLE Articulo_Bonificacion (
    Bonificacion_Cantidad float NULL,
    Bonificacion_Bonificacion float NULL,
    emp_id int NULL,
    Prov_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Bonificacion_Fec_Actualizacion datetime NULL,
    Articulo_Nombre varchar(200) NULL
)
GO
-- Articulo_Prov_Descuento: first read at TSugerido.4.vb.
CREATE TABLE Articulo_Prov_Descuento (
    DefDesc_Id int NULL,
    Detalle_Porcentaje float NULL,
    Emp_Id int NULL,
    Prov_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Fecha_Inicial datetime NULL,
    Detalle_Fecha_Final datetime NULL,
    Detalle_Fec_Actualizacion datetime NULL
)
GO
-- Boleta_CEDI_Encabezado: first read at TSugerido.2.vb.
CREATE TABLE Boleta_CEDI_Encabezado (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Pedido_Id int NULL,
    SubPedido_Id int NULL,
    Consecutivo int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Cedi_Id int NULL,
    Guia_Id int NULL,
    Boleta_Usuario_Crea int NULL,
    Boleta_Fecha_Crea datetime NULL,
    Boleta_Usuario_Aplica int NULL,
    Boleta_Fecha_Aplica datetime NULL,
    Boleta_Costo_Bruto float NULL,
    Boleta_Descuento float NULL,
    Boleta_Impuesto float NULL,
    Boleta_Costo_Neto float NULL,
    Boleta_Estado varchar(200) NULL,
    Prov_distribuye bit NULL,
    Boleta_Cedi_Observacion varchar(200) NULL,
    Boleta_Fecha_Recibe_Prov datetime NULL,
    Boleta_Costo_Neto_Dolar float NULL
)
GO
-- Casa: first read at TSugeridoDetalle.vb.
CREATE TABLE Casa (
    Casa_Nombre varchar(200) NULL,
    Emp_Id int NULL,
    Casa_Id int NULL,
    Categoria_Id int NULL,
    Prov_Id int NULL,
    Suc_Id int NULL
)
GO
-- Categoria_Articulo: first read at TSugerido.3.vb.
CREATE TABLE Categoria_Articulo (
    Categoria_Id int NULL,
    Emp_Id int NULL,
    Categoria_Nombre varchar(200) NULL,
    Articulo_Id varchar(50) NULL,
    Categoria_Fec_Actualizacion datetime NULL,
    Categoria_Etiqueta_Titulo varchar(200) NULL,
    Categoria_Meta_Descripcion varchar(200) NULL,
    Categoria_Imagen_Menu varchar(200) NULL,
    Categoria_Imagen_Header varchar(200) NULL
)
GO
-- centrocompras_detalle: first read at TSugerido.3.vb.
CREATE TABLE centrocompras_detalle (
    Emp_Id int NULL,
    CC_Id int NULL,
    Suc_Id int NULL,
    CC_Fec_Actualizacion datetime NULL
)
GO
-- CentroCompras_Encabezado: first read at TSugerido.4.vb.
CREATE TABLE CentroCompras_Encabezado (
    Sugerido_ID int NULL,
    Emp_ID int NULL,
    Cc_Id int NULL,
    CC_Nombre varchar(200) NULL,
    CC_Activo bit NULL,
    CC_Suc_Destino_Excesos int NULL,
    CC_Fec_Actualizacion datetime NULL
)
GO
-- EsquemaEmail: first read at TSugerido.8.vb.
CREATE TABLE EsquemaEmail (
    Email_Seccion int NULL,
    Email_Html varchar(200) NULL,
    Email_Etiquetas varchar(200) NULL,
    Email_Tipo int NULL,
    Email_Posicion varchar(200) NULL,
    Email_Parametros varchar(200) NULL
)
GO
-- Impuesto_Articulo: first read at TSugerido.6.vb.
CREATE TABLE Impuesto_Articulo (
    Emp_id int NULL,
    Articulo_Id varchar(50) NULL,
    Impuesto_id int NULL,
    Consecutivo int NULL,
    Impuesto_Monto float NULL,
    Impuesto_Fec_Actualizacion datetime NULL,
    Impuesto_Porcentaje float NULL,
    AxC_Activo bit NULL,
    Bodega_Id int NULL,
    Suc_Id int NULL
)
GO
-- Impuesto_Sucursal: first read at TSugerido.6.vb.
CREATE TABLE Impuesto_Sucursal (
    Emp_id int NULL,
    Impuesto_id int NULL,
    Suc_Id int NULL,
    Impuesto_Aplica_Venta bit NULL,
    Impuesto_Porcentaje float NULL,
    Impuesto_Aplica_Compra bit NULL,
    Impuesto_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    Articulo_Codigo_Principal varchar(200) NULL,
    Articulo_Decimales varchar(200) NULL,
    Articulo_Id int NULL,
    Articulo_Nombre varchar(200) NULL,
    Sugerido_Id int NULL
)
GO
-- Inv_Cola_SugeridoDistribuido: first read at TSugerido.4.vb.
CREATE TABLE Inv_Cola_SugeridoDistribuido (
    Emp_Id int NULL,
    CEDI_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL
)
GO
-- SubCategoria_Articulo: first read at TSugerido.3.vb.
CREATE TABLE SubCategoria_Articulo (
    SubCategoria_Id int NULL,
    Emp_Id int NULL,
    Categoria_Id int NULL,
    SubCategoria_Nombre varchar(200) NULL,
    SubCategoria_Fec_Actualizacion datetime NULL,
    SubCategoria_Etiqueta_Titulo varchar(200) NULL,
    SubCategoria_Meta_Descripcion varchar(200) NULL,
    SubCategoria_Imagen_Menu varchar(200) NULL,
    SubCategoria_Imagen_Header varchar(200) NULL,
    Consecutivo int NULL
)
GO
-- Sugerido_Monitor_Distribucion: first read at TSugerido.2.vb.
CREATE TABLE Sugerido_Monitor_Distribucion (
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Dist_id bigint NULL,
    Sugerido_Id int NULL,
    Emp_Id int NULL,
    CEDI_Id int NULL,
    Orden_Id int NULL,
    Suc_Id int NULL,
    Estado varchar(200) NULL,
    Boleta_id_Suc_Entrada int NULL,
    Fecha_Recepcion datetime NULL,
    Pedido_Id int NULL,
    Bodega_Id_Suc_Entrada int NULL
)
GO
-- Sugerido_Negociacion_Proveedor: first read at TSugeridoNegociacionProveedor.vb.
CREATE TABLE Sugerido_Negociacion_Proveedor (
    Emp_ID int NULL,
    Sugerido_ID int NULL,
    Prov_ID int NULL,
    Prov_distribuye bit NULL,
    Sugerido_Cedi int NULL,
    Sugerido_Fecha_Entrada_Estimada datetime NULL,
    Sugerido_Descuento_Financiero float NULL,
    Sugerido_Dias_Descuento_Financiero int NULL
)
GO
