-- Tables of the Inventario services (007 WCFInventario/WCFInventarioAux/WCFHandheld over 015 TInventario)
-- that no other script creates. SQL Server script; one statement per batch.
-- Inv_Ajuste_Costo_*: cost adjustments (025 TAjusteCosto); the next Ajuste_Id is the max of header and history.
-- The insert names neither Consecutivo nor the dates, which Record_Load reads back.
CREATE TABLE Inv_Ajuste_Costo_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Ajuste_Id bigint NOT NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Ajuste_Tipo int NULL,
    Ajuste_Comentario varchar(500) NULL,
    Ajuste_Estado varchar(10) NULL,
    Ajuste_Usuario_Crea int NULL,
    Ajuste_Fecha_Crea datetime NULL DEFAULT GETDATE(),
    Ajuste_Usuario_Aplica int NULL,
    Ajuste_Fecha_Aplica datetime NULL DEFAULT GETDATE(),
    Ajuste_Costo_Actual float NULL,
    Ajuste_Costo_Nuevo float NULL,
    Ajuste_Costo_Diferencia float NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Ajuste_Id)
)
GO
CREATE TABLE Inv_Ajuste_Costo_Encabezado_Hist (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Ajuste_Id bigint NOT NULL,
    Consecutivo int NULL,
    Ajuste_Tipo int NULL,
    Ajuste_Comentario varchar(500) NULL,
    Ajuste_Estado varchar(10) NULL,
    Ajuste_Usuario_Crea int NULL,
    Ajuste_Fecha_Crea datetime NULL,
    Ajuste_Usuario_Aplica int NULL,
    Ajuste_Fecha_Aplica datetime NULL,
    Ajuste_Costo_Actual float NULL,
    Ajuste_Costo_Nuevo float NULL,
    Ajuste_Costo_Diferencia float NULL
)
GO
CREATE TABLE Inv_Ajuste_Costo_Detalle (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Ajuste_Id bigint NOT NULL,
    Suc_Id_Detalle int NULL,
    Detalle_Id int NOT NULL,
    Articulo_Id varchar(50) NULL,
    Articulo_Existencia float NULL,
    Detalle_Costo_Actual float NULL,
    Detalle_Costo_Nuevo float NULL,
    Detalle_Diferencia_Costo float NULL,
    Detalle_Codigo_Hijo varchar(50) NULL,
    Detalle_Codigo_Padre varchar(50) NULL,
    Detalle_Hijo_Hereda_Precio bit NULL,
    Detalle_Considera_Existencia bit NULL,
    Detalle_Factor_Unitario int NULL,
    Detalle_Modifica_Precio bit NULL
)
GO
-- Inv_Categoria_Conteo_*: physical counts by category (025 TCategoriaConteo).
CREATE TABLE Inv_Categoria_Conteo_Encabezado (
    Emp_id int NOT NULL,
    Suc_id int NOT NULL,
    Bodega_id int NOT NULL,
    Categoria_Conteo_id bigint NOT NULL,
    Categoria_Conteo_Comentario varchar(500) NULL,
    Categoria_Conteo_Fecha datetime NULL,
    Categoria_Conteo_Estado varchar(10) NULL,
    Categoria_Conteo_Fecha_Aplica datetime NULL,
    Usuario_Id int NULL,
    Categoria_Conteo_Usuario_Aplica int NULL,
    PRIMARY KEY (Emp_id, Suc_id, Bodega_id, Categoria_Conteo_id)
)
GO
CREATE TABLE INV_Categoria_Conteo_Detalle (
    Emp_id int NOT NULL,
    Suc_id int NOT NULL,
    Bodega_id int NOT NULL,
    Categoria_Conteo_id bigint NOT NULL,
    Detalle_Id int NOT NULL,
    Categoria_Id int NULL,
    Detalle_Conteo_Existencia float NULL,
    Detalle_Conteo_Cantidad float NULL,
    Detalle_Conteo_Diferencia float NULL,
    Detalle_Observaciones varchar(500) NULL
)
GO
-- Calculo_Factura: the invoices of an import costing (025 TCalculoFactura).
CREATE TABLE Calculo_Factura (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Calculo_Id bigint NOT NULL,
    Factura_Id bigint NOT NULL,
    Factura_moneda_id int NULL,
    Factura_proveedor_id int NULL,
    Factura_tipo int NULL,
    Factura_cxp bit NULL,
    Factura_subtotal_gravado float NULL,
    Factura_subtotal_exento float NULL,
    Factura_desc_gravado float NULL,
    Factura_desc_exento float NULL,
    Factura_impuesto float NULL,
    Factura_total float NULL,
    Factura_fecha datetime NULL,
    Detalle_Id int NULL,
    Moneda_id int NULL,
    Prov_id int NULL,
    Factura_tipo_id int NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Calculo_Id, Factura_Id)
)
GO
-- Sucursal_Operacion*: a branch's business day, opened and closed (020 TOperacionSucursal).
CREATE TABLE Sucursal_Operacion (
    Emp_id int NOT NULL,
    Suc_id int NOT NULL,
    Operacion_id int NOT NULL,
    Operacion_Usuario_Apertura int NULL,
    Operacion_Fecha_Apertura datetime NULL,
    Operacion_Usuario_Cierre int NULL,
    Operacion_Fecha_Cierre datetime NULL,
    Operacion_Estado varchar(10) NULL,
    PRIMARY KEY (Emp_id, Suc_id, Operacion_id)
)
GO
CREATE TABLE Sucursal_Operacion_Detalle (
    Emp_id int NOT NULL,
    Suc_id int NOT NULL,
    Operacion_id int NOT NULL,
    Linea_id int NOT NULL,
    Detalle_Tipo_Operacion varchar(10) NULL,
    Detalle_Tipo_Entidad varchar(10) NULL,
    Detalle_Entidad_id int NULL,
    Detalle_Tipo_documento varchar(10) NULL,
    Detalle_Documento_Id bigint NULL
)
GO
-- Recibo: the till receipts (020 TRecibo); opening a branch day reads their last number.
CREATE TABLE Recibo (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Recibo_Id int NOT NULL,
    Cierre_Id int NULL,
    Operacion_id int NULL,
    Suc_Documento int NULL,
    Caja_Documento int NULL,
    Documento_Id int NULL,
    Recibo_Fecha datetime NULL,
    Recibo_Total float NULL,
    Cliente_Id int NULL,
    Usuario_id int NULL,
    Recibo_FP_Efectivo float NULL,
    Recibo_FP_Tarjeta float NULL,
    Recibo_FP_Cheque float NULL,
    Recibo_FP_Monedero float NULL,
    Recibo_FP_NotaCredito float NULL,
    Recibo_FP_Cupon float NULL,
    Recibo_Redondeo float NULL,
    Saldo_Anterior float NULL,
    Guid varchar(50) NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Caja_Id, Recibo_Id)
)
GO
-- Recibo_Aplicar: each receipt is an instalment of its layaway (Apartado of TipoDoc_id 2 keyed by the receipt's
-- Suc_Documento, Caja_Documento, Documento_Id): it lowers the layaway's balance by its total and raises its paid amount by the same.
CREATE TRIGGER dbo.Recibo_Aplicar ON Recibo AFTER INSERT AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Apartado SET Apdo_Saldo = Apdo_Saldo - (SELECT SUM(I.Recibo_Total) FROM inserted I WHERE I.Emp_Id = Apartado.Emp_Id AND I.Suc_Documento = Apartado.Suc_Id
                                                   AND I.Caja_Documento = Apartado.Caja_Id AND I.Documento_Id = Apartado.Factura_Id),
                        Apdo_Cancelado = ISNULL(Apdo_Cancelado, 0) + (SELECT SUM(I.Recibo_Total) FROM inserted I WHERE I.Emp_Id = Apartado.Emp_Id AND I.Suc_Documento = Apartado.Suc_Id
                                                   AND I.Caja_Documento = Apartado.Caja_Id AND I.Documento_Id = Apartado.Factura_Id)
    WHERE TipoDoc_id = 2 AND EXISTS (SELECT 1 FROM inserted I WHERE I.Emp_Id = Apartado.Emp_Id AND I.Suc_Documento = Apartado.Suc_Id
                                     AND I.Caja_Documento = Apartado.Caja_Id AND I.Documento_Id = Apartado.Factura_Id)
END
GO
-- The branch points at its open business day (020 TOperacionSucursal.ActualizarSucursal).
ALTER TABLE Sucursal ADD Operacion_id int NULL
GO
-- Pedido_Encabezado: store orders to the CEDI (025 TPedido).
CREATE TABLE Pedido_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Pedido_Id int NOT NULL,
    CEDI_Id int NULL,
    Bodega_Cedi int NULL,
    Orden_Id int NULL,
    Pedido_Tipo int NULL,
    Pedido_Prefactura int NULL,
    Pedido_Costo_Bruto float NULL,
    Pedido_Descuento float NULL,
    Pedido_Impuesto float NULL,
    Pedido_Costo_Neto float NULL,
    Pedido_Estado varchar(10) NULL,
    Pedido_Usuario_Crea int NULL,
    Pedido_Fecha_Crea datetime NULL,
    Pedido_Fecha_Aplica datetime NULL,
    Pedido_Usuario_Aplica int NULL,
    Pedido_Fecha_Anula datetime NULL,
    Pedido_Usuario_Anula int NULL,
    Pedido_Fecha_Prepara datetime NULL,
    Pedido_Usuario_Prepara int NULL,
    Pedido_Lineas int NULL,
    Pedido_Cantidad int NULL,
    Pedido_Costo_Neto_Dolar float NULL,
    Pedido_Tipo_Transito varchar(10) NULL,
    Pedido_Observacion varchar(255) NULL,
    Pedido_Sugerido bit NULL,
    Tipo_PVD int NULL,
    Pedido_Saldo_CEDI bit NULL,
    Pedido_Estado_Interfaz varchar(10) NOT NULL DEFAULT 'NA',
    Tipo_Articulo_Id int NOT NULL DEFAULT 0,
    Pedido_Transporte bit NOT NULL DEFAULT 0,
    Cliente_Id int NULL,
    Prov_Id int NULL,
    Agencia_Id int NULL,
    Pedido_Factura_Directo bit NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Pedido_Id)
)
GO
-- Stock of an article by branch and warehouse (025 TAXBXS.ListKey) reads these besides the catalog's columns.
ALTER TABLE Articulo ADD Articulo_Aplica_Lote bit NOT NULL DEFAULT 0
GO
ALTER TABLE Articulo ADD Articulo_Vence bit NOT NULL DEFAULT 0
GO
ALTER TABLE Articulo ADD Articulo_Dias_Vence int NOT NULL DEFAULT 0
GO
ALTER TABLE Articulo_x_Sucursal ADD AxS_Activo bit NULL
GO
-- INV_Conteo_Encabezado: physical counts per branch, warehouse and type (025 TConteoProducto).
CREATE TABLE INV_Conteo_Encabezado (
    Emp_id int NOT NULL,
    Suc_id int NOT NULL,
    Bodega_id int NOT NULL,
    Conteo_Tipo int NOT NULL,
    Conteo_id int NOT NULL,
    Conteo_Fecha_Inicio datetime NULL,
    Conteo_Fecha datetime NULL,
    Conteo_Estado varchar(10) NULL,
    Conteo_Fecha_Aplica datetime NULL,
    Conteo_Usuario_Aplica int NULL,
    Mov_Id_Entrada int NULL DEFAULT 0,
    Mov_Id_Salida int NULL DEFAULT 0,
    Conteo_Tipo_TF int NULL,
    PRIMARY KEY (Emp_id, Suc_id, Bodega_id, Conteo_Tipo, Conteo_id)
)
GO
-- Inv_Compra_Dirigida_Encabezado: directed purchases (025 TCompraDirigida).
CREATE TABLE Inv_Compra_Dirigida_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    CDirigida_Id bigint NOT NULL,
    Bodega_Id int NULL,
    Prov_Id int NULL,
    Agencia_Id int NULL,
    CDirigida_Descuento_Global float NULL,
    CDirigida_Observacion varchar(500) NULL,
    CDirigida_Costo_Bruto float NULL,
    CDirigida_Descuento float NULL,
    CDirigida_Impuesto float NULL,
    CDirigida_Gasto float NULL,
    CDirigida_Bonificacion_Monto float NULL,
    CDirigida_Estado varchar(10) NULL,
    CDirigida_Fecha_Crea datetime NULL,
    CDirigida_Usuario_Crea int NULL,
    CDirigida_Fecha_Anula datetime NULL,
    CDirigida_Usuario_Anula int NULL,
    CDirigida_Fecha_Aplica datetime NULL,
    CDirigida_Usuario_Aplica int NULL,
    CDirigida_Fecha_Entrada_Estimada datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, CDirigida_Id)
)
GO
-- Boleta_Local_Encabezado(_Hist): local goods receipts and their history (025 TBoletaLocal).
CREATE TABLE Boleta_Local_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Boleta_Id int NOT NULL,
    Orden_Id int NULL,
    Prov_Id int NULL,
    Agencia_Id int NULL,
    Usuario_Id int NULL,
    Boleta_Fecha datetime NULL,
    Boleta_Subtotal float NULL,
    Boleta_Descuento float NULL,
    Boleta_Impuesto float NULL,
    Boleta_Gasto float NULL,
    Boleta_Total float NULL,
    Boleta_Bonificacion_Monto float NULL,
    Boleta_Estado varchar(10) NULL,
    Boleta_Fecha_Aplica datetime NULL,
    Boleta_Usuario_Aplica int NULL,
    Boleta_Fecha_Calculo datetime NULL,
    Boleta_Usuario_Calculo int NULL,
    Boleta_Subtotal_Dolar float NULL,
    Prov_Distribuye bit NULL,
    Boleta_Gasto_Externo float NULL,
    Boleta_Gasto_Externo_Prorrateo bit NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id)
)
GO
CREATE TABLE Boleta_Local_Encabezado_Hist (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Boleta_Id int NOT NULL,
    Orden_Id int NULL,
    Prov_Id int NULL,
    Agencia_Id int NULL,
    Usuario_Id int NULL,
    Boleta_Fecha datetime NULL,
    Boleta_Subtotal float NULL,
    Boleta_Descuento float NULL,
    Boleta_Impuesto float NULL,
    Boleta_Gasto float NULL,
    Boleta_Total float NULL,
    Boleta_Bonificacion_Monto float NULL,
    Boleta_Estado varchar(10) NULL,
    Boleta_Fecha_Aplica datetime NULL,
    Boleta_Usuario_Aplica int NULL,
    Boleta_Fecha_Calculo datetime NULL,
    Boleta_Usuario_Calculo int NULL,
    Boleta_Subtotal_Dolar float NULL,
    Prov_Distribuye bit NULL,
    Boleta_Gasto_Externo float NULL,
    Boleta_Gasto_Externo_Prorrateo bit NULL
)
GO
-- Proveedor: the suppliers (011 TProveedor); purchase orders join it for the supplier's name.
CREATE TABLE Proveedor (
    Emp_Id int NOT NULL,
    Prov_Id int NOT NULL,
    Categoria_Id int NULL,
    SubCategoria_Id int NULL,
    Moneda_Id int NULL,
    Pais_Id int NULL,
    Prov_Nombre varchar(255) NULL,
    Prov_Cedula varchar(50) NULL,
    Prov_Direccion varchar(500) NULL,
    Prov_Email varchar(255) NULL,
    Prov_Fax varchar(50) NULL,
    Prov_Telefono varchar(50) NULL,
    Prov_URL varchar(255) NULL,
    Prov_Razon_Social varchar(255) NULL,
    Prov_Extranjero bit NULL,
    Prov_Fec_Actualizacion datetime NULL,
    Prov_Corporativo bit NULL,
    Prov_GLN varchar(50) NULL,
    Cadena_Id int NULL,
    Prov_distribuye bit NULL,
    Prov_descuento_financiero float NULL,
    Prov_dias_reposicion int NULL,
    Codigo_Interfaz varchar(50) NULL,
    Proveedor_Activo bit NULL,
    Prov_Clasificacion_Id int NULL,
    Prov_Tipo_Compra int NULL,
    Prov_Dias_Vencimiento_Compra int NULL,
    Prov_Custom1 varchar(255) NULL,
    Prov_Custom2 varchar(255) NULL,
    Prov_Custom3 varchar(255) NULL,
    Prov_Custom4 varchar(255) NULL,
    Prov_Custom5 varchar(255) NULL,
    PRIMARY KEY (Emp_Id, Prov_Id)
)
GO
-- Orden_Local_Encabezado: local purchase orders (025 TOrdenLocal).
CREATE TABLE Orden_Local_Encabezado (
    Orden_Estado_Interfaz varchar(255) NOT NULL DEFAULT 'NA',
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Orden_Id bigint NOT NULL,
    Bodega_Id int NULL,
    Prov_Id int NULL,
    Agencia_Id int NULL,
    Orden_Descuento_Global float NULL,
    Orden_Observacion varchar(500) NULL,
    Orden_Costo_Bruto float NULL,
    Orden_Descuento float NULL,
    Orden_ProntoPago float NOT NULL DEFAULT 0,
    Orden_Impuesto float NULL,
    Orden_Gasto float NULL,
    Orden_Bonificacion_Monto float NULL,
    Orden_Tipo_Transito varchar(10) NULL,
    Orden_Costo_Neto float NULL,
    Orden_Estado varchar(10) NULL,
    Orden_Consignacion bit NULL,
    Orden_Fecha_Crea datetime NULL,
    Orden_Usuario_Crea int NULL,
    Orden_Fecha_Aplica datetime NULL,
    Orden_Usuario_Aplica int NULL,
    Orden_Fecha_Anula datetime NULL,
    Orden_Usuario_Anula int NULL,
    Prov_distribuye bit NULL,
    Orden_Fecha_Entrada_Estimada datetime NULL,
    Orden_Descuento_Financiero float NULL,
    Orden_Dias_Descuento_Financiero int NULL,
    Orden_Contador int NOT NULL DEFAULT 0,
    Orden_Costo_Neto_Dolar float NULL,
    Orden_Compra_Dirigida_Id int NULL,
    Pedido_Id int NOT NULL DEFAULT 0,
    PRIMARY KEY (Emp_Id, Suc_Id, Orden_Id)
)
GO
-- Bodega: the warehouses of a branch (011 TBodega); foreign purchase orders join it for the warehouse's name.
CREATE TABLE Bodega (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Bodega_Nombre varchar(255) NULL,
    Bodega_Email varchar(255) NULL,
    Bodega_Responsable varchar(255) NULL,
    Bodega_Default_Apartado bit NULL,
    Bodega_Default_Facturacion bit NULL,
    Bodega_Existencia_Disponible bit NULL,
    Bodega_Conversion_Automatica_Hijos_Padres bit NULL,
    Bodega_Fec_Actualizacion datetime NULL,
    Prov_Id int NULL,
    Prov_Nombre varchar(200) NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Bodega_Id)
)
GO
-- Orden_Exterior_Encabezado: foreign purchase orders (025 TOrdenExterior).
CREATE TABLE Orden_Exterior_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Orden_Id int NOT NULL,
    Aduana_Id int NULL,
    Bodega_Id int NULL,
    Incoterm_Id int NULL,
    Moneda_Id int NULL,
    Pais_Id int NULL,
    Prov_Id int NULL,
    Transporte_Id int NULL,
    Orden_Fecha_Entrega datetime NULL,
    Orden_Fecha_Confirmacion datetime NULL,
    Orden_Fecha_Embarque datetime NULL,
    Orden_Fecha_Arribo datetime NULL,
    Orden_Tipo_Transito varchar(10) NULL,
    Orden_Comentario varchar(500) NULL,
    Orden_Costo_Bruto float NULL,
    Orden_Costo_Neto float NULL,
    Orden_Descuento float NULL,
    Orden_ProntoPago float NULL,
    Orden_Descuento_Global float NULL,
    Orden_Impuesto float NULL,
    Orden_Estado varchar(10) NULL,
    Orden_Fecha_Crea datetime NULL,
    Orden_Usuario_Crea int NULL,
    Orden_Fecha_Aplica datetime NULL,
    Orden_Usuario_Aplica int NULL,
    Orden_Fecha_Anula datetime NULL,
    Orden_Usuario_Anula int NULL,
    Orden_Consignacion bit NULL,
    Orden_Fecha_Fiscal datetime NULL,
    Orden_Usuario_Fiscal int NULL,
    Orden_Costo_Neto_Dolar float NULL,
    Orden_Cubicaje_Total float NULL,
    Orden_Cubicaje_Unidad varchar(10) NULL,
    Orden_Tiene_Entrada bit NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Orden_Id)
)
GO
