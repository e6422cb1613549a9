-- Inventario tables (025_WELVAVEXInventario). SQL Server script; one statement per batch.
-- Mov_Inventario_Encabezado: the header of an inventory movement (adjustment, cost adjustment,
-- transfer, production), read by TMovimiento.ListKey/ListMovimiento and rewritten by
-- Actualizar_Encabezado when the movement is applied.
CREATE TABLE Mov_Inventario_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Mov_Id int NOT NULL,
    Tipo_Id int NULL,
    Usuario_Id int NULL,
    Suc_Destino int NULL,
    Bodega_Destino int NULL,
    Mov_Tipo_Ajuste int NOT NULL,
    Mov_Fecha datetime NULL,
    Mov_Fecha_Aplicado datetime NULL,
    Mov_Fecha_Anulado datetime NULL,
    Mov_Fecha_Despachado datetime NULL,
    Mov_Fecha_Impreso datetime NULL,
    Mov_Fecha_Ingreso datetime NULL,
    Mov_Fecha_Recibido datetime NULL,
    Mov_Subtotal float NULL,
    Mov_Total float NULL,
    Mov_Precio_Total float NULL,
    Mov_Subtotal_Dolar float NULL,
    Mov_Subtotal_Ant_Dolar float NULL,
    Mov_Comentario varchar(500) NULL,
    Mov_Estado varchar(2) NOT NULL,
    Mov_Utilizado bit NULL,
    Mov_Interbodega bit NULL,
    Mov_Aplicar_Consignacion bit NULL,
    Mov_Usuario_Aplica int NULL,
    Mov_Usuario_Anula int NULL,
    Mov_Usuario_Recibe int NULL,
    Mov_Origen varchar(10) NULL,
    Mov_Numero bigint NULL,
    Serie_id varchar(20) NULL,
    Resolucion_id varchar(50) NULL,
    Resolucion_Fecha datetime NULL,
    Resolucion_Fec_Vencimiento datetime NULL,
    Resolucion_Doc_Inicio bigint NULL,
    Resolucion_Doc_Final bigint NULL,
    Resolucion_Tipo_Comprobante_FE varchar(10) NULL,
    Resolucion_Establecimiento int NULL,
    Resolucion_Punto_Emision int NULL,
    Mov_Estado_Interfaz varchar(2) NULL,
    Orden_Id bigint NOT NULL DEFAULT 0,
    Mov_Calc_Costo_Promedio bit NULL,
    Transporte_Id int NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Bodega_Id, Mov_Id)
)
GO
-- Inv_Cola_Comprometido: the committed-stock queue TColaComprometido.Insert (and the invoicing,
-- express and CEDI parts) write to: one signed quantity of an article per source document.
CREATE TABLE Inv_Cola_Comprometido (
    Detalle_Pedido varchar(255) NULL,
    Orden_Id int NULL,
    CC_Id int NULL,
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Cola_Fecha datetime NOT NULL,
    Cola_Cantidad float NOT NULL,
    Documento_Tipo varchar(10) NULL,
    Documento_Id bigint NULL
)
GO
-- Counters and functions
-- A comma list of article codes as rows (TMovimiento.ValidaExcelMasivo).
CREATE FUNCTION dbo.FN_Tabla(@Lista varchar(max)) RETURNS TABLE AS RETURN (
    SELECT CAST(value AS varchar(50)) AS Id FROM STRING_SPLIT(@Lista, ',') WHERE value <> ''
)
GO
-- The "Emp,Suc,Bod,Doc|..." list of sales documents (TNotaCreditoEncabezado) as rows.
CREATE FUNCTION dbo.FN_Tabla_Emp_Suc_Bod_Doc(@Lista varchar(max)) RETURNS TABLE AS RETURN (
    SELECT CAST(LEFT(V, P1 - 1) AS int) AS Emp_Id,
           CAST(SUBSTRING(V, P1 + 1, P2 - P1 - 1) AS int) AS Suc_Id,
           CAST(SUBSTRING(V, P2 + 1, P3 - P2 - 1) AS int) AS Bod_Id,
           CAST(SUBSTRING(V, P3 + 1, 20) AS bigint) AS Doc_Id
    FROM (SELECT V, P1, P2, CHARINDEX(',', V, P2 + 1) AS P3
          FROM (SELECT V, P1, CHARINDEX(',', V, P1 + 1) AS P2
                FROM (SELECT value AS V, CHARINDEX(',', value) AS P1 FROM STRING_SPLIT(@Lista, '|') WHERE value <> '') A) B) C
)
GO
-- Tables first read by 025 (movements, receipts, orders, costing, counts, deposits, picking, guides),
-- with the columns the code names for them.
-- Ajuste_Produccion_Detalle: first read at TAjuste.vb.
CREATE TABLE Ajuste_Produccion_Detalle (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Ajuste_Id int NULL,
    Ajuste_Costo float NULL,
    Articulo_Id varchar(50) NULL,
    Ajuste_Cantidad float NULL,
    Detalle_Id int NULL,
    Ajuste_Existencia int NULL,
    Ajuste_Costo_Dolar float NULL,
    Ajuste_Tipo_Cambio float NULL
)
GO
-- Ajuste_Produccion_Detalle_Composicion: first read at TAjuste.vb.
CREATE TABLE Ajuste_Produccion_Detalle_Composicion (
    Articulo_Id_Primario varchar(200) NULL,
    Ajuste_Composicion_Cantidad float NULL,
    Emp_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Suc_Id int NULL,
    Ajuste_Id int NULL,
    Bodega_Id int NULL,
    Detalle_Id int NULL,
    Composicion_Id int NULL,
    Ajuste_Cantidad float NULL,
    Ajuste_Existencia float NULL,
    Ajuste_Costo float NULL,
    Ajuste_Costo_Dolar float NULL,
    Ajuste_Tipo_Cambio float NULL
)
GO
-- Ajuste_Produccion_Detalle_Composicion_Lote: first read at TAjuste.vb.
CREATE TABLE Ajuste_Produccion_Detalle_Composicion_Lote (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Ajuste_Id int NULL,
    Detalle_Id int NULL,
    Composicion_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Articulo_Id_Primario varchar(200) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Cantidad float NULL,
    Lote_Fecha_Vencimiento varchar(200) NULL,
    Usuario_Id int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
-- Ajuste_Produccion_Encabezado: first read at TAjuste.vb.
CREATE TABLE Ajuste_Produccion_Encabezado (
    Usuario_Id int NULL,
    Ajuste_Fecha datetime NULL,
    Ajuste_Fecha_Aplicado datetime NULL,
    Ajuste_Fecha_Anulado datetime NULL,
    Ajuste_Fecha_Ingreso datetime NULL,
    Ajuste_Comentario varchar(200) NULL,
    Ajuste_Estado varchar(200) NULL,
    Ajuste_Usuario_Anula int NULL,
    Ajuste_Usuario_Aplica int NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Ajuste_Id int NULL
)
GO
-- Articulo_Composicion: first read at TAXBXS.vb.
CREATE TABLE Articulo_Composicion (
    Primario_Id varchar(200) NULL,
    Composicion_Cantidad float NULL,
    Emp_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Composicion_Fec_Actualizacion datetime NULL,
    Articulo_Activo bit NULL,
    Articulo_Aplica_Lote varchar(200) NULL,
    Articulo_Codigo_Principal varchar(200) NULL,
    Articulo_Compuesto bit NULL,
    Articulo_Decimales varchar(200) NULL,
    Articulo_DevuelveProveedor varchar(200) NULL,
    Articulo_Dias_Vence varchar(200) NULL,
    Articulo_Nombre varchar(200) NULL,
    Articulo_Ultimo_costo float NULL,
    Articulo_Vence varchar(200) NULL
)
GO
-- Articulo_Lote: first read at TBoletaLocal.18.vb.
CREATE TABLE Articulo_Lote (
    Articulo_Id varchar(50) NULL,
    Emp_Id int NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Estado int NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Lote_Fecha_Ingreso datetime NULL,
    Lote_Usuario_Modifica int NULL,
    Lote_Fecha_Ultima_Entrada varchar(200) NULL,
    Lote_Fecha_Ultima_Salida varchar(200) NULL,
    Fecha_Actualizacion datetime NULL,
    Lote_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    Id_Lote int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Detalle_Existente bit NULL,
    Lote_Cantidad float NULL,
    Suc_Id int NULL,
    Usuario_Id int NULL
)
GO
-- Articulo_Tipo_Presentacion: first read at TConteoProducto.vb.
CREATE TABLE Articulo_Tipo_Presentacion (
    Tipo_Cantidad_Equivalencia float NULL,
    Emp_Id int NULL,
    Tipo_Presentacion_Id int NULL,
    Articulo_Id varchar(50) NULL
)
GO
-- Articulo_x_Bodega_x_Lote: first read at WELVAVEX.Inventario.Movimiento.vb.
CREATE TABLE Articulo_x_Bodega_x_Lote (
    Lote_Numero varchar(200) NULL,
    AxL_Existencia money NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Emp_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Conteo_Id int NULL,
    Conteo_Tipo float NULL,
    Lote_Cantidad float NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Lote_Existencia float NULL
)
GO
-- Boleta_CEDI_Detalle: first read at TBoletaCedi.vb.
CREATE TABLE Boleta_CEDI_Detalle (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Bulto float NULL,
    Detalle_Cantidad float NULL,
    Detalle_Costo_Bruto float NULL,
    Detalle_Descuento float NULL,
    Detalle_Impuesto float NULL,
    Detalle_Costo_Neto float NULL,
    Detalle_Costo_Neto_Dolar float NULL,
    Detalle_Tipo_Cambio money NULL,
    Detalle_Cantidad_Recibida float NULL
)
GO
-- Boleta_CEDI_Detalle_Hist: first read at TBoletaCedi.vb.
CREATE TABLE Boleta_CEDI_Detalle_Hist (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Bulto float NULL,
    Detalle_Costo_Bruto float NULL,
    Detalle_Descuento float NULL,
    Detalle_Impuesto float NULL,
    Detalle_Costo_Neto float NULL,
    Detalle_Cantidad_Recibida float NULL,
    Detalle_Cantidad float NULL,
    Detalle_Costo_Neto_Dolar float NULL,
    Detalle_Tipo_Cambio money NULL
)
GO
-- Boleta_Cedi_Detalle_Lote: first read at TBoletaCedi.vb.
CREATE TABLE Boleta_Cedi_Detalle_Lote (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Cantidad float NULL,
    Lote_Vence int NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Usuario_Id int NULL,
    Fecha_Actualizacion datetime NULL,
    Lote_Cantidad_Diferencia float NULL
)
GO
-- Boleta_Cedi_Detalle_Lote_Hist: first read at TBoletaCedi.vb.
CREATE TABLE Boleta_Cedi_Detalle_Lote_Hist (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Cantidad float NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Lote_Vence int NULL
)
GO
-- Boleta_CEDI_Encabezado_Hist: first read at TBoletaCedi.vb.
CREATE TABLE Boleta_CEDI_Encabezado_Hist (
    Boleta_Id int NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Cedi_Id int NULL,
    Pedido_Id int NULL,
    SubPedido_Id bigint NULL,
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
    Consecutivo int NULL,
    Boleta_Fecha_Recibe_Prov datetime NULL,
    Boleta_Costo_Neto_Dolar float NULL
)
GO
-- Boleta_Exterior_Detalle: first read at TBoletaExterior.7.vb.
CREATE TABLE Boleta_Exterior_Detalle (
    Detalle_id int NULL,
    Emp_id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Transito bit NULL,
    Detalle_Bulto float NULL,
    Detalle_Cantidad float NULL,
    Detalle_Cantidad_Calculo float NULL,
    Detalle_Bonificacion float NULL,
    Detalle_Costo_Bruto float NULL,
    Detalle_Porc_Descuento float NULL,
    Detalle_Descuento float NULL,
    Detalle_Costo_Neto float NULL,
    Detalle_Porc_Impuesto float NULL,
    Detalle_Impuesto float NULL,
    Detalle_SubTotal_Bruto float NULL,
    Detalle_SubTotal_Neto float NULL,
    Detalle_Total float NULL,
    Detalle_Costo_Promedio_Inv float NULL,
    Detalle_Ultimo_Costo_Inv float NULL,
    Detalle_Costo_Neto_Dolar float NULL,
    Detalle_Ultimo_Costo_Inv_Dolar float NULL,
    Detalle_Tipo_Cambio money NULL,
    Detalle_Factor_Unidades float NULL,
    Detalle_Pedido_Esp float NULL
)
GO
-- Boleta_Exterior_Detalle_Hist: first read at TBoletaExterior.7.vb.
CREATE TABLE Boleta_Exterior_Detalle_Hist (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Transito bit NULL,
    Detalle_Bulto float NULL,
    Detalle_Cantidad float NULL,
    Detalle_Cantidad_Calculo float NULL,
    Detalle_Bonificacion float NULL,
    Detalle_Costo_Bruto float NULL,
    Detalle_Porc_Descuento float NULL,
    Detalle_Descuento float NULL,
    Detalle_Costo_Neto float NULL,
    Detalle_Porc_Impuesto float NULL,
    Detalle_Impuesto float NULL,
    Detalle_SubTotal_Bruto float NULL,
    Detalle_SubTotal_Neto float NULL,
    Detalle_Total float NULL,
    Detalle_Costo_Promedio_Inv float NULL,
    Detalle_Costo_Neto_Dolar float NULL,
    Detalle_Ultimo_Costo_Inv_Dolar float NULL,
    Detalle_Tipo_Cambio money NULL,
    Detalle_Factor_Unidades float NULL,
    Detalle_Pedido_Esp float NULL,
    Detalle_Ultimo_Costo_Inv float NULL
)
GO
-- Boleta_Exterior_Detalle_Lote: first read at TBoletaExterior.6.vb.
CREATE TABLE Boleta_Exterior_Detalle_Lote (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Usuario_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Vence int NULL,
    Lote_Cantidad float NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Usuario_Id_Autoriza int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
-- Boleta_Exterior_Detalle_Lote_Hist: first read at TBoletaExterior.7.vb.
CREATE TABLE Boleta_Exterior_Detalle_Lote_Hist (
    Lote_Numero varchar(200) NULL,
    Lote_Vence int NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Articulo_Id varchar(50) NULL
)
GO
-- Boleta_Exterior_Encabezado: first read at TBoletaExterior.3.vb.
CREATE TABLE Boleta_Exterior_Encabezado (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Calculo_Id int NULL,
    Usuario_Id int NULL,
    Boleta_Fecha datetime NULL,
    Boleta_Subtotal float NULL,
    Boleta_Descuento float NULL,
    Boleta_Impuesto float NULL,
    Boleta_Total float NULL,
    Boleta_Estado varchar(200) NULL,
    Boleta_Fecha_Aplica datetime NULL,
    Boleta_Usuario_Aplica int NULL,
    Boleta_Fecha_Anula datetime NULL,
    Boleta_Usuario_Anula int NULL,
    Boleta_Subtotal_Dolar float NULL,
    Orden_Id int NULL,
    Prov_id int NULL
)
GO
-- Boleta_Exterior_Encabezado_Hist: first read at TBoletaExterior.8.vb.
CREATE TABLE Boleta_Exterior_Encabezado_Hist (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Calculo_Id int NULL,
    Usuario_Id int NULL,
    Boleta_Fecha datetime NULL,
    Boleta_Subtotal float NULL,
    Boleta_Descuento float NULL,
    Boleta_Impuesto float NULL,
    Boleta_Total float NULL,
    Boleta_Estado varchar(200) NULL,
    Boleta_Fecha_Aplica datetime NULL,
    Boleta_Usuario_Aplica int NULL,
    Boleta_Fecha_Anula datetime NULL,
    Boleta_Usuario_Anula int NULL,
    Boleta_Subtotal_Dolar float NULL,
    Orden_Id int NULL,
    Prov_id int NULL
)
GO
-- Boleta_Local_Detalle: first read at TBoletaLocal.14.vb.
CREATE TABLE Boleta_Local_Detalle (
    Detalle_Num_Factura varchar(200) NULL,
    Emp_Id int NULL,
    Boleta_Id bigint NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Art_Nombre varchar(200) NULL,
    Detalle_Tipo_Linea varchar(200) NULL,
    Detalle_Cantidad_Facturada float NULL,
    Detalle_Cantidad_Scaneo float NULL,
    Detalle_Cantidad_Entrada float NULL,
    Detalle_Costo_Bruto float NULL,
    Detalle_Descuento float NULL,
    Detalle_Costo_Neto float NULL,
    Detalle_Impuesto float NULL,
    Detalle_Total float NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Detalle_Id int NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Transito bit NULL,
    Detalle_Bulto float NULL,
    Detalle_Cantidad_Pedida float NULL,
    Detalle_Bonificacion float NULL,
    Detalle_Porc_Descuento float NULL,
    Detalle_Porc_Impuesto float NULL,
    Detalle_SubTotal_Bruto float NULL,
    Detalle_SubTotal_Neto float NULL,
    Detalle_Gasto float NULL,
    Detalle_Gasto_Externo float NULL,
    Detalle_Bonificacion_Monto float NULL,
    Detalle_Costo_Promedio_Inv float NULL,
    Detalle_Ultimo_Costo_Inv float NULL,
    Detalle_Costo_Neto_Dolar float NULL,
    Detalle_Ultimo_Costo_Inv_Dolar float NULL,
    Detalle_Tipo_Cambio money NULL,
    Detalle_Factor_Unidades float NULL,
    Detalle_Pedido_Esp float NULL,
    Detalle_Bonifica_CalcIV bit NULL,
    Detalle_Auditado bit NULL,
    Detalle_Bonifica_AfectaCosto float NULL,
    Detalle_Costo_Bruto_Orden float NULL,
    Detalle_Descuento_Orden float NULL,
    Detalle_Impuesto_Orden float NULL,
    Detalle_Impuesto_Bonifica float NULL,
    Detalle_Pronto_Pago varchar(200) NULL,
    Detalle_Porc_Pronto_Pago float NULL
)
GO
-- boleta_local_detalle_Desc: first read at TBoletaLocal.18.vb.
CREATE TABLE boleta_local_detalle_Desc (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    DefDesc_Id int NULL,
    Detalle_Porcentaje float NULL,
    Detalle_Monto float NULL
)
GO
-- Boleta_Local_Detalle_Hist: first read at TBoletaLocal.14.vb.
CREATE TABLE Boleta_Local_Detalle_Hist (
    Detalle_Num_Factura varchar(200) NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Boleta_Id int NULL,
    Bodega_Id int NULL,
    Detalle_Id int NULL,
    Detalle_Art_Nombre varchar(200) NULL,
    Detalle_Tipo_Linea varchar(200) NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Transito bit NULL,
    Detalle_Bulto float NULL,
    Detalle_Cantidad_Pedida float NULL,
    Detalle_Cantidad_Entrada float NULL,
    Detalle_Cantidad_Facturada float NULL,
    Detalle_Cantidad_Scaneo float NULL,
    Detalle_Bonificacion float NULL,
    Detalle_Porc_Pronto_Pago float NULL,
    Detalle_Pronto_Pago varchar(200) NULL,
    Detalle_Costo_Bruto float NULL,
    Detalle_Porc_Descuento float NULL,
    Detalle_Descuento float NULL,
    Detalle_Costo_Neto float NULL,
    Detalle_Porc_Impuesto float NULL,
    Detalle_Impuesto float NULL,
    Detalle_SubTotal_Bruto float NULL,
    Detalle_SubTotal_Neto float NULL,
    Detalle_Gasto float NULL,
    Detalle_Gasto_Externo float NULL,
    Detalle_Total float NULL,
    Detalle_Bonificacion_Monto float NULL,
    Detalle_Costo_Promedio_Inv float NULL,
    Detalle_Ultimo_Costo_Inv float NULL,
    Detalle_Factor_Unidades float NULL,
    Detalle_Pedido_Esp float NULL,
    Detalle_Bonifica_CalcIV bit NULL,
    Detalle_Bonifica_AfectaCosto float NULL,
    Detalle_Costo_Bruto_Orden float NULL,
    Detalle_Descuento_Orden float NULL,
    Detalle_Impuesto_Orden float NULL,
    Detalle_Impuesto_Bonifica float NULL,
    Detalle_Auditado bit NULL,
    Detalle_Tipo_Cambio money NULL,
    Detalle_Costo_Neto_Dolar float NULL,
    Detalle_Ultimo_Costo_Inv_Dolar float NULL
)
GO
-- Boleta_Local_Detalle_Imp: first read at TBoletaLocal.18.vb.
CREATE TABLE Boleta_Local_Detalle_Imp (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Impuesto_Id int NULL,
    Detalle_CostoConDesc float NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Impuesto_Monto float NULL,
    Detalle_Impuesto_Monto_Bonifica float NULL
)
GO
-- Boleta_Local_Detalle_Lote: first read at TBoletaLocal.18.vb.
CREATE TABLE Boleta_Local_Detalle_Lote (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id bigint NULL,
    Usuario_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Vence int NULL,
    Lote_Cantidad float NULL,
    Lote_Cantidad_Diferencia int NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Detalle_Existente bit NULL,
    Fecha_Actualizacion datetime NULL
)
GO
-- Boleta_Local_Detalle_Lote_Hist: first read at TBoletaLocal.15.vb.
CREATE TABLE Boleta_Local_Detalle_Lote_Hist (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Cantidad float NULL,
    Lote_Cantidad_Diferencia float NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Lote_Vence int NULL,
    Detalle_Existente bit NULL,
    Boleta_Id int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
-- Boleta_Local_Detalle_Precios: first read at TCalculoPreciosLocal.vb.
CREATE TABLE Boleta_Local_Detalle_Precios (
    Emp_id int NULL,
    Suc_Id int NULL,
    Boleta_id int NULL,
    Detalle_Fecha datetime NULL,
    Detalle_id int NULL,
    Articulo_Id varchar(50) NULL,
    Impuesto_Porc float NULL,
    Detalle_Margen1 float NULL,
    Detalle_Precio_Bruto1 float NULL,
    Detalle_Impuesto1 float NULL,
    Detalle_Precio_Neto1 float NULL,
    Detalle_Redondeo1 int NULL,
    Detalle_Precio_Red1 float NULL,
    Detalle_Impuesto_Final1 float NULL,
    Detalle_Precio_Final1 float NULL,
    Detalle_Margen_Final1 float NULL,
    Detalle_Margen2 float NULL,
    Detalle_Precio_Bruto2 float NULL,
    Detalle_Impuesto2 float NULL,
    Detalle_Precio_Neto2 float NULL,
    Detalle_Redondeo2 int NULL,
    Detalle_Precio_Red2 float NULL,
    Detalle_Impuesto_Final2 float NULL,
    Detalle_Precio_Final2 float NULL,
    Detalle_Margen_Final2 float NULL,
    Detalle_Margen3 float NULL,
    Detalle_Precio_Bruto3 float NULL,
    Detalle_Impuesto3 float NULL,
    Detalle_Precio_Neto3 float NULL,
    Detalle_Redondeo3 int NULL,
    Detalle_Precio_Red3 float NULL,
    Detalle_Impuesto_Final3 float NULL,
    Detalle_Precio_Final3 float NULL,
    Detalle_Margen_Final3 float NULL,
    Detalle_Margen4 float NULL,
    Detalle_Precio_Bruto4 float NULL,
    Detalle_Impuesto4 float NULL,
    Detalle_Precio_Neto4 float NULL,
    Detalle_Redondeo4 int NULL,
    Detalle_Precio_Red4 float NULL,
    Detalle_Impuesto_Final4 float NULL,
    Detalle_Precio_Final4 float NULL,
    Detalle_Margen_Final4 float NULL,
    Detalle_Margen5 float NULL,
    Detalle_Precio_Bruto5 float NULL,
    Detalle_Impuesto5 float NULL,
    Detalle_Precio_Neto5 float NULL,
    Detalle_Redondeo5 int NULL,
    Detalle_Precio_Red5 float NULL,
    Detalle_Impuesto_Final5 float NULL,
    Detalle_Precio_Final5 float NULL,
    Detalle_Margen_Final5 float NULL,
    Detalle_Margen6 float NULL,
    Detalle_Precio_Bruto6 float NULL,
    Detalle_Impuesto6 float NULL,
    Detalle_Precio_Neto6 float NULL,
    Detalle_Redondeo6 int NULL,
    Detalle_Precio_Red6 float NULL,
    Detalle_Impuesto_Final6 float NULL,
    Detalle_Precio_Final6 float NULL,
    Detalle_Costo_Unitario float NULL,
    Detalle_Precio_Ext_Prop1 float NULL,
    Detalle_Precio_Ext_Prop2 float NULL,
    Detalle_Precio_Ext_Prop3 float NULL,
    Detalle_Precio_Ext_Prop4 float NULL,
    Detalle_Precio_Ext_Prop5 float NULL,
    Detalle_Precio_Ext_Prop6 float NULL,
    Detalle_Precio_Ext_Actual1 float NULL,
    Detalle_Precio_Ext_Actual2 float NULL,
    Detalle_Precio_Ext_Actual3 float NULL,
    Detalle_Precio_Ext_Actual4 float NULL,
    Detalle_Precio_Ext_Actual5 float NULL,
    Detalle_Precio_Ext_Actual6 float NULL,
    Detalle_Precio_Ext_Nuevo1 float NULL,
    Detalle_Precio_Ext_Nuevo2 float NULL,
    Detalle_Precio_Ext_Nuevo3 float NULL,
    Detalle_Precio_Ext_Nuevo4 float NULL,
    Detalle_Precio_Ext_Nuevo5 float NULL,
    Detalle_Precio_Ext_Nuevo6 float NULL,
    Detalle_Estado varchar(200) NULL,
    Detalle_Margen_Final6 float NULL
)
GO
-- Boleta_Local_Fact_Det: first read at TBoletaLocal.10.vb.
CREATE TABLE Boleta_Local_Fact_Det (
    Articulo_Id varchar(50) NULL,
    Detalle_Art_Nombre varchar(200) NULL,
    Detalle_Nota_Costo_Bruto float NULL,
    Detalle_Nota_Costo_Descuento float NULL,
    Detalle_Nota_Costo_Impuesto float NULL,
    Detalle_Costo_Neto float NULL,
    Detalle_Impuesto float NULL,
    Detalle_Subtotal_Neto float NULL,
    Detalle_Gasto float NULL,
    Detalle_Total float NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Factura_Id varchar(50) NULL,
    Prov_Id int NULL,
    Agencia_Id int NULL
)
GO
-- Boleta_Local_Fact_Det_Imp: first read at TBoletaLocal.19.vb.
CREATE TABLE Boleta_Local_Fact_Det_Imp (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL
)
GO
-- Boleta_Local_Fact_Enc: first read at TBoletaLocal.14.vb.
CREATE TABLE Boleta_Local_Fact_Enc (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Factura_Id varchar(50) NULL,
    Prov_Id int NULL,
    Agencia_Id int NULL,
    Factura_Fecha datetime NULL,
    Factura_Fecha_Desc_Financiero datetime NULL,
    Factura_Porc_Desc_Financiero float NULL,
    Factura_Fecha_Vencimiento datetime NULL,
    Factura_Subtotal float NULL,
    Factura_Descuento float NULL,
    Factura_Impuesto float NULL,
    Factura_Gasto float NULL,
    Factura_Total float NULL,
    Prov_Fecha datetime NULL,
    Prov_Subtotal_Gravado float NULL,
    Prov_Subtotal_Exento float NULL,
    Prov_Descuento_Gravado float NULL,
    Prov_Descuento_Exento float NULL,
    Prov_Impuesto float NULL,
    Prov_Total float NULL,
    Nota_Costo_Subtotal_Gravado float NULL,
    Nota_Costo_Subtotal_Exento float NULL,
    Nota_Costo_Descuento_Gravado float NULL,
    Nota_Costo_Descuento_Exento float NULL,
    Nota_Costo_Impuesto float NULL,
    Nota_Costo_Total float NULL,
    Factura_Bonificacion_Monto_Grv float NULL,
    Factura_Bonificacion_Monto_Ext float NULL,
    Factura_Bonificacion_Monto float NULL,
    Nota_Subtotal_Gravado float NULL,
    Nota_Subtotal_Exento float NULL,
    Nota_Descuento_Gravado float NULL,
    Nota_Descuento_Exento float NULL,
    Nota_Impuesto float NULL,
    Nota_Total float NULL,
    Factura_SubTotal_Gravado float NULL,
    Factura_SubTotal_Exento float NULL,
    Factura_Descuento_Gravado float NULL,
    Factura_Descuento_Exento float NULL,
    Factura_Scaneo float NULL,
    Factura_Nota varchar(200) NULL,
    Factura_Faltante varchar(200) NULL,
    Factura_Devolucion varchar(200) NULL,
    Factura_Dif_Costo float NULL,
    Nota_Gasto float NULL
)
GO
-- Boleta_Local_Factura: first read at TBoletaExterior.3.vb.
CREATE TABLE Boleta_Local_Factura (
    Detalle_Num_Factura varchar(50) NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Factura_Numero varchar(50) NULL,
    Prov_Id int NULL,
    Agencia_Id int NULL
)
GO
-- Boleta_Local_Factura_CEDI: first read at TBoletaLocal.7.vb.
CREATE TABLE Boleta_Local_Factura_CEDI (
    Emp_ID int NULL,
    Suc_ID int NULL,
    Pedido_Id bigint NULL,
    SubPedido_Id bigint NULL,
    Factura_Id bigint NULL,
    Orden_Id int NULL,
    Cedi_id int NULL,
    Factura_Estado varchar(200) NULL,
    Factura_Subtotal float NULL,
    Factura_Descuento float NULL,
    Factura_Impuesto float NULL,
    Factura_ProntoPago varchar(200) NULL,
    Factura_Total float NULL,
    Factura_Fecha datetime NULL
)
GO
-- Boleta_Local_Factura_Gasto: first read at TCalculoFactura_Locales.vb.
CREATE TABLE Boleta_Local_Factura_Gasto (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id bigint NULL,
    Factura_Id bigint NULL,
    Factura_moneda_id int NULL,
    Factura_proveedor_id int NULL,
    Factura_tipo int NULL,
    Factura_cxp bit NULL,
    Factura_Gasto bit NULL,
    Factura_Subtotal_Gravado float NULL,
    Factura_Subtotal_Exento float NULL,
    Factura_Desc_Gravado float NULL,
    Factura_Desc_Exento float NULL,
    Factura_Impuesto float NULL,
    Factura_Total float NULL,
    Factura_Fecha datetime NULL,
    Detalle_Id int NULL,
    Moneda_id int NULL,
    Prov_Id int NULL,
    Factura_tipo_id int NULL,
    Nota_Total float NULL
)
GO
-- Calculo_Detalle: first read at TBoletaExterior.2.vb.
CREATE TABLE Calculo_Detalle (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Calculo_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Cantidad float NULL,
    Detalle_Cantidad_Entrada float NULL,
    Detalle_Costo_Unitario_Proy float NULL,
    Detalle_Por_Descuento float NULL,
    Detalle_Descuento float NULL,
    Detalle_Costo_Total_Proy float NULL,
    Detalle_Pedido_Esp float NULL,
    Consolidado_id int NULL,
    Orden_Id int NULL,
    Detalle_FOB float NULL,
    Detalle_Costo_Total float NULL,
    Detalle_Costo_Unitario float NULL,
    Detalle_Imprevisto varchar(200) NULL,
    Nauca_Id varchar(200) NULL,
    Detalle_Cantidad_Orden float NULL,
    Detalle_Bonos varchar(200) NULL,
    Detalle_FOB_Unitario float NULL,
    Detalle_Flete_Exterior float NULL,
    Detalle_Flete_Nacional float NULL,
    Detalle_Comision varchar(200) NULL,
    Detalle_Gastos_Aduana float NULL,
    Detalle_Seguro varchar(200) NULL,
    Detalle_Financiamiento varchar(200) NULL,
    Detalle_Advalorem float NULL,
    Detalle_Selectivo varchar(200) NULL,
    Detalle_Ley6966 varchar(200) NULL,
    Detalle_Sobretasa varchar(200) NULL,
    Detalle_Ventas varchar(200) NULL,
    Detalle_Otros_Nauca varchar(200) NULL,
    Detalle_CIF float NULL,
    Detalle_Margen float NULL,
    Detalle_Descuento_Act float NULL,
    Detalle_Unit_Act varchar(200) NULL,
    Detalle_Cantidad_Fiscal float NULL,
    Detalle_Cantidad_Recibido float NULL,
    Detalle_Otros_Gastos_Calculado float NULL,
    Detalle_Otros_Gastos float NULL,
    Detalle_Total_Gastos float NULL,
    Detalle_Aforo_Calculado varchar(200) NULL,
    Detalle_Aforo varchar(200) NULL,
    Detalle_Base_Imponible varchar(200) NULL,
    Detalle_Impuestos float NULL,
    Detalle_Otros_Timbres varchar(200) NULL,
    Detalle_Inflacion varchar(200) NULL,
    Nauca_Advalorem float NULL,
    Nauca_Ley float NULL,
    Nauca_Otro float NULL,
    Nauca_Selectivo float NULL,
    Nauca_Sobretasa float NULL,
    Nauca_Venta float NULL
)
GO
-- Calculo_Detalle_Precios: first read at TCalculoPreciosExt.vb.
CREATE TABLE Calculo_Detalle_Precios (
    Articulo_Id varchar(50) NULL,
    Impuesto_Porc float NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Fob float NULL,
    Detalle_Fob_Local float NULL,
    Detalle_Margen1 float NULL,
    Detalle_Precio_Bruto1 float NULL,
    Detalle_Impuesto1 float NULL,
    Detalle_Precio_Neto1 float NULL,
    Detalle_Redondeo1 int NULL,
    Detalle_Precio_Red1 float NULL,
    Detalle_Impuesto_Final1 float NULL,
    Detalle_Precio_Final1 float NULL,
    Detalle_Margen_Final1 float NULL,
    Detalle_Margen2 float NULL,
    Detalle_Precio_Bruto2 float NULL,
    Detalle_Impuesto2 float NULL,
    Detalle_Precio_Neto2 float NULL,
    Detalle_Redondeo2 int NULL,
    Detalle_Precio_Red2 float NULL,
    Detalle_Impuesto_Final2 float NULL,
    Detalle_Precio_Final2 float NULL,
    Detalle_Margen_Final2 float NULL,
    Detalle_Margen3 float NULL,
    Detalle_Precio_Bruto3 float NULL,
    Detalle_Impuesto3 float NULL,
    Detalle_Precio_Neto3 float NULL,
    Detalle_Redondeo3 int NULL,
    Detalle_Precio_Red3 float NULL,
    Detalle_Impuesto_Final3 float NULL,
    Detalle_Precio_Final3 float NULL,
    Detalle_Margen_Final3 float NULL,
    Detalle_Margen4 float NULL,
    Detalle_Precio_Bruto4 float NULL,
    Detalle_Impuesto4 float NULL,
    Detalle_Precio_Neto4 float NULL,
    Detalle_Redondeo4 int NULL,
    Detalle_Precio_Red4 float NULL,
    Detalle_Impuesto_Final4 float NULL,
    Detalle_Precio_Final4 float NULL,
    Detalle_Margen_Final4 float NULL,
    Detalle_Margen5 float NULL,
    Detalle_Precio_Bruto5 float NULL,
    Detalle_Impuesto5 float NULL,
    Detalle_Precio_Neto5 float NULL,
    Detalle_Redondeo5 int NULL,
    Detalle_Precio_Red5 float NULL,
    Detalle_Impuesto_Final5 float NULL,
    Detalle_Precio_Final5 float NULL,
    Detalle_Margen_Final5 float NULL,
    Detalle_Margen6 float NULL,
    Detalle_Precio_Bruto6 float NULL,
    Detalle_Impuesto6 float NULL,
    Detalle_Precio_Neto6 float NULL,
    Detalle_Redondeo6 int NULL,
    Detalle_Precio_Red6 float NULL,
    Detalle_Impuesto_Final6 float NULL,
    Detalle_Precio_Final6 float NULL,
    Detalle_Precio_Actual1 float NULL,
    Detalle_Precio_Actual2 float NULL,
    Detalle_Precio_Actual3 float NULL,
    Detalle_Precio_Actual4 float NULL,
    Detalle_Precio_Actual5 float NULL,
    Detalle_Precio_Actual6 float NULL,
    Emp_id int NULL,
    Suc_Id int NULL,
    Calculo_id int NULL,
    Detalle_id int NULL,
    Detalle_Margen_Final6 float NULL,
    Detalle_Costo_Unitario float NULL
)
GO
-- Calculo_Encabezado: first read at TBoletaExterior.8.vb.
CREATE TABLE Calculo_Encabezado (
    Calculo_Fecha_Crea datetime NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Calculo_Id int NULL,
    Calculo_Estado varchar(200) NULL,
    Orden_Id int NULL,
    Calculo_Tipo varchar(200) NULL,
    Calculo_TC_Actual float NULL,
    Calculo_Fecha_Autoriza datetime NULL,
    Calculo_TC_Proyectado float NULL,
    Calculo_Por_MargenSobreCosto float NULL,
    Calculo_Por_Financiamiento float NULL,
    Calculo_Por_Descuento float NULL,
    Calculo_Por_Seguro float NULL,
    Calculo_FOB float NULL,
    Calculo_CIF float NULL,
    Calculo_Flete_Exterior float NULL,
    Calculo_Flete_Nacional float NULL,
    Calculo_Comision float NULL,
    Calculo_Gastos_Aduana float NULL,
    Calculo_Financiamiento float NULL,
    Calculo_Descuento float NULL,
    Calculo_Descuento_Act float NULL,
    Calculo_Seguro float NULL,
    Calculo_Advalorem float NULL,
    Calculo_Selectivo float NULL,
    Calculo_Ley6966 float NULL,
    Calculo_Sobretasa float NULL,
    Calculo_Ventas float NULL,
    Calculo_Otros_Nauca float NULL,
    Calculo_Costo_Total float NULL,
    Calculo_Carta_Credito varchar(200) NULL,
    Calculo_Carta_Credito_Monto float NULL,
    Calculo_Factura varchar(200) NULL,
    Calculo_Poliza varchar(200) NULL,
    Calculo_TC_Proy_SobreCosto float NULL,
    Calculo_Usuario_Crea int NULL,
    Calculo_Usuario_Autoriza int NULL,
    Calculo_Usuario_Aplica int NULL,
    Calculo_Fecha_Aplica datetime NULL,
    Calculo_Imprevisto varchar(200) NULL,
    Calculo_Dist_FleteExt float NULL,
    Calculo_Otros_Gastos float NULL,
    Calculo_Timbres varchar(200) NULL,
    Calculo_Inflacion varchar(200) NULL
)
GO
-- Calculo_Fact_Agencia: first read at TOrdenCalculo.vb.
CREATE TABLE Calculo_Fact_Agencia (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Calculo_Id int NULL,
    Factura_Id bigint NULL,
    Factura_Monto float NULL
)
GO
-- Calculo_Fact_Bodegaje: first read at TOrdenCalculo.vb.
CREATE TABLE Calculo_Fact_Bodegaje (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Calculo_Id int NULL,
    Factura_Id bigint NULL,
    Factura_Monto float NULL
)
GO
-- Calculo_Fact_Flete: first read at TOrdenCalculo.vb.
CREATE TABLE Calculo_Fact_Flete (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Calculo_Id int NULL,
    Factura_Id bigint NULL,
    Factura_Monto float NULL
)
GO
-- Calculo_Fact_Proveedor: first read at TOrdenCalculo.vb.
CREATE TABLE Calculo_Fact_Proveedor (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Calculo_Id int NULL,
    Factura_Id bigint NULL,
    Factura_Monto float NULL
)
GO
-- Chofer: first read at WELVAVEX.Inventario.GuiaTransportista_Encabezado.vb.
CREATE TABLE Chofer (
    Chofer_Nombre varchar(200) NULL,
    Emp_Id int NULL,
    Chofer_id int NULL,
    Suc_Id int NULL,
    Chofer_Identificacion varchar(200) NULL,
    Chofer_Fec_Actualizacion datetime NULL
)
GO
-- Deposito_AjusteManual: first read at TDepositoRetiro.vb.
CREATE TABLE Deposito_AjusteManual (
    Emp_Id int NULL,
    Suc_id int NULL,
    Ajuste_Id int NULL,
    Usuario_id int NULL,
    Ajuste_Fecha datetime NULL,
    Ajuste_Estado varchar(200) NULL,
    Ajuste_Tipo varchar(200) NULL,
    Moneda_id int NULL,
    Ajuste_Numero varchar(200) NULL,
    Ajuste_Descripcion varchar(200) NULL,
    Banco_Id int NULL,
    Ajuste_Total float NULL,
    Tarjeta_id int NULL,
    Autorizador_id int NULL,
    Deposito_id int NULL,
    Caja_Id int NULL,
    Cierre_Id int NULL,
    Retiro_Id int NULL,
    Ajuste_Cuenta varchar(200) NULL,
    Moneda_Cambio float NULL,
    Moneda_Monto float NULL
)
GO
-- Deposito_Detalle: first read at TDepositoRetiro.vb.
CREATE TABLE Deposito_Detalle (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Deposito_Id int NULL,
    Detalle_Id int NULL,
    Caja_Id int NULL,
    Cierre_Id int NULL,
    Retiro_Id int NULL,
    Deposito_Efectivo float NULL,
    Deposito_MonedaExt float NULL,
    Deposito_Cheque float NULL,
    Deposito_Monto float NULL,
    Deposito_Deposito varchar(200) NULL,
    Deposito_Tarjeta varchar(200) NULL,
    Tarjeta_id int NULL,
    Autorizador_id int NULL
)
GO
-- Deposito_Detalle_Cheque: first read at TDepositoRetiro.vb.
CREATE TABLE Deposito_Detalle_Cheque (
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Pago_Id int NULL,
    Deposito_id int NULL,
    Detalle_Id int NULL,
    Detalle_Cheque_id int NULL,
    Banco_Id int NULL,
    Pago_Numero varchar(200) NULL,
    Pago_Descripcion varchar(200) NULL,
    Pago_Cuenta varchar(200) NULL,
    Pago_Total float NULL,
    Pago_Total_Moneda money NULL,
    Pago_Total_Tipo_Cambio money NULL,
    Moneda_Id int NULL
)
GO
-- Deposito_Encabezado: first read at TDepositoRetiro.vb.
CREATE TABLE Deposito_Encabezado (
    Deposito_Id int NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Deposito_Fecha datetime NULL,
    Deposito_NumeroControl varchar(200) NULL,
    Encargado_Id int NULL,
    Banco_Id int NULL,
    Deposito_Cometario varchar(200) NULL,
    Deposito_Efectivo float NULL,
    Deposito_MonedaExt float NULL,
    Deposito_Cheque float NULL,
    Deposito_Monto float NULL,
    Deposito_Deposito float NULL,
    Deposito_Tarjeta float NULL,
    Usuario_id int NULL,
    Moneda_id int NULL,
    Interfaz_ID_Deposito int NULL,
    Numero_Deposito_Cash_SAP int NULL,
    Numero_Deposito_Cheques_SAP int NULL,
    Numero_Deposito_Tarjetas_SAP int NULL
)
GO
-- Deposito_Moneda: first read at TDepositoRetiro.vb.
CREATE TABLE Deposito_Moneda (
    Emp_Id int NULL,
    Suc_id int NULL,
    Deposito_id int NULL,
    Moneda_id int NULL,
    Deposito_MonedaExt float NULL,
    Deposito_Monto float NULL
)
GO
-- Estadistica_Valuacion_Inventario: first read at TOrdenLocal.10.vb.
CREATE TABLE Estadistica_Valuacion_Inventario (
    Periodo_id varchar(200) NULL,
    Estadistica_Costo_Actual float NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Bodega_id int NULL,
    Articulo_Id varchar(50) NULL,
    Estadistica_Existencia float NULL,
    Estadistica_Costo_Bruto float NULL,
    Estadistica_Precio1 float NULL,
    Estadistica_Precio2 float NULL,
    Estadistica_Precio3 float NULL,
    Estadistica_Precio4 float NULL,
    Estadistica_Precio5 float NULL,
    Estadistica_Precio6 float NULL,
    Estadistica_Transito float NULL
)
GO
-- Estadistica_Vta_Dia_Articulo: first read at TOrdenLocal.10.vb.
CREATE TABLE Estadistica_Vta_Dia_Articulo (
    Fecha_Id datetime NULL,
    Estadistica_Cantidad_Lineas float NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Estadistica_Costo float NULL,
    Estadistica_Precio float NULL,
    Estadistica_Descuento float NULL,
    Estadistica_Gasto int NULL,
    Estadistica_Impuesto float NULL,
    Bodega_Id int NULL,
    Estadistica_Precio_Exento float NULL,
    Estadistica_Precio_Gravado float NULL,
    Estadistica_Vta_Perdida varchar(200) NULL,
    Estadistica_Utilidad_Promedio float NULL,
    Estadistica_Contado varchar(200) NULL,
    Estadistica_Creditos varchar(200) NULL,
    Estadistica_Reintegros varchar(200) NULL,
    Estadistica_Devoluciones varchar(200) NULL,
    Estadistica_Notas_Credito varchar(200) NULL,
    Estadistica_Apartados varchar(200) NULL,
    Estadistica_Cant_Devueltos float NULL,
    Estadistica_Costo_Dolar float NULL,
    Estadistica_Fec_Ult_Actualizacion datetime NULL,
    Estadistica_Cantidad_Lineas_Vta float NULL,
    Estadistica_Precio_Vta float NULL,
    Estadistica_Descuento_Vta float NULL
)
GO
-- Estadistica_Vta_Mes_Articulo: first read at TOrdenLocal.10.vb.
CREATE TABLE Estadistica_Vta_Mes_Articulo (
    Fecha_Id datetime NULL,
    Estadistica_Cantidad_Lineas float NULL,
    Estadistica_Costo float NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Articulo_Id varchar(50) NULL
)
GO
-- Factura_Detalle_Pendiente_Entrega_Lote: first read at TFacturaPendiente.vb.
CREATE TABLE Factura_Detalle_Pendiente_Entrega_Lote (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id int NULL,
    TipoDoc_Id int NULL,
    Detalle_Id int NULL,
    Lote_Vence int NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Cantidad float NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Usuario_Id int NULL,
    Usuario_Id_Autoriza int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
-- Importacion_Motivo_Salida_Almacen: first read at TMotivoSalidaReserva.vb.
CREATE TABLE Importacion_Motivo_Salida_Almacen (
    Emp_Id int NULL,
    Motivo_Id int NULL,
    Motivo_Nombre varchar(200) NULL,
    Usuario_Crea int NULL,
    Motivo_Activo bit NULL
)
GO
-- Instrucciones_Envio: first read at TOrdenExterior.4.vb.
CREATE TABLE Instrucciones_Envio (
    Inst_Id int NULL,
    Inst_Idioma varchar(200) NULL,
    Inst_Texto varchar(200) NULL,
    Emp_Id int NULL
)
GO
-- INV_Ajuste_Costo_Detalle_Hist: first read at TAjusteCosto.vb.
CREATE TABLE INV_Ajuste_Costo_Detalle_Hist (
    Emp_id int NULL,
    Suc_id int NULL,
    Suc_Id_Detalle int NULL,
    Ajuste_Id bigint NULL,
    Detalle_Id int NULL,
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
-- inv_cola_existencias_histo: first read at TAXBXS.vb.
CREATE TABLE inv_cola_existencias_histo (
    Cola_Fecha datetime NULL,
    Cola_Cantidad float NULL,
    Cola_Costo_Neto float NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Documento_Tipo varchar(200) NULL,
    Prov_Id int NULL,
    Documento_Id bigint NULL
)
GO
-- INV_Cola_Existencias_lote: first read at TConteoProducto.9.vb.
CREATE TABLE INV_Cola_Existencias_lote (
    Emp_id int NULL,
    Suc_id int NULL,
    Bodega_id int NULL,
    Lote_Numero varchar(200) NULL,
    Articulo_Id varchar(50) NULL,
    Cola_Fecha datetime NULL,
    Tipo_Operacion varchar(200) NULL,
    Cola_Cantidad float NULL,
    Articulo_Fecha_Vence datetime NULL,
    Prov_id int NULL,
    Agencia_Id int NULL,
    Cliente_id int NULL,
    Afiliado_id int NULL,
    Documento_Tipo varchar(200) NULL,
    Documento_Id int NULL,
    Caja_id int NULL,
    Suc_Id_Relacion int NULL,
    Bodega_Id_Relacion int NULL,
    Usuario_Id_Aplica int NULL,
    Usuario_Autoriza_Entrada int NULL,
    Fecha_Autoriza_Entrada datetime NULL,
    TipoDocumento_Id int NULL,
    SubDocumento_Id int NULL
)
GO
-- INV_Cola_Existencias: the stock queue. Every stock change of a document is queued here (025 TColaInventario.Insert
-- from movements, adjustments, pending invoices and counts; 020's invoices, returns and gifts; 012's dispatches (DES),
-- guide returns (GUI) and distributions (DIS) of the CEDI), with Tipo_Operacion
-- (TTipo_Operacion) telling what it changes: 0 the stock, 1 the stock in consignment, 2 the stock and the branch's
-- average cost, 3 the cost alone, 4 a receipt: the stock and the average cost. Receipts of purchases are not queued:
-- their *_Aplicar procedures apply them and write their movement rows to INV_Cola_Existencias_Histo themselves.
CREATE TABLE INV_Cola_Existencias (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Caja_Id int NULL,
    Articulo_Id varchar(50) NOT NULL,
    Cola_Fecha datetime NOT NULL,
    Tipo_Operacion int NULL,
    Cola_Cantidad float NULL,
    Cola_Costo_Bruto float NULL,
    Cola_Descuento float NULL,
    Cola_Porc_Descuento float NULL,
    Cola_Pronto_Pago float NULL,
    Cola_Porc_Pronto_Pago float NULL,
    Cola_Costo_Neto float NULL,
    Cola_Impuesto float NULL,
    Cola_Porc_Impuesto float NULL,
    Cola_Total float NULL,
    Prov_Id int NULL,
    Documento_Tipo varchar(10) NULL,
    Documento_Id bigint NULL,
    Suc_Id_Relacion int NULL,
    Bodega_Id_Relacion int NULL,
    Cola_Costo_Neto_Dolar float NULL,
    Cola_Tipo_Cambio float NULL,
    Cliente_Id bigint NULL,
    Usuario_Id_Aplica int NULL,
    Cola_id int NULL
)
GO
-- INV_Cola_Existencias_Aplicar: applies the queued rows as they are queued, so that a caller reads the new stock at
-- once: each row's quantity enters its warehouse's stock and firm stock (a warehouse that doesn't hold the article yet gets its row),
-- an entry that carries its cost (types 2 and 4) first averages the branch cost with the stock held, as the receipts
-- do, a cost row (3) sets the branch cost and moves no stock; then the rows move to INV_Cola_Existencias_Histo, the
-- movement rows the kardex reads (a cost row with no quantity). What is still queued (019's stock plus queue) is
-- then nothing.
CREATE TRIGGER dbo.INV_Cola_Existencias_Aplicar ON INV_Cola_Existencias AFTER INSERT AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido, AxB_Activo)
    SELECT DISTINCT I.Emp_Id, I.Suc_Id, I.Bodega_Id, I.Articulo_Id, 0, 0, 1 FROM inserted I
    WHERE ISNULL(I.Tipo_Operacion, 0) <> 3
      AND NOT EXISTS (SELECT 1 FROM Articulo_X_Bodega B WHERE B.Emp_Id = I.Emp_Id AND B.Suc_Id = I.Suc_Id AND B.Bodega_Id = I.Bodega_Id AND B.Articulo_Id = I.Articulo_Id)
    UPDATE Articulo_x_Sucursal SET
        AxS_Costo_Actual = ISNULL((ISNULL((SELECT SUM(B.AxB_Existencia) FROM Articulo_X_Bodega B WHERE B.Emp_Id = Articulo_x_Sucursal.Emp_Id AND B.Suc_Id = Articulo_x_Sucursal.Suc_Id AND B.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND B.AxB_Existencia > 0), 0) * ISNULL(AxS_Costo_Actual, 0)
            + (SELECT SUM(I.Cola_Cantidad * ISNULL(I.Cola_Costo_Neto, 0)) FROM inserted I WHERE I.Emp_Id = Articulo_x_Sucursal.Emp_Id AND I.Suc_Id = Articulo_x_Sucursal.Suc_Id AND I.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND I.Tipo_Operacion IN (2, 4) AND I.Cola_Cantidad > 0))
            / NULLIF(ISNULL((SELECT SUM(B.AxB_Existencia) FROM Articulo_X_Bodega B WHERE B.Emp_Id = Articulo_x_Sucursal.Emp_Id AND B.Suc_Id = Articulo_x_Sucursal.Suc_Id AND B.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND B.AxB_Existencia > 0), 0)
            + (SELECT SUM(I.Cola_Cantidad) FROM inserted I WHERE I.Emp_Id = Articulo_x_Sucursal.Emp_Id AND I.Suc_Id = Articulo_x_Sucursal.Suc_Id AND I.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND I.Tipo_Operacion IN (2, 4) AND I.Cola_Cantidad > 0), 0), AxS_Costo_Actual)
    WHERE EXISTS (SELECT 1 FROM inserted I WHERE I.Emp_Id = Articulo_x_Sucursal.Emp_Id AND I.Suc_Id = Articulo_x_Sucursal.Suc_Id AND I.Articulo_Id = Articulo_x_Sucursal.Articulo_Id
                  AND I.Tipo_Operacion IN (2, 4) AND I.Cola_Cantidad > 0)
    UPDATE Articulo_x_Sucursal SET AxS_Costo_Actual = (SELECT MAX(I.Cola_Costo_Neto) FROM inserted I WHERE I.Emp_Id = Articulo_x_Sucursal.Emp_Id AND I.Suc_Id = Articulo_x_Sucursal.Suc_Id
                                                         AND I.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND I.Tipo_Operacion = 3)
    WHERE EXISTS (SELECT 1 FROM inserted I WHERE I.Emp_Id = Articulo_x_Sucursal.Emp_Id AND I.Suc_Id = Articulo_x_Sucursal.Suc_Id AND I.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND I.Tipo_Operacion = 3)
    UPDATE Articulo_X_Bodega SET
        AxB_Existencia = ISNULL(AxB_Existencia, 0) + (SELECT SUM(I.Cola_Cantidad) FROM inserted I WHERE I.Emp_Id = Articulo_X_Bodega.Emp_Id AND I.Suc_Id = Articulo_X_Bodega.Suc_Id
                                                      AND I.Bodega_Id = Articulo_X_Bodega.Bodega_Id AND I.Articulo_Id = Articulo_X_Bodega.Articulo_Id AND ISNULL(I.Tipo_Operacion, 0) <> 3),
        AxB_Existencia_Firme = ISNULL(AxB_Existencia_Firme, 0) + (SELECT SUM(I.Cola_Cantidad) FROM inserted I WHERE I.Emp_Id = Articulo_X_Bodega.Emp_Id AND I.Suc_Id = Articulo_X_Bodega.Suc_Id
                                                      AND I.Bodega_Id = Articulo_X_Bodega.Bodega_Id AND I.Articulo_Id = Articulo_X_Bodega.Articulo_Id AND ISNULL(I.Tipo_Operacion, 0) <> 3),
        AxB_Fec_Actualizacion = GETDATE()
    WHERE EXISTS (SELECT 1 FROM inserted I WHERE I.Emp_Id = Articulo_X_Bodega.Emp_Id AND I.Suc_Id = Articulo_X_Bodega.Suc_Id AND I.Bodega_Id = Articulo_X_Bodega.Bodega_Id
                  AND I.Articulo_Id = Articulo_X_Bodega.Articulo_Id AND ISNULL(I.Tipo_Operacion, 0) <> 3)
    INSERT INTO INV_Cola_Existencias_Histo (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Cola_Cantidad, Cola_Costo_Neto, Documento_Tipo, Documento_Id, Prov_Id)
    SELECT Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, CASE WHEN Tipo_Operacion = 3 THEN 0 ELSE Cola_Cantidad END, Cola_Costo_Neto, Documento_Tipo, Documento_Id, Prov_Id
    FROM inserted
    DELETE FROM INV_Cola_Existencias
    WHERE EXISTS (SELECT 1 FROM inserted I WHERE I.Emp_Id = INV_Cola_Existencias.Emp_Id AND I.Suc_Id = INV_Cola_Existencias.Suc_Id AND I.Bodega_Id = INV_Cola_Existencias.Bodega_Id
                  AND I.Articulo_Id = INV_Cola_Existencias.Articulo_Id AND I.Cola_Fecha = INV_Cola_Existencias.Cola_Fecha)
END
GO
-- INV_Cola_Existencias_Lote_Aplicar: applies the queued lot rows to the lot's stock in the warehouse (AxL_Existencia, and
-- Lote_Existencia, which the web lot lookup reads; a lot the warehouse doesn't hold yet gets its row, with its expiry
-- date); a cost row moves no stock. The rows stay: P_Consulta_Inv_Cola_Existencias_Lote reads them as the lot's
-- movements, and nothing reads this queue as pending.
CREATE TRIGGER dbo.INV_Cola_Existencias_Lote_Aplicar ON INV_Cola_Existencias_lote AFTER INSERT AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO Articulo_x_Bodega_x_Lote (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Lote_Numero, AxL_Existencia, Lote_Existencia, Lote_Fecha_Vencimiento)
    SELECT I.Emp_id, I.Suc_id, I.Bodega_id, I.Articulo_Id, I.Lote_Numero, 0, 0, MAX(I.Articulo_Fecha_Vence) FROM inserted I
    WHERE ISNULL(I.Tipo_Operacion, '0') <> '3'
      AND NOT EXISTS (SELECT 1 FROM Articulo_x_Bodega_x_Lote L WHERE L.Emp_Id = I.Emp_id AND L.Suc_Id = I.Suc_id AND L.Bodega_Id = I.Bodega_id
                      AND L.Articulo_Id = I.Articulo_Id AND L.Lote_Numero = I.Lote_Numero)
    GROUP BY I.Emp_id, I.Suc_id, I.Bodega_id, I.Articulo_Id, I.Lote_Numero
    UPDATE Articulo_x_Bodega_x_Lote SET
        AxL_Existencia = ISNULL(AxL_Existencia, 0) + (SELECT SUM(I.Cola_Cantidad) FROM inserted I WHERE I.Emp_id = Articulo_x_Bodega_x_Lote.Emp_Id AND I.Suc_id = Articulo_x_Bodega_x_Lote.Suc_Id
            AND I.Bodega_id = Articulo_x_Bodega_x_Lote.Bodega_Id AND I.Articulo_Id = Articulo_x_Bodega_x_Lote.Articulo_Id AND I.Lote_Numero = Articulo_x_Bodega_x_Lote.Lote_Numero
            AND ISNULL(I.Tipo_Operacion, '0') <> '3'),
        Lote_Existencia = ISNULL(Lote_Existencia, 0) + (SELECT SUM(I.Cola_Cantidad) FROM inserted I WHERE I.Emp_id = Articulo_x_Bodega_x_Lote.Emp_Id AND I.Suc_id = Articulo_x_Bodega_x_Lote.Suc_Id
            AND I.Bodega_id = Articulo_x_Bodega_x_Lote.Bodega_Id AND I.Articulo_Id = Articulo_x_Bodega_x_Lote.Articulo_Id AND I.Lote_Numero = Articulo_x_Bodega_x_Lote.Lote_Numero
            AND ISNULL(I.Tipo_Operacion, '0') <> '3')
    WHERE EXISTS (SELECT 1 FROM inserted I WHERE I.Emp_id = Articulo_x_Bodega_x_Lote.Emp_Id AND I.Suc_id = Articulo_x_Bodega_x_Lote.Suc_Id AND I.Bodega_id = Articulo_x_Bodega_x_Lote.Bodega_Id
                  AND I.Articulo_Id = Articulo_x_Bodega_x_Lote.Articulo_Id AND I.Lote_Numero = Articulo_x_Bodega_x_Lote.Lote_Numero AND ISNULL(I.Tipo_Operacion, '0') <> '3')
END
GO
-- Inv_Cola_Picking: first read at TCola_Picking_Impresor.vb.
CREATE TABLE Inv_Cola_Picking (
    Caja_id int NULL,
    Cola_TipoDoc int NULL,
    Cola_Origen int NULL,
    Cliente_id bigint NULL,
    Pedido_Id bigint NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Cedi_Id int NULL,
    Cola_Fec_Inserta datetime NULL,
    Pedido_Tipo int NULL,
    PreFactura_id bigint NULL,
    Cola_Estado int NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL
)
GO
-- Inv_Cola_Picking_Impresor: first read at TCola_Picking_Impresor.vb.
CREATE TABLE Inv_Cola_Picking_Impresor (
    Emp_Id int NULL,
    Cedi_Id int NULL,
    Suc_Id int NULL,
    Caja_id int NULL,
    Cola_TipoDoc int NULL,
    Cola_Origen int NULL,
    Pedido_Id bigint NULL,
    SubPedido_id bigint NULL,
    Impresor_id int NULL,
    Cola_Fec_Inserta datetime NULL,
    Pedido_Tipo int NULL,
    PreFactura_id bigint NULL,
    Cliente_id bigint NULL,
    Cola_Estado int NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL
)
GO
-- Inv_Cola_Transito: first read at TOrdenExterior.8.vb.
CREATE TABLE Inv_Cola_Transito (
    Emp_id int NULL,
    Suc_id int NULL,
    bodega_id int NULL,
    Articulo_Id varchar(50) NULL,
    Cola_Fecha datetime NULL,
    Cola_Cantidad float NULL,
    Documento_tipo varchar(200) NULL,
    Documento_id int NULL,
    Cola_Tipo varchar(200) NULL
)
GO
-- Inv_Compra_Dirigida_Detalle: first read at TCOMPRADIRIGIDA.3.vb.
CREATE TABLE Inv_Compra_Dirigida_Detalle (
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Existencia float NULL,
    Detalle_Sugerido float NULL,
    Detalle_Factor_Unitario int NULL,
    Detalle_Factor_Empaque float NULL,
    Detalle_Cantidad float NULL,
    Detalle_Costo_Bruto float NULL,
    Detalle_Descuento float NULL,
    Detalle_Impuesto float NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    CDirigida_Id bigint NULL,
    Detalle_Transito bit NULL,
    Detalle_Minimo float NULL,
    Detalle_Maximo float NULL,
    Detalle_Rotacion_Dias varchar(200) NULL,
    Detalle_PVD varchar(200) NULL,
    Detalle_Bonifica float NULL,
    Detalle_Porc_Descuento float NULL,
    Detalle_Porc_Impuesto float NULL,
    Detalle_Gasto float NULL,
    Detalle_Bonificacion_Monto float NULL,
    Detalle_Estado varchar(200) NULL,
    Detalle_Fecha datetime NULL
)
GO
-- Inv_Compra_Dirigida_Detalle_Desc: first read at TCOMPRADIRIGIDA.3.vb.
CREATE TABLE Inv_Compra_Dirigida_Detalle_Desc (
    Emp_Id int NULL,
    Suc_Id int NULL,
    CDirigida_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    DefDesc_Id int NULL,
    Detalle_Porcentaje float NULL,
    Detalle_Monto float NULL
)
GO
-- Inv_Compra_Dirigida_Detalle_Imp: first read at TCOMPRADIRIGIDA.3.vb.
CREATE TABLE Inv_Compra_Dirigida_Detalle_Imp (
    Emp_Id int NULL,
    Suc_Id int NULL,
    CDirigida_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Impuesto_id int NULL,
    Detalle_CostoConDesc float NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Impuesto_Monto float NULL
)
GO
-- INV_Conteo_Detalle: first read at TConteoProducto.11.vb.
CREATE TABLE INV_Conteo_Detalle (
    Emp_id int NULL,
    Suc_id int NULL,
    Bodega_id int NULL,
    Conteo_Tipo int NULL,
    Conteo_id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Existencia_Inicio float NULL,
    Detalle_Existencia_Conteo float NULL,
    Detalle_Existencia_Final float NULL,
    Detalle_Costo_Actual float NULL,
    Detalle_Estado varchar(200) NULL,
    Mov_id int NULL,
    Detalle_Desc_Porc_Venta money NULL,
    Detalle_Equivalencia varchar(200) NULL,
    Tipo_Presentacion_Id int NULL,
    Conteo_Estado varchar(50) NULL
)
GO
-- INV_Conteo_Detalle_Lote: first read at TConteoProducto.20.vb.
CREATE TABLE INV_Conteo_Detalle_Lote (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Conteo_Tipo int NULL,
    Conteo_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Cantidad float NULL,
    Lote_Vence int NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Usuario_Id int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
-- INV_Conteo_Detalle_Lote_Redistribucion: first read at TConteoProducto.4.vb.
CREATE TABLE INV_Conteo_Detalle_Lote_Redistribucion (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Conteo_Tipo int NULL,
    Conteo_id int NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Cantidad_Inicial float NULL,
    Lote_Cantidad float NULL,
    Usuario_Id int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
-- INV_Conteo_Detalle_Posicion: first read at TConteoProducto.17.vb.
CREATE TABLE INV_Conteo_Detalle_Posicion (
    Detalle_Existencia_Conteo float NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Bodega_id int NULL,
    Conteo_id int NULL,
    Conteo_Tipo int NULL,
    Articulo_Id varchar(50) NULL,
    Posicion_X_Id int NULL,
    Posicion_Y_Id int NULL,
    Posicion_Z_Id int NULL
)
GO
-- INV_Conteo_Entrada_Detalle: first read at TOrdenLocal.15.vb.
CREATE TABLE INV_Conteo_Entrada_Detalle (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Articulo_Id varchar(50) NULL,
    conteo_documento int NULL,
    Detalle_Cantidad_Conteo float NULL,
    Conteo_Tipo int NULL,
    Detalle_Estado varchar(200) NULL,
    conteo_id int NULL,
    Detalle_Art_Nombre varchar(200) NULL,
    Detalle_Factura varchar(200) NULL,
    Detalle_Costo float NULL,
    Detalle_Cantidad_Conteo_Bonificacion float NULL,
    Impuesto_Id int NULL
)
GO
-- INV_Conteo_Entrada_Detalle_lote: first read at TConteoEntrada.vb.
CREATE TABLE INV_Conteo_Entrada_Detalle_lote (
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Cantidad float NULL,
    Lote_Vence int NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Conteo_Tipo int NULL,
    Conteo_Documento int NULL,
    Conteo_id int NULL,
    Usuario_Id int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
-- Inv_Demanda: first read at TDemanda.vb.
CREATE TABLE Inv_Demanda (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Demanda_Cantidad float NULL,
    Demanda_Usuario varchar(200) NULL,
    Demanda_Fecha datetime NULL,
    Demanda_Id bigint IDENTITY(1,1) NOT NULL
)
GO
-- Inv_Despacho_Instruccion: first read at TOrdenLocal.7.vb.
CREATE TABLE Inv_Despacho_Instruccion (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    TipoDoc_Id int NULL,
    Tipo_Documento int NULL,
    Numero_Documento bigint NULL,
    Nivel1_Id int NULL,
    Nivel2_Id int NULL,
    Nivel3_Id int NULL,
    Ins_Despacho_Observacion varchar(200) NULL,
    Ins_Despacho_Fecha_Entrega datetime NULL,
    Ins_Despacho_Hora_Entrega datetime NULL,
    Ins_Despacho_Contacto varchar(200) NULL,
    Ins_Despacho_Fec_Actualizacion datetime NULL
)
GO
-- Inv_Despacho_Usuario: first read at TInvDespachoUsuario.vb.
CREATE TABLE Inv_Despacho_Usuario (
    Emp_Id int NULL,
    CEDI_Id int NULL,
    Usuario_Id int NULL,
    Fecha_Ultima_Actualizacion datetime NULL
)
GO
-- Inv_Dev_Proveedor_Detalle: first read at TOrdenLocal.11.vb.
CREATE TABLE Inv_Dev_Proveedor_Detalle (
    Articulo_Id varchar(50) NULL,
    Detalle_Cantidad float NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Bodega_id int NULL,
    Devolucion_Id bigint NULL,
    Detalle_Descuento float NULL,
    Detalle_Impuesto float NULL,
    Detalle_Costo_Bruto_Proveedor float NULL,
    Detalle_Total float NULL,
    Detalle_Id int NULL,
    Detalle_Factura varchar(200) NULL,
    Articulo_Nombre varchar(200) NULL,
    Detalle_Costo_Bruto float NULL,
    Detalle_Porc_Descuento float NULL,
    Detalle_Costo_Neto float NULL,
    Detalle_Porc_Impuesto float NULL,
    Detalle_Subtotal money NULL
)
GO
-- Inv_Dev_Proveedor_Detalle_Imp: first read at TDevolucionProveedor.vb.
CREATE TABLE Inv_Dev_Proveedor_Detalle_Imp (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Devolucion_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Impuesto_Id int NULL,
    Detalle_Cantidad float NULL,
    Detalle_CostoConDesc float NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Impuesto_Monto float NULL
)
GO
-- Inv_Dev_Proveedor_Detalle_Lote: first read at TDevolucionProveedor.vb.
CREATE TABLE Inv_Dev_Proveedor_Detalle_Lote (
    Emp_id int NULL,
    Suc_id int NULL,
    Bodega_id int NULL,
    Devolucion_Id bigint NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Cantidad float NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Usuario_Id int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
-- Inv_Empaque: first read at TInvEnvioEmpaque.vb.
CREATE TABLE Inv_Empaque (
    Empaque_Descripcion varchar(200) NULL,
    Emp_Id int NULL,
    Empaque_Codigo varchar(200) NULL,
    Empaque_Tipo int NULL,
    Empaque_Activo bit NULL,
    Empaque_Estado varchar(200) NULL,
    Suc_Id_Origen int NULL,
    Suc_Id_Destino int NULL,
    Empaque_Ciclos int NULL,
    Empaque_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL
)
GO
-- Inv_Entrada_Diferencia: first read at TBoletaExterior.3.vb.
CREATE TABLE Inv_Entrada_Diferencia (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Orden_Id int NULL,
    Boleta_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Boleta_Art_Nombre varchar(200) NULL,
    Prov_Id int NULL,
    Orden_Cantidad float NULL,
    Orden_Costo_Neto float NULL,
    Factura_Cantidad float NULL,
    Boleta_Cantidad float NULL,
    Boleta_Costo_Neto float NULL,
    Detalle_Nota float NULL,
    Boleta_Scaneo float NULL,
    Detalle_Faltante float NULL,
    Detalle_Devolucion float NULL,
    Detalle_Dif_Costo float NULL,
    Tipo_Id varchar(10) NULL,
    Factura_Numero varchar(50) NULL,
    Agencia_Id int NULL,
    Boleta_Bonificacion float NULL,
    Boleta_Impuesto_Bonifica float NULL,
    Boleta_Costo_Bruto float NULL,
    Boleta_Descuento float NULL,
    Boleta_Bonifica_CalcIV float NULL,
    Detalle_Dif_Bonif_Monto float NULL
)
GO
-- Inv_Envio_Empaque_Detalle: first read at TInvEnvioEmpaque.vb.
CREATE TABLE Inv_Envio_Empaque_Detalle (
    Empaque_Codigo varchar(200) NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    CEDI_Destino_Id int NULL,
    Bodega_Destino_Id int NULL,
    Envio_Id int NULL,
    Empaque_Recibido float NULL,
    Detalle_Id int NULL
)
GO
-- Inv_Envio_Empaque_Encabezado: first read at TInvEnvioEmpaque.vb.
CREATE TABLE Inv_Envio_Empaque_Encabezado (
    CEDI_Destino_Id int NULL,
    Bodega_Destino_Id int NULL,
    Envio_Estado varchar(200) NULL,
    Envio_Fecha_Aplica datetime NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Envio_Id int NULL,
    Envio_Fecha_Crea datetime NULL,
    Envio_Usuario_Crea int NULL,
    Envio_Fec_Actualizacion datetime NULL,
    Envio_Usuario_Aplica int NULL,
    Envio_Usuario_Recibe int NULL,
    Envio_Fecha_Recibe datetime NULL
)
GO
-- Inv_Etiqueta_Format_Detalle: first read at TEtiqueta.vb.
CREATE TABLE Inv_Etiqueta_Format_Detalle (
    Datos varchar(200) NULL,
    X varchar(200) NULL,
    Y varchar(200) NULL,
    Font varchar(200) NULL,
    Size varchar(200) NULL,
    Align varchar(200) NULL,
    Incremento int NULL,
    Ignorar int NULL,
    Formato varchar(200) NULL,
    Detalle int NULL,
    Imprimir_Contenido varchar(200) NULL,
    Contenido varchar(200) NULL,
    Campo_BD varchar(200) NULL,
    Longitud int NULL,
    Documento varchar(200) NULL
)
GO
-- Inv_Etiqueta_Format_Encabezado: first read at TEtiqueta.vb.
CREATE TABLE Inv_Etiqueta_Format_Encabezado (
    Consecutivo int NULL,
    Documento varchar(200) NULL,
    Documento_Nombre varchar(200) NULL,
    Documento_Tipo varchar(200) NULL,
    Width int NULL,
    Height int NULL,
    Incremento int NULL,
    Documento_Alto_Encabezado varchar(200) NULL,
    Documento_Alto_Pie varchar(200) NULL,
    Cantidad float NULL,
    Incremento_Y varchar(200) NULL,
    Documento_Activo bit NULL
)
GO
-- Inv_Guia_Cliente_Detalle: first read at TGuiaClienteEncabezado.vb.
CREATE TABLE Inv_Guia_Cliente_Detalle (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Guia_Id bigint NULL,
    TipoDoc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Detalle_Cobro int NULL,
    Detalle_Id int NULL,
    Detalle_Monto float NULL,
    Detalle_Despacho varchar(200) NULL,
    Detalle_Fecha_Crea datetime NULL,
    Detalle_Fecha_Entrega datetime NULL,
    Detalle_Peso float NULL,
    Detalle_Volumen float NULL
)
GO
-- inv_hablador_format_detalle: first read at THablador.vb.
CREATE TABLE inv_hablador_format_detalle (
    Datos varchar(200) NULL,
    X varchar(200) NULL,
    Y varchar(200) NULL,
    Font varchar(200) NULL,
    Size varchar(200) NULL,
    Align varchar(200) NULL,
    Incremento int NULL,
    Ignorar int NULL,
    Formato varchar(200) NULL,
    Detalle int NULL,
    Imprimir_Contenido varchar(200) NULL,
    Contenido varchar(200) NULL,
    Campo_BD varchar(200) NULL,
    Longitud int NULL,
    Documento varchar(200) NULL
)
GO
-- inv_hablador_format_encabezado: first read at THablador.vb.
CREATE TABLE inv_hablador_format_encabezado (
    Consecutivo int NULL,
    Documento varchar(200) NULL,
    Documento_Nombre varchar(200) NULL,
    Documento_Tipo varchar(200) NULL,
    Width int NULL,
    Height int NULL,
    Incremento int NULL,
    Documento_Alto_Encabezado varchar(200) NULL,
    Documento_Alto_Pie varchar(200) NULL,
    Documento_Activo bit NULL
)
GO
-- Inv_Nota_Credito_Detalle: first read at TNotaCreditoEncabezado.vb.
CREATE TABLE Inv_Nota_Credito_Detalle (
    Emp_Id int NULL,
    Nota_Id int NULL,
    Detalle_Costo_Nuevo float NULL,
    Detalle_Valor_Disminuir float NULL,
    Detalle_Modifica_Precio bit NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Id int NULL,
    Detalle_Existencia float NULL,
    Detalle_Costo_Actual float NULL
)
GO
-- Inv_Nota_Credito_Encabezado: first read at TNotaCreditoEncabezado.vb.
CREATE TABLE Inv_Nota_Credito_Encabezado (
    Emp_Id int NULL,
    Nota_Id int NULL,
    Prov_Id int NULL,
    Nota_Comentario varchar(200) NULL,
    Nota_Estado varchar(200) NULL,
    Nota_Usuario_Crea int NULL,
    Nota_Fecha_Crea datetime NULL,
    Nota_Usuario_Aplica int NULL,
    Nota_Fecha_Aplica datetime NULL,
    Nota_Monto float NULL,
    Nota_Porcentaje float NULL,
    Nota_Prorrateo bit NULL,
    Nota_Total_Ajuste float NULL,
    Nota_Ajuste_Id int NULL,
    Nota_Numero varchar(200) NULL,
    Suc_Id int NULL
)
GO
-- Inv_Nota_Credito_Factura: first read at TNotaCreditoEncabezado.vb.
CREATE TABLE Inv_Nota_Credito_Factura (
    Emp_Id int NULL,
    Nota_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Factura_Id bigint NULL
)
GO
-- Inv_Pedido_Web_Encabezado: first read at TOrdenLocal.9.vb.
CREATE TABLE Inv_Pedido_Web_Encabezado (
    Suc_Id int NULL,
    Emp_Id int NULL,
    PedidoWeb_id bigint NULL,
    Bodega_id int NULL,
    Cliente_Id bigint NULL,
    Usuario_Id int NULL,
    PedidoWeb_Can_Procesado int NULL,
    PedidoWeb_Can_NOProcesado int NULL,
    PedidoWeb_Fec_Transaccion datetime NULL,
    PedidoWeb_Procesado bit NULL,
    Detalle_Agencia_id int NULL,
    Detalle_Prov_Id int NULL,
    Prefactura_Id int NULL
)
GO
-- Inv_Pendiente_Entrega_Detalle: first read at TFacturaPendiente.vb.
CREATE TABLE Inv_Pendiente_Entrega_Detalle (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Pendiente_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Pendiente_Cantidad float NULL
)
GO
-- Inv_Pendiente_Entrega_Encabezado: first read at TFacturaPendiente.vb.
CREATE TABLE Inv_Pendiente_Entrega_Encabezado (
    Pendiente_Id int NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Pendiente_Fecha datetime NULL,
    TipoDoc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id int NULL,
    Mov_Id int NULL,
    Pendiente_Origen varchar(200) NULL
)
GO
-- Inv_Reclamo: first read at TReclamo.vb.
CREATE TABLE Inv_Reclamo (
    Emp_Id int NULL,
    No_Reclamo varchar(200) NULL,
    Detalle_Id int NULL,
    Fecha datetime NULL,
    Usuario_Crea int NULL,
    Estado varchar(200) NULL,
    Suc_Id_Origen int NULL,
    Suc_Id_Destino int NULL,
    Tipo varchar(200) NULL,
    No_Documento varchar(200) NULL,
    Articulo_Id varchar(50) NULL,
    Costo_Unitario float NULL,
    Precio_Unitario float NULL,
    Cantidad_Enviada float NULL,
    Cantidad_Recibida float NULL,
    Cantidad_Reclamo float NULL,
    Motivo_Id int NULL,
    Fecha_Vencimiento datetime NULL,
    Observaciones varchar(200) NULL,
    Solucion varchar(200) NULL,
    Fecha_Solucion datetime NULL,
    Usuario_Soluciona int NULL,
    Comentarios varchar(200) NULL,
    Bodega_Id_Origen int NULL,
    Bodega_Id_Destino int NULL,
    Condicion_Danio varchar(200) NULL,
    Fecha_Aplicacion datetime NULL,
    Pedido_Id int NULL,
    Fecha_Ult_Actualizacion datetime NULL,
    Usuario_Anula int NULL,
    Fecha_Anulacion datetime NULL,
    Usuario_Aplica varchar(200) NULL,
    Dividido bit NULL
)
GO
-- INV_Ruta: first read at WELVAVEX.Inventario.GuiaTransportista_Encabezado.vb.
CREATE TABLE INV_Ruta (
    Ruta_Nombre varchar(200) NULL,
    Emp_id int NULL,
    Ruta_id int NULL,
    Ruta_Estado bit NULL,
    Ruta_Fec_Actualizacion datetime NULL
)
GO
-- INV_SubConteo_Detalle: first read at TConteoProductoDistribucion.vb.
CREATE TABLE INV_SubConteo_Detalle (
    Emp_id int NULL,
    Suc_id int NULL,
    Bodega_id int NULL,
    Conteo_Tipo int NULL,
    Conteo_id int NULL,
    SubConteo_id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Conteo float NULL,
    Cantidad float NULL
)
GO
-- INV_SubConteo_Detalle_Lote: first read at TConteoProductoDistribucion.vb.
CREATE TABLE INV_SubConteo_Detalle_Lote (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Conteo_Tipo int NULL,
    Conteo_Id int NULL,
    SubConteo_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Cantidad float NULL,
    Lote_Vence int NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Usuario_Id int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
-- INV_SubConteo_Encabezado: first read at TConteoProductoDistribucion.vb.
CREATE TABLE INV_SubConteo_Encabezado (
    Emp_id int NULL,
    Suc_id int NULL,
    Bodega_id int NULL,
    Conteo_Tipo int NULL,
    Conteo_id int NULL,
    SubConteo_id int NULL,
    SubConteo_Usuario int NULL,
    SubConteo_Fecha datetime NULL,
    SubConteo_Estado varchar(200) NULL,
    SubConteo_Fecha_Aplica datetime NULL,
    Articulo_id int NULL,
    Detalle_Costo_Actual float NULL,
    Detalle_Estado varchar(200) NULL,
    Detalle_Existencia_Conteo float NULL,
    Detalle_Existencia_Final float NULL,
    Detalle_Existencia_Inicio float NULL,
    Mov_id int NULL
)
GO
-- Motivo_Reclamo: first read at TReclamo.vb.
CREATE TABLE Motivo_Reclamo (
    Motivo_Aplica_Condicion_Danado varchar(200) NULL,
    Motivo_Aplica_Fecha_Vencimiento datetime NULL,
    Emp_Id int NULL,
    Motivo_Id int NULL,
    Motivo_AplicaEn varchar(200) NULL,
    Motivo_Descripcion varchar(200) NULL,
    Motivo_Activo bit NULL,
    Motivo_Fecha_Creacion datetime NULL,
    Motivo_Usuario_Creacion int NULL,
    Motivo_Fecha_Modificacion datetime NULL,
    Motivo_Usuario_Modificacion int NULL,
    Articulo_Id int NULL,
    Detalle_Id int NULL,
    No_Reclamo varchar(200) NULL
)
GO
-- Mov_Inventario_Detalle: first read at TMovimiento.4.vb.
CREATE TABLE Mov_Inventario_Detalle (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Mov_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Cantidad money NULL,
    Detalle_Id int NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Bulto int NULL,
    Detalle_Cantidad_Consignacion int NULL,
    Detalle_Cantidad_Firme money NULL,
    Detalle_Costo_Bruto_Unitario money NULL,
    Detalle_Costo_Unitario float NULL,
    Detalle_Precio_Unitario money NULL,
    Detalle_SubTotal money NULL,
    Detalle_Costo_Unitario_Ant float NULL,
    Detalle_Costo_Bruto_Anterior money NULL,
    Detalle_Estado varchar(200) NULL,
    Detalle_Costo_Unitario_Dolar money NULL,
    Detalle_Costo_Unitario_Ant_Dolar money NULL,
    Detalle_Tipo_Cambio money NULL,
    Detalle_Cantidad_Recibida money NULL,
    Detalle_Desc_Porc_Venta money NULL,
    Detalle_Exceso int NULL
)
GO
-- Mov_Inventario_Detalle_lote: first read at TMovimiento.10.vb.
CREATE TABLE Mov_Inventario_Detalle_lote (
    Lote_Cantidad float NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Bodega_id int NULL,
    Mov_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Fecha_Actualizacion datetime NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Usuario_Id int NULL
)
GO
-- Nauca: first read at TOrdenCalculo.vb.
CREATE TABLE Nauca (
    Nauca_Nombre varchar(200) NULL,
    Emp_Id int NULL,
    Nauca_id varchar(200) NULL,
    Nauca_Advalorem float NULL,
    Nauca_Ley float NULL,
    Nauca_Otro float NULL,
    Nauca_Selectivo float NULL,
    Nauca_Sobretasa float NULL,
    Nauca_Venta float NULL,
    Pais_Id int NULL,
    Nauca_Ley6946 float NULL,
    Nauca_DAI float NULL,
    Nauca_IDA float NULL,
    Nauca_IFAM float NULL,
    Nauca_Especifico float NULL,
    Nauca_Ganancia_Estimada float NULL,
    Nauca_Fec_Actualizacion datetime NULL
)
GO
-- Orden_Exterior_Detalle: first read at TOrdenExterior.8.vb.
CREATE TABLE Orden_Exterior_Detalle (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Orden_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Transito bit NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Bulto float NULL,
    Detalle_Factor_Empaque float NULL,
    Detalle_Cantidad float NULL,
    Detalle_Cancelado float NULL,
    Detalle_Recibido float NULL,
    Detalle_Desalmacenado float NULL,
    Detalle_Sugerido float NULL,
    Detalle_Demanda float NULL,
    Detalle_Bonifica float NULL,
    Detalle_Factor_Unitario int NULL,
    Detalle_Costo_Bruto float NULL,
    Detalle_Porc_Descuento float NULL,
    Detalle_Descuento float NULL,
    Detalle_Costo_Neto float NULL,
    Detalle_Porc_Impuesto float NULL,
    Detalle_Impuesto float NULL,
    Detalle_SubTotal_Bruto float NULL,
    Detalle_SubTotal_Neto float NULL,
    Detalle_Total float NULL,
    Detalle_Estado varchar(200) NULL,
    Detalle_Cantidad_Fiscal float NULL,
    Detalle_Costo_Neto_Dolar float NULL,
    Detalle_Tipo_Cambio money NULL,
    Detalle_Cubicaje varchar(200) NULL,
    Detalle_Cubicaje_Unidad_id int NULL,
    Detalle_Cubicaje_Total float NULL,
    Detalle_Porc_ProntoPago float NULL,
    Detalle_ProntoPago float NULL,
    Detalle_Pedido_Esp float NULL
)
GO
-- orden_exterior_detalle_Desc: first read at TOrdenExterior.4.vb.
CREATE TABLE orden_exterior_detalle_Desc (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Orden_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    DefDesc_Id int NULL,
    Detalle_Porcentaje float NULL,
    Detalle_Monto float NULL
)
GO
-- orden_Exterior_detalle_Imp: first read at TOrdenExterior.3.vb.
CREATE TABLE orden_Exterior_detalle_Imp (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Orden_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Impuesto_Id int NULL,
    Detalle_CostoConDesc float NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Impuesto_Monto float NULL
)
GO
-- Orden_Exterior_Pedido_Esp: first read at TOrdenExterior.3.vb.
CREATE TABLE Orden_Exterior_Pedido_Esp (
    PedidoEsp_Cantidad float NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Orden_Id int NULL,
    PedidoEsp_Cliente float NULL,
    Articulo_Id varchar(50) NULL
)
GO
-- Orden_Local_Detalle: first read at TOrdenLocal.15.vb.
CREATE TABLE Orden_Local_Detalle (
    Emp_ID int NULL,
    Suc_ID int NULL,
    Orden_Id bigint NULL,
    Detalle_ID int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Transito int NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Bulto float NULL,
    Detalle_Factor_Empaque float NULL,
    Detalle_Cantidad float NULL,
    Detalle_Cancelado float NULL,
    Detalle_Recibido float NULL,
    Detalle_Sugerido float NULL,
    Detalle_Demanda float NULL,
    Detalle_Bonifica float NULL,
    Detalle_Factor_Unitario int NULL,
    Detalle_Costo_Bruto float NULL,
    Detalle_Porc_Descuento float NULL,
    Detalle_Descuento float NULL,
    Detalle_Porc_ProntoPago float NULL,
    Detalle_ProntoPago float NULL,
    Detalle_Costo_Neto float NULL,
    Detalle_Porc_Impuesto float NULL,
    Detalle_Impuesto float NULL,
    Detalle_SubTotal_Bruto float NULL,
    Detalle_SubTotal_Neto float NULL,
    Detalle_Gasto float NULL,
    Detalle_Bonificacion_Monto float NULL,
    Detalle_Total float NULL,
    Detalle_Estado varchar(10) NULL,
    Detalle_Pedido_Esp float NULL,
    Detalle_Existencia float NULL,
    Detalle_Num_Factura varchar(200) NULL,
    Temporada_Cantidad float NULL,
    Detalle_Bonifica_CalcIV bit NULL,
    Detalle_Recibido_Bonifica float NULL,
    Detalle_Cantidad_Transito float NULL,
    Detalle_Costo_Bruto_Original float NULL,
    Detalle_Impuesto_Bonifica float NULL,
    Detalle_Costo_Neto_Dolar float NULL,
    Detalle_Tipo_Cambio money NULL,
    Impuesto_Id int NULL
)
GO
-- orden_local_detalle_Desc: first read at TOrdenLocal.6.vb.
CREATE TABLE orden_local_detalle_Desc (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Orden_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    DefDesc_Id int NULL,
    Detalle_Porcentaje float NULL,
    Detalle_Monto float NULL
)
GO
-- Orden_Local_Detalle_Imp: first read at TOrdenLocal.7.vb.
CREATE TABLE Orden_Local_Detalle_Imp (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Orden_Id bigint NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Id int NULL,
    Impuesto_id int NULL,
    Detalle_CostoConDesc float NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Impuesto_Monto float NULL,
    Detalle_Impuesto_Monto_Bonifica float NULL
)
GO
-- Orden_Local_Pedido_Esp: first read at TOrdenLocal.10.vb.
CREATE TABLE Orden_Local_Pedido_Esp (
    PedidoEsp_Cantidad float NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Orden_Id int NULL,
    PedidoEsp_Cliente float NULL,
    Articulo_Id varchar(50) NULL
)
GO
-- Pedido_Detalle: first read at TPedido.vb.
CREATE TABLE Pedido_Detalle (
    Articulo_Id varchar(50) NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Pedido_Id int NULL,
    Detalle_Id int NULL,
    Detalle_Cantidad float NULL,
    Detalle_Estado varchar(200) NULL,
    Detalle_Existencia_Cedi float NULL,
    SubPedido_Id bigint NULL,
    Detalle_Transito bit NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Sugerido float NULL,
    Detalle_Despachado float NULL,
    Detalle_Despachado_Consig float NULL,
    Detalle_Despachado_Firme float NULL,
    Detalle_Precio_Unitario money NULL,
    Detalle_Costo_Bruto float NULL,
    Detalle_Descuento float NULL,
    Detalle_Impuesto float NULL,
    Detalle_Costo_Neto float NULL,
    Detalle_Costo_Neto_Dolar float NULL,
    Detalle_Tipo_Cambio money NULL,
    Detalle_Sugerido_Diferencia float NULL,
    Detalle_Existencia float NULL,
    Detalle_PromedioVentaDiaria float NULL,
    Detalle_Rotacion_EnDias bit NULL,
    Detalle_Minimo_Existencia float NULL,
    Detalle_Maximo_Existencia float NULL,
    Detalle_Cantidad_Minima float NULL,
    Detalle_Cant_Transito float NULL,
    Detalle_Factor_Unitario int NULL,
    Detalle_Comprometido float NULL,
    Detalle_Demanda float NULL,
    Detalle_Pedido_Esp float NULL,
    Cedi_Id int NULL
)
GO
-- Pedido_Encabezado_Historico: first read at TPedido.7.vb.
CREATE TABLE Pedido_Encabezado_Historico (
    Pedido_Id int NULL,
    Emp_Id int NULL,
    Suc_Id int NULL
)
GO
-- PV_Prefactura_Detalle: first read at TOrdenLocal.9.vb.
CREATE TABLE PV_Prefactura_Detalle (
    Articulo_Id varchar(50) NULL,
    Detalle_Cantidad float NULL,
    Detalle_Costo_Unitario float NULL,
    Detalle_Descuento_Porc float NULL,
    Detalle_Descuento_Monto float NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Impuesto_Monto float NULL,
    Emp_Id int NULL,
    Suc_id int NULL,
    Prefactura_Id bigint NULL,
    Detalle_Total float NULL,
    Detalle_Costo_Unitario_Dolar money NULL,
    Detalle_Tipo_Cambio money NULL,
    Detalle_Precio_Unitario money NULL,
    Detalle_Gasto_Monto float NULL,
    Detalle_Tipo_Linea varchar(200) NULL,
    Detalle_Porc_Precio_Sug float NULL,
    Detalle_Factor_Unidades float NULL,
    Detalle_Precio_Original money NULL,
    Detalle_id int NULL,
    Detalle_Cotizacion_Telefono_Porc float NULL,
    Detalle_Cotizacion_Telefono_Monto float NULL,
    CC_id int NULL,
    Detalle_Articulo_Principal varchar(50) NULL,
    Detalle_Cantidad_Comprometida float NULL
)
GO
-- Ticket_Detalle_Lote: first read at TFacturaInv.6.vb.
CREATE TABLE Ticket_Detalle_Lote (
    Emp_id int NULL,
    TipoDoc_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Factura_id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Cantidad float NULL,
    Lote_Vence int NULL,
    Lote_Fecha_Vencimiento datetime NULL
)
GO
-- Tipo_Presentacion: first read at TConteoProducto.vb.
CREATE TABLE Tipo_Presentacion (
    Tipo_Presentacion_Id int NULL,
    Tipo_Presentacion_Nombre varchar(200) NULL,
    Emp_id int NULL
)
GO
-- Boleta_Local_Detalle_Desc_Hist: the applied receipts' line discounts, as boleta_local_detalle_Desc.
CREATE TABLE Boleta_Local_Detalle_Desc_Hist (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    DefDesc_Id int NULL,
    Detalle_Porcentaje float NULL,
    Detalle_Monto float NULL
)
GO
-- Boleta_Local_Detalle_Imp_Hist: the applied receipts' line taxes, as Boleta_Local_Detalle_Imp.
CREATE TABLE Boleta_Local_Detalle_Imp_Hist (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Impuesto_Id int NULL,
    Detalle_CostoConDesc float NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Impuesto_Monto float NULL,
    Detalle_Impuesto_Monto_Bonifica float NULL
)
GO
-- INV_Entrada_Diferencia_Hist: the differences of applied receipts, as Inv_Entrada_Diferencia.
CREATE TABLE INV_Entrada_Diferencia_Hist (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Orden_Id int NULL,
    Boleta_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Boleta_Art_Nombre varchar(200) NULL,
    Prov_Id int NULL,
    Orden_Cantidad float NULL,
    Orden_Costo_Neto float NULL,
    Factura_Cantidad float NULL,
    Boleta_Cantidad float NULL,
    Boleta_Costo_Neto float NULL,
    Detalle_Nota float NULL,
    Boleta_Scaneo float NULL,
    Detalle_Faltante float NULL,
    Detalle_Devolucion float NULL,
    Detalle_Dif_Costo float NULL,
    Tipo_Id varchar(10) NULL,
    Factura_Numero varchar(50) NULL,
    Agencia_Id int NULL,
    Boleta_Bonificacion float NULL,
    Boleta_Impuesto_Bonifica float NULL,
    Boleta_Costo_Bruto float NULL,
    Boleta_Descuento float NULL,
    Boleta_Bonifica_CalcIV float NULL,
    Detalle_Dif_Bonif_Monto float NULL
)
GO
-- Factura_Detalle_Lote: the lots of invoice lines, as Ticket_Detalle_Lote.
CREATE TABLE Factura_Detalle_Lote (
    Emp_id int NULL,
    TipoDoc_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Factura_id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Lote_Numero varchar(200) NULL,
    Lote_Cantidad float NULL,
    Lote_Vence int NULL,
    Lote_Fecha_Vencimiento datetime NULL
)
GO
-- Procedures of 025. Stock lives in Articulo_X_Bodega (AxB_Existencia), costs in Articulo_x_Sucursal;
-- every stock change of a document is kept in INV_Cola_Existencias_Histo (the movement rows: the
-- article's purchases read them by Documento_Tipo), and goods on order in Inv_Cola_Transito (a signed
-- quantity per article, warehouse and document: the transit of an article is their sum).
-- Inv_Orden_Local_Aplicar: applies a local purchase order (TOrdenLocal.Aplicar): the order's lines go
-- into transit for its warehouse and the order is marked AP by the applying user.
CREATE PROCEDURE dbo.Inv_Orden_Local_Aplicar @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Orden_Id bigint, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Estado varchar(10)
    SELECT @Estado = Orden_Estado FROM Orden_Local_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
    IF @Estado IS NULL OR @Estado IN ('AP', 'AN', 'RE')
        RETURN;
    UPDATE Orden_Local_Detalle SET Detalle_Cantidad_Transito = ISNULL(Detalle_Cantidad, 0) + ISNULL(Detalle_Bonifica, 0)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
    INSERT INTO Inv_Cola_Transito (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Cola_Cantidad, Documento_Tipo, Documento_Id, Cola_Tipo)
    SELECT @Emp_Id, @Suc_Id, @Bodega_Id, Articulo_Id, GETDATE(), SUM(ISNULL(Detalle_Cantidad, 0) + ISNULL(Detalle_Bonifica, 0)), 'LOC', @Orden_Id, 'E'
    FROM Orden_Local_Detalle
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
    GROUP BY Articulo_Id
    UPDATE Orden_Local_Encabezado SET Orden_Estado = 'AP', Orden_Fecha_Aplica = GETDATE(), Orden_Usuario_Aplica = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
END
GO
-- Inv_Orden_Local_Anular: annuls a local order (TOrdenLocal.Anular): what an applied order still has in
-- transit (ordered less received) leaves the transit, and the order is marked AN by the user.
CREATE PROCEDURE dbo.Inv_Orden_Local_Anular @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Orden_Id bigint, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Estado varchar(10)
    SELECT @Estado = Orden_Estado FROM Orden_Local_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
    IF @Estado IS NULL OR @Estado = 'AN'
        RETURN;
    IF @Estado = 'AP'
    BEGIN
        INSERT INTO Inv_Cola_Transito (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Cola_Cantidad, Documento_Tipo, Documento_Id, Cola_Tipo)
        SELECT @Emp_Id, @Suc_Id, @Bodega_Id, Articulo_Id, GETDATE(), -SUM(ISNULL(Detalle_Cantidad_Transito, 0)), 'LOC', @Orden_Id, 'S'
        FROM Orden_Local_Detalle
        WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id AND ISNULL(Detalle_Cantidad_Transito, 0) > 0
        GROUP BY Articulo_Id
        UPDATE Orden_Local_Detalle SET Detalle_Cantidad_Transito = 0
        WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
    END
    UPDATE Orden_Local_Encabezado SET Orden_Estado = 'AN', Orden_Fecha_Anula = GETDATE(), Orden_Usuario_Anula = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
END
GO
-- Inv_Boleta_Local_Aplicar: applies a local goods receipt (TBoletaLocal.Aplicar). Each article's
-- received quantity (entered plus bonus) enters the warehouse's stock; the branch cost becomes the
-- weighted average of the stock held and the receipt's net cost, and the last cost the receipt's;
-- the movement rows are written (LOC); the order's lines count what was received and, unless the
-- transit is kept, the received quantity leaves the transit; an order received in full becomes RE.
-- The receipt (lines, discounts, taxes, differences) goes to the history tables as AP, where applied
-- receipts are read.
CREATE PROCEDURE dbo.Inv_Boleta_Local_Aplicar @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Boleta_Id bigint, @Orden_Id bigint,
    @Prov_Id int, @Agencia_Id int, @Usuario_Id int, @Mantener_Transito bit = 0 AS
BEGIN
    SET NOCOUNT ON;
    IF NOT EXISTS (SELECT 1 FROM Boleta_Local_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id
                   AND Boleta_Id = @Boleta_Id AND ISNULL(Boleta_Estado, '') NOT IN ('AP', 'AN', 'PD'))
        RETURN;
    INSERT INTO Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Costo_Actual)
    SELECT DISTINCT @Emp_Id, @Suc_Id, D.Articulo_Id, 0 FROM Boleta_Local_Detalle D
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id
      AND NOT EXISTS (SELECT 1 FROM Articulo_x_Sucursal S WHERE S.Emp_Id = @Emp_Id AND S.Suc_Id = @Suc_Id AND S.Articulo_Id = D.Articulo_Id)
    INSERT INTO Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido, AxB_Activo)
    SELECT DISTINCT @Emp_Id, @Suc_Id, @Bodega_Id, D.Articulo_Id, 0, 0, 1 FROM Boleta_Local_Detalle D
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id
      AND NOT EXISTS (SELECT 1 FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = @Suc_Id AND B.Bodega_Id = @Bodega_Id AND B.Articulo_Id = D.Articulo_Id)
    UPDATE Articulo_x_Sucursal SET
        AxS_Costo_Actual = ISNULL((ISNULL((SELECT SUM(B.AxB_Existencia) FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = @Suc_Id AND B.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND B.AxB_Existencia > 0), 0) * ISNULL(AxS_Costo_Actual, 0)
            + ISNULL((SELECT SUM(ISNULL(D.Detalle_Cantidad_Entrada, 0) * ISNULL(D.Detalle_Costo_Neto, 0)) FROM Boleta_Local_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id), 0))
            / NULLIF(ISNULL((SELECT SUM(B.AxB_Existencia) FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = @Suc_Id AND B.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND B.AxB_Existencia > 0), 0)
            + ISNULL((SELECT SUM(ISNULL(D.Detalle_Cantidad_Entrada, 0) + ISNULL(D.Detalle_Bonificacion, 0)) FROM Boleta_Local_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id), 0), 0), AxS_Costo_Actual),
        AxS_Ultimo_Costo = (SELECT MAX(D.Detalle_Costo_Neto) FROM Boleta_Local_Detalle D
                            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id
                              AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id),
        AxS_Ultimo_Costo_Dolar = (SELECT MAX(D.Detalle_Costo_Neto_Dolar) FROM Boleta_Local_Detalle D
                            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id
                              AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Boleta_Local_Detalle D
                          WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id)
    UPDATE Articulo_X_Bodega SET
        AxB_Cant_Ult_Compra = (SELECT SUM(ISNULL(D.Detalle_Cantidad_Entrada, 0) + ISNULL(D.Detalle_Bonificacion, 0)) FROM Boleta_Local_Detalle D
                               WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id
                                 AND D.Articulo_Id = Articulo_X_Bodega.Articulo_Id),
        AxB_Fec_Ult_Compra = GETDATE(), AxB_Fec_Actualizacion = GETDATE()
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Boleta_Local_Detalle D
                          WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id)
    UPDATE Articulo_X_Bodega SET AxB_Existencia = ISNULL(AxB_Existencia, 0) + ISNULL(AxB_Cant_Ult_Compra, 0)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Boleta_Local_Detalle D
                          WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id)
    INSERT INTO INV_Cola_Existencias_Histo (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Cola_Cantidad, Cola_Costo_Neto, Documento_Tipo, Documento_Id, Prov_Id)
    SELECT @Emp_Id, @Suc_Id, @Bodega_Id, Articulo_Id, GETDATE(), ISNULL(Detalle_Cantidad_Entrada, 0) + ISNULL(Detalle_Bonificacion, 0),
           Detalle_Costo_Neto, 'LOC', @Boleta_Id, @Prov_Id
    FROM Boleta_Local_Detalle
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    UPDATE Orden_Local_Detalle SET
        Detalle_Recibido = ISNULL(Detalle_Recibido, 0) + (SELECT ISNULL(SUM(D.Detalle_Cantidad_Entrada), 0) FROM Boleta_Local_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Orden_Local_Detalle.Articulo_Id),
        Detalle_Recibido_Bonifica = ISNULL(Detalle_Recibido_Bonifica, 0) + (SELECT ISNULL(SUM(D.Detalle_Bonificacion), 0) FROM Boleta_Local_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Orden_Local_Detalle.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
      AND Detalle_Id = (SELECT MIN(O.Detalle_Id) FROM Orden_Local_Detalle O
                        WHERE O.Emp_Id = @Emp_Id AND O.Suc_Id = @Suc_Id AND O.Orden_Id = @Orden_Id AND O.Articulo_Id = Orden_Local_Detalle.Articulo_Id)
    IF @Mantener_Transito = 0
    BEGIN
        INSERT INTO Inv_Cola_Transito (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Cola_Cantidad, Documento_Tipo, Documento_Id, Cola_Tipo)
        SELECT @Emp_Id, @Suc_Id, @Bodega_Id, O.Articulo_Id, GETDATE(),
               -(SELECT CASE WHEN SUM(ISNULL(D.Detalle_Cantidad_Entrada, 0) + ISNULL(D.Detalle_Bonificacion, 0)) > ISNULL(O.Detalle_Cantidad_Transito, 0)
                             THEN ISNULL(O.Detalle_Cantidad_Transito, 0) ELSE SUM(ISNULL(D.Detalle_Cantidad_Entrada, 0) + ISNULL(D.Detalle_Bonificacion, 0)) END
                 FROM Boleta_Local_Detalle D
                 WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = O.Articulo_Id),
               'BLO', @Boleta_Id, 'S'
        FROM Orden_Local_Detalle O
        WHERE O.Emp_Id = @Emp_Id AND O.Suc_Id = @Suc_Id AND O.Orden_Id = @Orden_Id AND ISNULL(O.Detalle_Cantidad_Transito, 0) > 0
          AND O.Articulo_Id IN (SELECT D.Articulo_Id FROM Boleta_Local_Detalle D
                                WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id)
        UPDATE Orden_Local_Detalle SET Detalle_Cantidad_Transito = ISNULL(Detalle_Cantidad_Transito, 0) + ISNULL((SELECT SUM(T.Cola_Cantidad) FROM Inv_Cola_Transito T
            WHERE T.Emp_Id = @Emp_Id AND T.Suc_Id = @Suc_Id AND T.Bodega_Id = @Bodega_Id AND T.Documento_Tipo = 'BLO' AND T.Documento_Id = @Boleta_Id
              AND T.Articulo_Id = Orden_Local_Detalle.Articulo_Id), 0)
        WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id AND ISNULL(Detalle_Cantidad_Transito, 0) > 0
    END
    IF NOT EXISTS (SELECT 1 FROM Orden_Local_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
                   AND ISNULL(Detalle_Recibido, 0) < ISNULL(Detalle_Cantidad, 0) - ISNULL(Detalle_Cancelado, 0))
        UPDATE Orden_Local_Encabezado SET Orden_Estado = 'RE' WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id AND Orden_Estado = 'AP'
    INSERT INTO Boleta_Local_Encabezado_Hist (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id, Orden_Id, Prov_Id, Agencia_Id, Usuario_Id, Boleta_Fecha, Boleta_Subtotal,
        Boleta_Descuento, Boleta_Impuesto, Boleta_Gasto, Boleta_Total, Boleta_Bonificacion_Monto, Boleta_Estado, Boleta_Fecha_Aplica, Boleta_Usuario_Aplica,
        Boleta_Fecha_Calculo, Boleta_Usuario_Calculo, Boleta_Subtotal_Dolar, Prov_Distribuye, Boleta_Gasto_Externo, Boleta_Gasto_Externo_Prorrateo)
    SELECT Emp_Id, Suc_Id, Bodega_Id, Boleta_Id, Orden_Id, Prov_Id, Agencia_Id, Usuario_Id, Boleta_Fecha, Boleta_Subtotal,
        Boleta_Descuento, Boleta_Impuesto, Boleta_Gasto, Boleta_Total, Boleta_Bonificacion_Monto, 'AP', GETDATE(), @Usuario_Id,
        Boleta_Fecha_Calculo, Boleta_Usuario_Calculo, Boleta_Subtotal_Dolar, Prov_Distribuye, Boleta_Gasto_Externo, Boleta_Gasto_Externo_Prorrateo
    FROM Boleta_Local_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    INSERT INTO Boleta_Local_Detalle_Hist (Detalle_Num_Factura, Emp_Id, Boleta_Id, Articulo_Id, Detalle_Art_Nombre, Detalle_Tipo_Linea, Detalle_Cantidad_Facturada,
        Detalle_Cantidad_Scaneo, Detalle_Cantidad_Entrada, Detalle_Costo_Bruto, Detalle_Descuento, Detalle_Costo_Neto, Detalle_Impuesto, Detalle_Total, Suc_Id,
        Bodega_Id, Detalle_Id, Detalle_Fecha, Detalle_Transito, Detalle_Bulto, Detalle_Cantidad_Pedida, Detalle_Bonificacion, Detalle_Porc_Descuento,
        Detalle_Porc_Impuesto, Detalle_SubTotal_Bruto, Detalle_SubTotal_Neto, Detalle_Gasto, Detalle_Gasto_Externo, Detalle_Bonificacion_Monto,
        Detalle_Costo_Promedio_Inv, Detalle_Ultimo_Costo_Inv, Detalle_Tipo_Cambio, Detalle_Factor_Unidades, Detalle_Pedido_Esp, Detalle_Bonifica_CalcIV,
        Detalle_Auditado, Detalle_Bonifica_AfectaCosto, Detalle_Costo_Bruto_Orden, Detalle_Descuento_Orden, Detalle_Impuesto_Orden, Detalle_Impuesto_Bonifica,
        Detalle_Pronto_Pago, Detalle_Porc_Pronto_Pago, Detalle_Costo_Neto_Dolar, Detalle_Ultimo_Costo_Inv_Dolar)
    SELECT Detalle_Num_Factura, Emp_Id, Boleta_Id, Articulo_Id, Detalle_Art_Nombre, Detalle_Tipo_Linea, Detalle_Cantidad_Facturada,
        Detalle_Cantidad_Scaneo, Detalle_Cantidad_Entrada, Detalle_Costo_Bruto, Detalle_Descuento, Detalle_Costo_Neto, Detalle_Impuesto, Detalle_Total, Suc_Id,
        Bodega_Id, Detalle_Id, Detalle_Fecha, Detalle_Transito, Detalle_Bulto, Detalle_Cantidad_Pedida, Detalle_Bonificacion, Detalle_Porc_Descuento,
        Detalle_Porc_Impuesto, Detalle_SubTotal_Bruto, Detalle_SubTotal_Neto, Detalle_Gasto, Detalle_Gasto_Externo, Detalle_Bonificacion_Monto,
        Detalle_Costo_Promedio_Inv, Detalle_Ultimo_Costo_Inv, Detalle_Tipo_Cambio, Detalle_Factor_Unidades, Detalle_Pedido_Esp, Detalle_Bonifica_CalcIV,
        Detalle_Auditado, Detalle_Bonifica_AfectaCosto, Detalle_Costo_Bruto_Orden, Detalle_Descuento_Orden, Detalle_Impuesto_Orden, Detalle_Impuesto_Bonifica,
        Detalle_Pronto_Pago, Detalle_Porc_Pronto_Pago, Detalle_Costo_Neto_Dolar, Detalle_Ultimo_Costo_Inv_Dolar
    FROM Boleta_Local_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    INSERT INTO Boleta_Local_Detalle_Desc_Hist SELECT * FROM boleta_local_detalle_Desc
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    INSERT INTO Boleta_Local_Detalle_Imp_Hist SELECT * FROM Boleta_Local_Detalle_Imp
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    INSERT INTO INV_Entrada_Diferencia_Hist SELECT * FROM Inv_Entrada_Diferencia
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id AND Tipo_Id = 'LOCAL'
    DELETE FROM boleta_local_detalle_Desc WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    DELETE FROM Boleta_Local_Detalle_Imp WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    DELETE FROM Inv_Entrada_Diferencia WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id AND Tipo_Id = 'LOCAL'
    DELETE FROM Boleta_Local_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    DELETE FROM Boleta_Local_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
END
GO
-- Inv_Ajuste_Costo_Aplicar: applies a cost adjustment (TAjusteCosto.Aplicar): each line's article takes its
-- new cost in the line's branch (the header's when the line names none), a child code that inherits takes
-- it divided by its unit factor; the adjustment goes to the history tables as AP by the user, where
-- applied adjustments are read.
CREATE PROCEDURE dbo.Inv_Ajuste_Costo_Aplicar @Emp_Id int, @Suc_Id int, @Ajuste_Id bigint, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    IF NOT EXISTS (SELECT 1 FROM Inv_Ajuste_Costo_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Ajuste_Id = @Ajuste_Id
                   AND ISNULL(Ajuste_Estado, '') <> 'AP')
        RETURN;
    UPDATE Articulo_x_Sucursal SET AxS_Costo_Actual = (SELECT MAX(D.Detalle_Costo_Nuevo) FROM Inv_Ajuste_Costo_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Ajuste_Id = @Ajuste_Id AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id
              AND ISNULL(D.Suc_Id_Detalle, @Suc_Id) = Articulo_x_Sucursal.Suc_Id)
    WHERE Emp_Id = @Emp_Id AND EXISTS (SELECT 1 FROM Inv_Ajuste_Costo_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Ajuste_Id = @Ajuste_Id AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id
              AND ISNULL(D.Suc_Id_Detalle, @Suc_Id) = Articulo_x_Sucursal.Suc_Id)
    UPDATE Articulo_x_Sucursal SET AxS_Costo_Actual = (SELECT MAX(D.Detalle_Costo_Nuevo / D.Detalle_Factor_Unitario) FROM Inv_Ajuste_Costo_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Ajuste_Id = @Ajuste_Id AND D.Detalle_Codigo_Hijo = Articulo_x_Sucursal.Articulo_Id
              AND ISNULL(D.Suc_Id_Detalle, @Suc_Id) = Articulo_x_Sucursal.Suc_Id AND D.Detalle_Hijo_Hereda_Precio = 1 AND D.Detalle_Factor_Unitario > 0)
    WHERE Emp_Id = @Emp_Id AND EXISTS (SELECT 1 FROM Inv_Ajuste_Costo_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Ajuste_Id = @Ajuste_Id AND D.Detalle_Codigo_Hijo = Articulo_x_Sucursal.Articulo_Id
              AND ISNULL(D.Suc_Id_Detalle, @Suc_Id) = Articulo_x_Sucursal.Suc_Id AND D.Detalle_Hijo_Hereda_Precio = 1 AND D.Detalle_Factor_Unitario > 0)
    INSERT INTO Inv_Ajuste_Costo_Encabezado_Hist (Emp_Id, Suc_Id, Ajuste_Id, Consecutivo, Ajuste_Tipo, Ajuste_Comentario, Ajuste_Estado, Ajuste_Usuario_Crea,
        Ajuste_Fecha_Crea, Ajuste_Usuario_Aplica, Ajuste_Fecha_Aplica, Ajuste_Costo_Actual, Ajuste_Costo_Nuevo, Ajuste_Costo_Diferencia)
    SELECT Emp_Id, Suc_Id, Ajuste_Id, Consecutivo, Ajuste_Tipo, Ajuste_Comentario, 'AP', Ajuste_Usuario_Crea,
        Ajuste_Fecha_Crea, @Usuario_Id, GETDATE(), Ajuste_Costo_Actual, Ajuste_Costo_Nuevo, Ajuste_Costo_Diferencia
    FROM Inv_Ajuste_Costo_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Ajuste_Id = @Ajuste_Id
    INSERT INTO INV_Ajuste_Costo_Detalle_Hist (Emp_id, Suc_id, Suc_Id_Detalle, Ajuste_Id, Detalle_Id, Articulo_Id, Articulo_Existencia, Detalle_Costo_Actual,
        Detalle_Costo_Nuevo, Detalle_Diferencia_Costo, Detalle_Codigo_Hijo, Detalle_Codigo_Padre, Detalle_Hijo_Hereda_Precio, Detalle_Considera_Existencia,
        Detalle_Factor_Unitario, Detalle_Modifica_Precio)
    SELECT Emp_Id, Suc_Id, Suc_Id_Detalle, Ajuste_Id, Detalle_Id, Articulo_Id, Articulo_Existencia, Detalle_Costo_Actual,
        Detalle_Costo_Nuevo, Detalle_Diferencia_Costo, Detalle_Codigo_Hijo, Detalle_Codigo_Padre, Detalle_Hijo_Hereda_Precio, Detalle_Considera_Existencia,
        Detalle_Factor_Unitario, Detalle_Modifica_Precio
    FROM Inv_Ajuste_Costo_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Ajuste_Id = @Ajuste_Id
    DELETE FROM Inv_Ajuste_Costo_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Ajuste_Id = @Ajuste_Id
    DELETE FROM Inv_Ajuste_Costo_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Ajuste_Id = @Ajuste_Id
END
GO
-- Inv_Orden_Exterior_Aplicar: applies a foreign purchase order (TOrdenExterior.Aplicar): its lines go into
-- transit for its warehouse (EXT, the order's number) and the order is marked AP by the user.
CREATE PROCEDURE dbo.Inv_Orden_Exterior_Aplicar @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Orden_Id int, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Estado varchar(10)
    SELECT @Estado = Orden_Estado FROM Orden_Exterior_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
    IF @Estado IS NULL OR @Estado IN ('AP', 'AN')
        RETURN;
    INSERT INTO Inv_Cola_Transito (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Cola_Cantidad, Documento_Tipo, Documento_Id, Cola_Tipo)
    SELECT @Emp_Id, @Suc_Id, @Bodega_Id, Articulo_Id, GETDATE(), SUM(ISNULL(Detalle_Cantidad, 0) + ISNULL(Detalle_Bonifica, 0)), 'EXT', @Orden_Id, 'E'
    FROM Orden_Exterior_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
    GROUP BY Articulo_Id
    UPDATE Orden_Exterior_Encabezado SET Orden_Estado = 'AP', Orden_Fecha_Aplica = GETDATE(), Orden_Usuario_Aplica = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
END
GO
-- Inv_Orden_Exterior_Reversa_Transitos: finishes a foreign order (TOrdenExterior.Finalizar_Orden): what it
-- still has in transit (its EXT and OAF rows) leaves the transit.
CREATE PROCEDURE dbo.Inv_Orden_Exterior_Reversa_Transitos @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Orden_Id int AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO Inv_Cola_Transito (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Cola_Cantidad, Documento_Tipo, Documento_Id, Cola_Tipo)
    SELECT @Emp_Id, @Suc_Id, @Bodega_Id, Articulo_Id, GETDATE(), -SUM(Cola_Cantidad), 'EXT', @Orden_Id, 'S'
    FROM Inv_Cola_Transito
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Documento_Id = @Orden_Id AND Documento_Tipo IN ('EXT', 'OAF')
    GROUP BY Articulo_Id
    HAVING SUM(Cola_Cantidad) > 0
END
GO
-- Inv_Orden_Exterior_Anular: annuls a foreign order (TOrdenExterior.Anular): its remaining transit leaves and
-- the order is marked AN by the user.
CREATE PROCEDURE dbo.Inv_Orden_Exterior_Anular @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Orden_Id int, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    IF NOT EXISTS (SELECT 1 FROM Orden_Exterior_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id AND ISNULL(Orden_Estado, '') <> 'AN')
        RETURN;
    EXEC dbo.Inv_Orden_Exterior_Reversa_Transitos @Emp_Id, @Suc_Id, @Bodega_Id, @Orden_Id
    UPDATE Orden_Exterior_Encabezado SET Orden_Estado = 'AN', Orden_Fecha_Anula = GETDATE(), Orden_Usuario_Anula = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
END
GO
-- Inv_Boleta_Exterior_Aplicar: applies a foreign goods receipt (TBoletaExterior.Aplicar). Each article's
-- quantity (plus bonus) enters the warehouse (firm or consignment stock); the branch cost becomes the
-- weighted average with the unit cost of the import costing (the receipt's net cost where the costing has
-- none), the last cost that one (in dollars at the rate given); movement rows EXT; the order's lines count
-- what was received and, unless kept, it leaves the order's transit. The receipt goes to history as AP.
CREATE PROCEDURE dbo.Inv_Boleta_Exterior_Aplicar @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Boleta_Id int, @Calculo_Id int, @Prov_Id int,
    @Consignacion bit, @Usuario_Id int, @Tipo_Cambio float, @Mantener_Transito bit = 0 AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Orden_Id int
    IF NOT EXISTS (SELECT 1 FROM Boleta_Exterior_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
                   AND ISNULL(Boleta_Estado, '') NOT IN ('AP', 'AN'))
        RETURN;
    SELECT @Orden_Id = C.Orden_Id FROM Boleta_Exterior_Encabezado B JOIN Calculo_Encabezado C ON C.Emp_Id = B.Emp_Id AND C.Suc_Id = B.Suc_Id AND C.Calculo_Id = B.Calculo_Id
    WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = @Suc_Id AND B.Bodega_Id = @Bodega_Id AND B.Boleta_Id = @Boleta_Id
    UPDATE Boleta_Exterior_Detalle SET Detalle_Costo_Neto = (SELECT MAX(C.Detalle_Costo_Unitario) FROM Calculo_Detalle C
            WHERE C.Emp_Id = @Emp_Id AND C.Suc_Id = @Suc_Id AND C.Calculo_Id = @Calculo_Id AND C.Articulo_Id = Boleta_Exterior_Detalle.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
      AND EXISTS (SELECT 1 FROM Calculo_Detalle C WHERE C.Emp_Id = @Emp_Id AND C.Suc_Id = @Suc_Id AND C.Calculo_Id = @Calculo_Id
                  AND C.Articulo_Id = Boleta_Exterior_Detalle.Articulo_Id AND C.Detalle_Costo_Unitario > 0)
    INSERT INTO Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Costo_Actual)
    SELECT DISTINCT @Emp_Id, @Suc_Id, D.Articulo_Id, 0 FROM Boleta_Exterior_Detalle D
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id
      AND NOT EXISTS (SELECT 1 FROM Articulo_x_Sucursal S WHERE S.Emp_Id = @Emp_Id AND S.Suc_Id = @Suc_Id AND S.Articulo_Id = D.Articulo_Id)
    INSERT INTO Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido, AxB_Activo)
    SELECT DISTINCT @Emp_Id, @Suc_Id, @Bodega_Id, D.Articulo_Id, 0, 0, 1 FROM Boleta_Exterior_Detalle D
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id
      AND NOT EXISTS (SELECT 1 FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = @Suc_Id AND B.Bodega_Id = @Bodega_Id AND B.Articulo_Id = D.Articulo_Id)
    UPDATE Articulo_x_Sucursal SET
        AxS_Costo_Actual = ISNULL((ISNULL((SELECT SUM(B.AxB_Existencia) FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = @Suc_Id
                AND B.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND B.AxB_Existencia > 0), 0) * ISNULL(AxS_Costo_Actual, 0)
            + ISNULL((SELECT SUM(ISNULL(D.Detalle_Cantidad, 0) * ISNULL(D.Detalle_Costo_Neto, 0)) FROM Boleta_Exterior_Detalle D
                WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id), 0))
            / NULLIF(ISNULL((SELECT SUM(B.AxB_Existencia) FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = @Suc_Id
                AND B.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND B.AxB_Existencia > 0), 0)
            + ISNULL((SELECT SUM(ISNULL(D.Detalle_Cantidad, 0) + ISNULL(D.Detalle_Bonificacion, 0)) FROM Boleta_Exterior_Detalle D
                WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id), 0), 0),
            AxS_Costo_Actual),
        AxS_Ultimo_Costo = (SELECT MAX(D.Detalle_Costo_Neto) FROM Boleta_Exterior_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id),
        AxS_Ultimo_Costo_Dolar = (SELECT MAX(D.Detalle_Costo_Neto) / NULLIF(@Tipo_Cambio, 0) FROM Boleta_Exterior_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Boleta_Exterior_Detalle D
                          WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id)
    UPDATE Articulo_X_Bodega SET
        AxB_Cant_Ult_Compra = (SELECT SUM(ISNULL(D.Detalle_Cantidad, 0) + ISNULL(D.Detalle_Bonificacion, 0)) FROM Boleta_Exterior_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Articulo_X_Bodega.Articulo_Id),
        AxB_Fec_Ult_Compra = GETDATE(), AxB_Fec_Actualizacion = GETDATE()
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Boleta_Exterior_Detalle D
                          WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id)
    UPDATE Articulo_X_Bodega SET AxB_Existencia = ISNULL(AxB_Existencia, 0) + ISNULL(AxB_Cant_Ult_Compra, 0),
        AxB_Existencia_Consignacion = ISNULL(AxB_Existencia_Consignacion, 0) + CASE WHEN @Consignacion = 1 THEN ISNULL(AxB_Cant_Ult_Compra, 0) ELSE 0 END,
        AxB_Existencia_Firme = ISNULL(AxB_Existencia_Firme, 0) + CASE WHEN @Consignacion = 1 THEN 0 ELSE ISNULL(AxB_Cant_Ult_Compra, 0) END
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Boleta_Exterior_Detalle D
                          WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id)
    INSERT INTO INV_Cola_Existencias_Histo (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Cola_Cantidad, Cola_Costo_Neto, Documento_Tipo, Documento_Id, Prov_Id)
    SELECT @Emp_Id, @Suc_Id, @Bodega_Id, Articulo_Id, GETDATE(), ISNULL(Detalle_Cantidad, 0) + ISNULL(Detalle_Bonificacion, 0), Detalle_Costo_Neto, 'EXT', @Boleta_Id, @Prov_Id
    FROM Boleta_Exterior_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    UPDATE Orden_Exterior_Detalle SET Detalle_Recibido = ISNULL(Detalle_Recibido, 0) + (SELECT ISNULL(SUM(D.Detalle_Cantidad), 0) FROM Boleta_Exterior_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Orden_Exterior_Detalle.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Orden_Id = @Orden_Id
      AND Detalle_Id = (SELECT MIN(O.Detalle_Id) FROM Orden_Exterior_Detalle O
                        WHERE O.Emp_Id = @Emp_Id AND O.Suc_Id = @Suc_Id AND O.Orden_Id = @Orden_Id AND O.Articulo_Id = Orden_Exterior_Detalle.Articulo_Id)
    IF @Mantener_Transito = 0
        INSERT INTO Inv_Cola_Transito (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Cola_Cantidad, Documento_Tipo, Documento_Id, Cola_Tipo)
        SELECT @Emp_Id, @Suc_Id, @Bodega_Id, T.Articulo_Id, GETDATE(),
               -(SELECT CASE WHEN SUM(ISNULL(D.Detalle_Cantidad, 0) + ISNULL(D.Detalle_Bonificacion, 0)) > SUM(T.Cola_Cantidad) THEN SUM(T.Cola_Cantidad)
                             ELSE SUM(ISNULL(D.Detalle_Cantidad, 0) + ISNULL(D.Detalle_Bonificacion, 0)) END
                 FROM Boleta_Exterior_Detalle D
                 WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = T.Articulo_Id),
               'EXT', @Orden_Id, 'S'
        FROM Inv_Cola_Transito T
        WHERE T.Emp_Id = @Emp_Id AND T.Suc_Id = @Suc_Id AND T.Bodega_Id = @Bodega_Id AND T.Documento_Id = @Orden_Id AND T.Documento_Tipo IN ('EXT', 'OAF')
          AND T.Articulo_Id IN (SELECT D.Articulo_Id FROM Boleta_Exterior_Detalle D
                                WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id)
        GROUP BY T.Articulo_Id
        HAVING SUM(T.Cola_Cantidad) > 0
    INSERT INTO Boleta_Exterior_Encabezado_Hist (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id, Calculo_Id, Usuario_Id, Boleta_Fecha, Boleta_Subtotal, Boleta_Descuento,
        Boleta_Impuesto, Boleta_Total, Boleta_Estado, Boleta_Fecha_Aplica, Boleta_Usuario_Aplica, Boleta_Fecha_Anula, Boleta_Usuario_Anula, Boleta_Subtotal_Dolar, Orden_Id, Prov_id)
    SELECT Emp_Id, Suc_Id, Bodega_Id, Boleta_Id, Calculo_Id, Usuario_Id, Boleta_Fecha, Boleta_Subtotal, Boleta_Descuento,
        Boleta_Impuesto, Boleta_Total, 'AP', GETDATE(), @Usuario_Id, Boleta_Fecha_Anula, Boleta_Usuario_Anula, Boleta_Subtotal_Dolar, Orden_Id, Prov_id
    FROM Boleta_Exterior_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    INSERT INTO Boleta_Exterior_Detalle_Hist (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id, Detalle_Id, Articulo_Id, Detalle_Fecha, Detalle_Transito, Detalle_Bulto,
        Detalle_Cantidad, Detalle_Cantidad_Calculo, Detalle_Bonificacion, Detalle_Costo_Bruto, Detalle_Porc_Descuento, Detalle_Descuento, Detalle_Costo_Neto,
        Detalle_Porc_Impuesto, Detalle_Impuesto, Detalle_SubTotal_Bruto, Detalle_SubTotal_Neto, Detalle_Total, Detalle_Costo_Promedio_Inv, Detalle_Costo_Neto_Dolar,
        Detalle_Ultimo_Costo_Inv_Dolar, Detalle_Tipo_Cambio, Detalle_Factor_Unidades, Detalle_Pedido_Esp, Detalle_Ultimo_Costo_Inv)
    SELECT Emp_Id, Suc_Id, Bodega_Id, Boleta_Id, Detalle_Id, Articulo_Id, Detalle_Fecha, Detalle_Transito, Detalle_Bulto,
        Detalle_Cantidad, Detalle_Cantidad_Calculo, Detalle_Bonificacion, Detalle_Costo_Bruto, Detalle_Porc_Descuento, Detalle_Descuento, Detalle_Costo_Neto,
        Detalle_Porc_Impuesto, Detalle_Impuesto, Detalle_SubTotal_Bruto, Detalle_SubTotal_Neto, Detalle_Total, Detalle_Costo_Promedio_Inv, Detalle_Costo_Neto_Dolar,
        Detalle_Ultimo_Costo_Inv_Dolar, Detalle_Tipo_Cambio, Detalle_Factor_Unidades, Detalle_Pedido_Esp, Detalle_Ultimo_Costo_Inv
    FROM Boleta_Exterior_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    DELETE FROM Boleta_Exterior_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    DELETE FROM Boleta_Exterior_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
END
GO
-- Inv_Pedido_Aplicar: applies a branch's order to its distribution centre (TPedido.Aplicar): the ordered
-- quantities are committed in the centre's warehouse and the order is marked AP.
CREATE PROCEDURE dbo.Inv_Pedido_Aplicar @Emp_Id int, @Suc_Id int, @Cedi_Id int, @Bodega_Cedi int, @Pedido_Id int AS
BEGIN
    SET NOCOUNT ON;
    IF NOT EXISTS (SELECT 1 FROM Pedido_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND ISNULL(Pedido_Estado, '') NOT IN ('AP', 'AN'))
        RETURN;
    INSERT INTO Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido, AxB_Activo)
    SELECT DISTINCT @Emp_Id, @Cedi_Id, @Bodega_Cedi, D.Articulo_Id, 0, 0, 1 FROM Pedido_Detalle D
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id
      AND NOT EXISTS (SELECT 1 FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = @Cedi_Id AND B.Bodega_Id = @Bodega_Cedi AND B.Articulo_Id = D.Articulo_Id)
    UPDATE Articulo_X_Bodega SET AxB_Comprometido = ISNULL(AxB_Comprometido, 0) + (SELECT SUM(ISNULL(D.Detalle_Cantidad, 0)) FROM Pedido_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id AND D.Articulo_Id = Articulo_X_Bodega.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Cedi_Id AND Bodega_Id = @Bodega_Cedi
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Pedido_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id)
    UPDATE Pedido_Encabezado SET Pedido_Estado = 'AP', Pedido_Fecha_Aplica = GETDATE()
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id
END
GO
-- Inv_Pedido_Anular: annuls a branch's order (TPedido.Anular): an applied order releases what it committed
-- in the centre's warehouse; the order is marked AN by the user.
CREATE PROCEDURE dbo.Inv_Pedido_Anular @Emp_Id int, @Suc_Id int, @Cedi_Id int, @Bodega_Cedi int, @Pedido_Id int, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Estado varchar(10)
    SELECT @Estado = Pedido_Estado FROM Pedido_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id
    IF @Estado IS NULL OR @Estado = 'AN'
        RETURN;
    IF @Estado = 'AP'
        UPDATE Articulo_X_Bodega SET AxB_Comprometido = ISNULL(AxB_Comprometido, 0) - (SELECT SUM(ISNULL(D.Detalle_Cantidad, 0)) FROM Pedido_Detalle D
                WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id AND D.Articulo_Id = Articulo_X_Bodega.Articulo_Id)
        WHERE Emp_Id = @Emp_Id AND Suc_Id = @Cedi_Id AND Bodega_Id = @Bodega_Cedi
          AND Articulo_Id IN (SELECT D.Articulo_Id FROM Pedido_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id)
    UPDATE Pedido_Encabezado SET Pedido_Estado = 'AN', Pedido_Fecha_Anula = GETDATE(), Pedido_Usuario_Anula = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id
END
GO
-- INV_Dev_Proveedor_Aplicar: applies a return to a supplier (TDevolucionProveedor.Aplicar): the returned
-- quantities leave the warehouse's stock (movement rows DEV) and the return is marked AP by the user.
CREATE PROCEDURE dbo.INV_Dev_Proveedor_Aplicar @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Devolucion_Id bigint, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Prov_Id int
    IF NOT EXISTS (SELECT 1 FROM Inv_Dev_Proveedor_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id
                   AND Devolucion_Id = @Devolucion_Id AND ISNULL(Devolucion_Estado, '') NOT IN ('AP', 'AN'))
        RETURN;
    SELECT @Prov_Id = Proveedor_Id FROM Inv_Dev_Proveedor_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Devolucion_Id = @Devolucion_Id
    UPDATE Articulo_X_Bodega SET AxB_Existencia = ISNULL(AxB_Existencia, 0) - (SELECT SUM(ISNULL(D.Detalle_Cantidad, 0)) FROM Inv_Dev_Proveedor_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Devolucion_Id = @Devolucion_Id AND D.Articulo_Id = Articulo_X_Bodega.Articulo_Id),
        AxB_Fec_Actualizacion = GETDATE()
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Inv_Dev_Proveedor_Detalle D
                          WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Devolucion_Id = @Devolucion_Id)
    INSERT INTO INV_Cola_Existencias_Histo (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Cola_Cantidad, Cola_Costo_Neto, Documento_Tipo, Documento_Id, Prov_Id)
    SELECT @Emp_Id, @Suc_Id, @Bodega_Id, Articulo_Id, GETDATE(), -ISNULL(Detalle_Cantidad, 0), Detalle_Costo_Neto, 'DEV', @Devolucion_Id, @Prov_Id
    FROM Inv_Dev_Proveedor_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Devolucion_Id = @Devolucion_Id
    UPDATE Inv_Dev_Proveedor_Encabezado SET Devolucion_Estado = 'AP', Devolucion_Usuario_Aplica = @Usuario_Id, Devolucion_Fecha_Aplica = GETDATE()
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Devolucion_Id = @Devolucion_Id
END
GO
-- Inv_Nota_Credito_Aplicar: applies a supplier's credit note on costs (TNotaCreditoEncabezado): each line's
-- article takes its new cost in the note's branch (every branch when the note names none); the note is
-- marked AP by the user.
CREATE PROCEDURE dbo.Inv_Nota_Credito_Aplicar @Emp_Id int, @Nota_Id int, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Suc_Id int
    IF NOT EXISTS (SELECT 1 FROM Inv_Nota_Credito_Encabezado WHERE Emp_Id = @Emp_Id AND Nota_Id = @Nota_Id AND ISNULL(Nota_Estado, '') NOT IN ('AP', 'AN'))
        RETURN;
    SELECT @Suc_Id = ISNULL(Suc_Id, 0) FROM Inv_Nota_Credito_Encabezado WHERE Emp_Id = @Emp_Id AND Nota_Id = @Nota_Id
    UPDATE Articulo_x_Sucursal SET AxS_Costo_Actual = (SELECT MAX(D.Detalle_Costo_Nuevo) FROM Inv_Nota_Credito_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Nota_Id = @Nota_Id AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND (@Suc_Id = 0 OR Suc_Id = @Suc_Id)
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Inv_Nota_Credito_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Nota_Id = @Nota_Id)
    UPDATE Inv_Nota_Credito_Encabezado SET Nota_Estado = 'AP', Nota_Usuario_Aplica = @Usuario_Id, Nota_Fecha_Aplica = GETDATE()
    WHERE Emp_Id = @Emp_Id AND Nota_Id = @Nota_Id
END
GO
-- Inv_Boleta_Cedi_Aplicar: applies the receipt of goods sent by the distribution centre (TBoletaCedi): the
-- received quantities enter the branch's warehouse at the receipt's cost (weighted into the branch cost;
-- movement rows CED), the dispatch is dated received and the receipt goes to history as AP.
CREATE PROCEDURE dbo.Inv_Boleta_Cedi_Aplicar @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Cedi_Id int, @Boleta_Id int, @Pedido_Id int, @SubPedido_Id int,
    @Tipo_Cambio float AS
BEGIN
    SET NOCOUNT ON;
    IF NOT EXISTS (SELECT 1 FROM Boleta_CEDI_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
                   AND ISNULL(Boleta_Estado, '') NOT IN ('AP', 'AN'))
        RETURN;
    UPDATE Boleta_CEDI_Detalle SET Detalle_Cantidad_Recibida = Detalle_Cantidad
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id AND Detalle_Cantidad_Recibida IS NULL
    INSERT INTO Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Costo_Actual)
    SELECT DISTINCT @Emp_Id, @Suc_Id, D.Articulo_Id, 0 FROM Boleta_CEDI_Detalle D
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id
      AND NOT EXISTS (SELECT 1 FROM Articulo_x_Sucursal S WHERE S.Emp_Id = @Emp_Id AND S.Suc_Id = @Suc_Id AND S.Articulo_Id = D.Articulo_Id)
    INSERT INTO Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido, AxB_Activo)
    SELECT DISTINCT @Emp_Id, @Suc_Id, @Bodega_Id, D.Articulo_Id, 0, 0, 1 FROM Boleta_CEDI_Detalle D
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id
      AND NOT EXISTS (SELECT 1 FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = @Suc_Id AND B.Bodega_Id = @Bodega_Id AND B.Articulo_Id = D.Articulo_Id)
    UPDATE Articulo_x_Sucursal SET AxS_Costo_Actual = ISNULL((ISNULL((SELECT SUM(B.AxB_Existencia) FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id
                AND B.Suc_Id = @Suc_Id AND B.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND B.AxB_Existencia > 0), 0) * ISNULL(AxS_Costo_Actual, 0)
            + ISNULL((SELECT SUM(D.Detalle_Cantidad_Recibida * ISNULL(D.Detalle_Costo_Neto, 0)) FROM Boleta_CEDI_Detalle D
                WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id), 0))
            / NULLIF(ISNULL((SELECT SUM(B.AxB_Existencia) FROM Articulo_X_Bodega B WHERE B.Emp_Id = @Emp_Id AND B.Suc_Id = @Suc_Id
                AND B.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND B.AxB_Existencia > 0), 0)
            + ISNULL((SELECT SUM(D.Detalle_Cantidad_Recibida) FROM Boleta_CEDI_Detalle D
                WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Articulo_x_Sucursal.Articulo_Id), 0), 0),
            AxS_Costo_Actual),
        AxS_Costo_Actual_Dolar = AxS_Costo_Actual / NULLIF(@Tipo_Cambio, 0)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Boleta_CEDI_Detalle D
                          WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id)
    UPDATE Articulo_X_Bodega SET AxB_Existencia = ISNULL(AxB_Existencia, 0) + (SELECT SUM(D.Detalle_Cantidad_Recibida) FROM Boleta_CEDI_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id AND D.Articulo_Id = Articulo_X_Bodega.Articulo_Id),
        AxB_Fec_Actualizacion = GETDATE()
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Boleta_CEDI_Detalle D
                          WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id)
    INSERT INTO INV_Cola_Existencias_Histo (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Cola_Cantidad, Cola_Costo_Neto, Documento_Tipo, Documento_Id, Prov_Id)
    SELECT @Emp_Id, @Suc_Id, @Bodega_Id, Articulo_Id, GETDATE(), Detalle_Cantidad_Recibida, Detalle_Costo_Neto, 'CED', @Boleta_Id, @Cedi_Id
    FROM Boleta_CEDI_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    UPDATE Inv_Despacho_Encabezado SET Desp_Fecha_Recibido = GETDATE()
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @Cedi_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND SubPedido_Id = @SubPedido_Id
    INSERT INTO Boleta_CEDI_Encabezado_Hist (Boleta_Id, Emp_Id, Suc_Id, Bodega_Id, Cedi_Id, Pedido_Id, SubPedido_Id, Guia_Id, Boleta_Usuario_Crea, Boleta_Fecha_Crea,
        Boleta_Usuario_Aplica, Boleta_Fecha_Aplica, Boleta_Costo_Bruto, Boleta_Descuento, Boleta_Impuesto, Boleta_Costo_Neto, Boleta_Estado, Prov_distribuye,
        Boleta_Cedi_Observacion, Consecutivo, Boleta_Fecha_Recibe_Prov, Boleta_Costo_Neto_Dolar)
    SELECT Boleta_Id, Emp_Id, Suc_Id, Bodega_Id, Cedi_Id, Pedido_Id, SubPedido_Id, Guia_Id, Boleta_Usuario_Crea, Boleta_Fecha_Crea,
        Boleta_Usuario_Aplica, GETDATE(), Boleta_Costo_Bruto, Boleta_Descuento, Boleta_Impuesto, Boleta_Costo_Neto, 'AP', Prov_distribuye,
        Boleta_Cedi_Observacion, Consecutivo, Boleta_Fecha_Recibe_Prov, Boleta_Costo_Neto_Dolar
    FROM Boleta_CEDI_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    INSERT INTO Boleta_CEDI_Detalle_Hist (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id, Detalle_Id, Articulo_Id, Detalle_Fecha, Detalle_Bulto, Detalle_Costo_Bruto,
        Detalle_Descuento, Detalle_Impuesto, Detalle_Costo_Neto, Detalle_Cantidad_Recibida, Detalle_Cantidad, Detalle_Costo_Neto_Dolar, Detalle_Tipo_Cambio)
    SELECT Emp_Id, Suc_Id, Bodega_Id, Boleta_Id, Detalle_Id, Articulo_Id, Detalle_Fecha, Detalle_Bulto, Detalle_Costo_Bruto,
        Detalle_Descuento, Detalle_Impuesto, Detalle_Costo_Neto, Detalle_Cantidad_Recibida, Detalle_Cantidad, Detalle_Costo_Neto_Dolar, Detalle_Tipo_Cambio
    FROM Boleta_CEDI_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    DELETE FROM Boleta_CEDI_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    DELETE FROM Boleta_CEDI_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
END
GO
-- INV_Boleta_Local_Calcular: calculates a local goods receipt (TBoletaLocal.Calcular): each line's amounts
-- from its entered quantity and costs, the header's totals, the differences against the order (what was
-- ordered and at what cost, kept in Inv_Entrada_Diferencia as LOCAL), and the user and date of the
-- calculation; returns the articles entered on more than one line (the caller's "Duplicadas").
CREATE PROCEDURE dbo.INV_Boleta_Local_Calcular @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Boleta_Id int, @Orden_Id int, @Prov_Id int,
    @Agencia_Id int, @Tipo_Diferencia int, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Boleta_Local_Detalle SET
        Detalle_SubTotal_Bruto = ISNULL(Detalle_Cantidad_Entrada, 0) * ISNULL(Detalle_Costo_Bruto, 0),
        Detalle_Descuento = ISNULL(Detalle_Cantidad_Entrada, 0) * ISNULL(Detalle_Costo_Bruto, 0) * ISNULL(Detalle_Porc_Descuento, 0) / 100,
        Detalle_Costo_Neto = ISNULL(Detalle_Costo_Bruto, 0) * (1 - ISNULL(Detalle_Porc_Descuento, 0) / 100),
        Detalle_SubTotal_Neto = ISNULL(Detalle_Cantidad_Entrada, 0) * ISNULL(Detalle_Costo_Bruto, 0) * (1 - ISNULL(Detalle_Porc_Descuento, 0) / 100),
        Detalle_Impuesto = ISNULL(Detalle_Cantidad_Entrada, 0) * ISNULL(Detalle_Costo_Bruto, 0) * (1 - ISNULL(Detalle_Porc_Descuento, 0) / 100) * ISNULL(Detalle_Porc_Impuesto, 0) / 100,
        Detalle_Total = ISNULL(Detalle_Cantidad_Entrada, 0) * ISNULL(Detalle_Costo_Bruto, 0) * (1 - ISNULL(Detalle_Porc_Descuento, 0) / 100) * (1 + ISNULL(Detalle_Porc_Impuesto, 0) / 100)
            + ISNULL(Detalle_Gasto, 0)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    UPDATE Boleta_Local_Encabezado SET
        Boleta_Subtotal = ISNULL((SELECT SUM(D.Detalle_SubTotal_Bruto) FROM Boleta_Local_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0),
        Boleta_Descuento = ISNULL((SELECT SUM(D.Detalle_Descuento) FROM Boleta_Local_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0),
        Boleta_Impuesto = ISNULL((SELECT SUM(D.Detalle_Impuesto) FROM Boleta_Local_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0),
        Boleta_Gasto = ISNULL((SELECT SUM(D.Detalle_Gasto) FROM Boleta_Local_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0),
        Boleta_Bonificacion_Monto = ISNULL((SELECT SUM(D.Detalle_Bonificacion_Monto) FROM Boleta_Local_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0),
        Boleta_Total = ISNULL((SELECT SUM(D.Detalle_Total) FROM Boleta_Local_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0),
        Boleta_Fecha_Calculo = GETDATE(), Boleta_Usuario_Calculo = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    DELETE FROM Inv_Entrada_Diferencia WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id AND Tipo_Id = 'LOCAL'
    INSERT INTO Inv_Entrada_Diferencia (Emp_Id, Suc_Id, Bodega_Id, Orden_Id, Boleta_Id, Articulo_Id, Boleta_Art_Nombre, Prov_Id, Agencia_Id, Orden_Cantidad,
        Orden_Costo_Neto, Factura_Cantidad, Boleta_Cantidad, Boleta_Costo_Neto, Boleta_Scaneo, Detalle_Faltante, Detalle_Devolucion, Detalle_Dif_Costo, Tipo_Id,
        Boleta_Bonificacion, Boleta_Costo_Bruto, Boleta_Descuento)
    SELECT @Emp_Id, @Suc_Id, @Bodega_Id, @Orden_Id, @Boleta_Id, D.Articulo_Id, D.Detalle_Art_Nombre, @Prov_Id, @Agencia_Id, ISNULL(O.Detalle_Cantidad, 0),
        ISNULL(O.Detalle_Costo_Neto, 0), D.Detalle_Cantidad_Facturada, D.Detalle_Cantidad_Entrada, D.Detalle_Costo_Neto, D.Detalle_Cantidad_Scaneo,
        CASE WHEN ISNULL(O.Detalle_Cantidad, 0) > ISNULL(D.Detalle_Cantidad_Entrada, 0) THEN ISNULL(O.Detalle_Cantidad, 0) - ISNULL(D.Detalle_Cantidad_Entrada, 0) ELSE 0 END,
        CASE WHEN ISNULL(D.Detalle_Cantidad_Entrada, 0) > ISNULL(O.Detalle_Cantidad, 0) THEN ISNULL(D.Detalle_Cantidad_Entrada, 0) - ISNULL(O.Detalle_Cantidad, 0) ELSE 0 END,
        ISNULL(D.Detalle_Costo_Neto, 0) - ISNULL(O.Detalle_Costo_Neto, 0), 'LOCAL', D.Detalle_Bonificacion, D.Detalle_Costo_Bruto, D.Detalle_Descuento
    FROM Boleta_Local_Detalle D
    LEFT JOIN Orden_Local_Detalle O ON O.Emp_Id = D.Emp_Id AND O.Suc_Id = D.Suc_Id AND O.Orden_Id = @Orden_Id AND O.Articulo_Id = D.Articulo_Id
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id
      AND (ISNULL(O.Detalle_Cantidad, 0) <> ISNULL(D.Detalle_Cantidad_Entrada, 0) OR ISNULL(O.Detalle_Costo_Neto, 0) <> ISNULL(D.Detalle_Costo_Neto, 0));
    SELECT Articulo_Id, COUNT(*) AS Lineas, SUM(Detalle_Cantidad_Entrada) AS Cantidad
    FROM Boleta_Local_Detalle
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    GROUP BY Articulo_Id
    HAVING COUNT(*) > 1
END
GO
-- INV_Boleta_Exterior_Calcular: calculates a foreign goods receipt (TBoletaExterior.Calcular): each line's
-- amounts from its quantity and costs, the header's totals, and the differences against the quantities of
-- the import costing (Inv_Entrada_Diferencia, EXTERIOR).
CREATE PROCEDURE dbo.INV_Boleta_Exterior_Calcular @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Boleta_Id int, @Calculo_Id int, @Tipo_Diferencia int AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Boleta_Exterior_Detalle SET
        Detalle_SubTotal_Bruto = ISNULL(Detalle_Cantidad, 0) * ISNULL(Detalle_Costo_Bruto, 0),
        Detalle_Descuento = ISNULL(Detalle_Cantidad, 0) * ISNULL(Detalle_Costo_Bruto, 0) * ISNULL(Detalle_Porc_Descuento, 0) / 100,
        Detalle_Costo_Neto = ISNULL(Detalle_Costo_Bruto, 0) * (1 - ISNULL(Detalle_Porc_Descuento, 0) / 100),
        Detalle_SubTotal_Neto = ISNULL(Detalle_Cantidad, 0) * ISNULL(Detalle_Costo_Bruto, 0) * (1 - ISNULL(Detalle_Porc_Descuento, 0) / 100),
        Detalle_Impuesto = ISNULL(Detalle_Cantidad, 0) * ISNULL(Detalle_Costo_Bruto, 0) * (1 - ISNULL(Detalle_Porc_Descuento, 0) / 100) * ISNULL(Detalle_Porc_Impuesto, 0) / 100,
        Detalle_Total = ISNULL(Detalle_Cantidad, 0) * ISNULL(Detalle_Costo_Bruto, 0) * (1 - ISNULL(Detalle_Porc_Descuento, 0) / 100) * (1 + ISNULL(Detalle_Porc_Impuesto, 0) / 100),
        Detalle_Cantidad_Calculo = (SELECT SUM(C.Detalle_Cantidad) FROM Calculo_Detalle C WHERE C.Emp_Id = @Emp_Id AND C.Suc_Id = @Suc_Id
            AND C.Calculo_Id = @Calculo_Id AND C.Articulo_Id = Boleta_Exterior_Detalle.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    UPDATE Boleta_Exterior_Encabezado SET
        Boleta_Subtotal = ISNULL((SELECT SUM(D.Detalle_SubTotal_Bruto) FROM Boleta_Exterior_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0),
        Boleta_Descuento = ISNULL((SELECT SUM(D.Detalle_Descuento) FROM Boleta_Exterior_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0),
        Boleta_Impuesto = ISNULL((SELECT SUM(D.Detalle_Impuesto) FROM Boleta_Exterior_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0),
        Boleta_Total = ISNULL((SELECT SUM(D.Detalle_Total) FROM Boleta_Exterior_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    DELETE FROM Inv_Entrada_Diferencia WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id AND Tipo_Id = 'EXTERIOR'
    INSERT INTO Inv_Entrada_Diferencia (Emp_Id, Suc_Id, Bodega_Id, Orden_Id, Boleta_Id, Articulo_Id, Orden_Cantidad, Boleta_Cantidad, Boleta_Costo_Neto,
        Detalle_Faltante, Detalle_Devolucion, Tipo_Id)
    SELECT @Emp_Id, @Suc_Id, @Bodega_Id, @Calculo_Id, @Boleta_Id, Articulo_Id, ISNULL(Detalle_Cantidad_Calculo, 0), Detalle_Cantidad, Detalle_Costo_Neto,
        CASE WHEN ISNULL(Detalle_Cantidad_Calculo, 0) > ISNULL(Detalle_Cantidad, 0) THEN ISNULL(Detalle_Cantidad_Calculo, 0) - ISNULL(Detalle_Cantidad, 0) ELSE 0 END,
        CASE WHEN ISNULL(Detalle_Cantidad, 0) > ISNULL(Detalle_Cantidad_Calculo, 0) THEN ISNULL(Detalle_Cantidad, 0) - ISNULL(Detalle_Cantidad_Calculo, 0) ELSE 0 END, 'EXTERIOR'
    FROM Boleta_Exterior_Detalle
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id AND ISNULL(Detalle_Cantidad_Calculo, 0) <> ISNULL(Detalle_Cantidad, 0)
END
GO
-- INV_Calculo_Impt_Autorizar: authorises an import costing (TOrdenCalculo): the costing is marked AU with the
-- authorising user and date.
CREATE PROCEDURE dbo.INV_Calculo_Impt_Autorizar @Emp_Id int, @Suc_Id int, @Calculo_Id int, @Orden_Id int, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Calculo_Encabezado SET Calculo_Estado = 'AU', Calculo_Usuario_Autoriza = @Usuario_Id, Calculo_Fecha_Autoriza = GETDATE()
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Calculo_Id = @Calculo_Id AND ISNULL(Calculo_Estado, '') NOT IN ('AP', 'AN')
END
GO
-- Inv_Calculo_Precios_Aplicar: applies the prices calculated for an import costing (TCalculoPreciosExt): each
-- article takes the final prices 1 to 6 of its line in the branch (a price left at 0 keeps the current one).
CREATE PROCEDURE dbo.Inv_Calculo_Precios_Aplicar @Emp_Id int, @Suc_Id int, @Calculo_Id int, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Articulo_x_Sucursal SET
        AxS_Precio1 = ISNULL((SELECT MAX(P.Detalle_Precio_Final1) FROM Calculo_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Calculo_Id = @Calculo_Id AND P.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND P.Detalle_Precio_Final1 > 0), AxS_Precio1),
        AxS_Precio2 = ISNULL((SELECT MAX(P.Detalle_Precio_Final2) FROM Calculo_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Calculo_Id = @Calculo_Id AND P.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND P.Detalle_Precio_Final2 > 0), AxS_Precio2),
        AxS_Precio3 = ISNULL((SELECT MAX(P.Detalle_Precio_Final3) FROM Calculo_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Calculo_Id = @Calculo_Id AND P.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND P.Detalle_Precio_Final3 > 0), AxS_Precio3),
        AxS_Precio4 = ISNULL((SELECT MAX(P.Detalle_Precio_Final4) FROM Calculo_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Calculo_Id = @Calculo_Id AND P.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND P.Detalle_Precio_Final4 > 0), AxS_Precio4),
        AxS_Precio5 = ISNULL((SELECT MAX(P.Detalle_Precio_Final5) FROM Calculo_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Calculo_Id = @Calculo_Id AND P.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND P.Detalle_Precio_Final5 > 0), AxS_Precio5),
        AxS_Precio6 = ISNULL((SELECT MAX(P.Detalle_Precio_Final6) FROM Calculo_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Calculo_Id = @Calculo_Id AND P.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND P.Detalle_Precio_Final6 > 0), AxS_Precio6)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
      AND Articulo_Id IN (SELECT P.Articulo_Id FROM Calculo_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Calculo_Id = @Calculo_Id)
END
GO
-- Inv_Calculo_Precios_Local_Aplicar: applies the prices calculated for a local receipt (TCalculoPreciosLocal):
-- each article takes the final prices 1 to 6 of its line in the branch (0 keeps the current one); the
-- lines are marked AP.
CREATE PROCEDURE dbo.Inv_Calculo_Precios_Local_Aplicar @Emp_Id int, @Suc_Id int, @Boleta_Id int, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Articulo_x_Sucursal SET
        AxS_Precio1 = ISNULL((SELECT MAX(P.Detalle_Precio_Final1) FROM Boleta_Local_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Boleta_Id = @Boleta_Id AND P.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND P.Detalle_Precio_Final1 > 0), AxS_Precio1),
        AxS_Precio2 = ISNULL((SELECT MAX(P.Detalle_Precio_Final2) FROM Boleta_Local_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Boleta_Id = @Boleta_Id AND P.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND P.Detalle_Precio_Final2 > 0), AxS_Precio2),
        AxS_Precio3 = ISNULL((SELECT MAX(P.Detalle_Precio_Final3) FROM Boleta_Local_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Boleta_Id = @Boleta_Id AND P.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND P.Detalle_Precio_Final3 > 0), AxS_Precio3),
        AxS_Precio4 = ISNULL((SELECT MAX(P.Detalle_Precio_Final4) FROM Boleta_Local_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Boleta_Id = @Boleta_Id AND P.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND P.Detalle_Precio_Final4 > 0), AxS_Precio4),
        AxS_Precio5 = ISNULL((SELECT MAX(P.Detalle_Precio_Final5) FROM Boleta_Local_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Boleta_Id = @Boleta_Id AND P.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND P.Detalle_Precio_Final5 > 0), AxS_Precio5),
        AxS_Precio6 = ISNULL((SELECT MAX(P.Detalle_Precio_Final6) FROM Boleta_Local_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Boleta_Id = @Boleta_Id AND P.Articulo_Id = Articulo_x_Sucursal.Articulo_Id AND P.Detalle_Precio_Final6 > 0), AxS_Precio6)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
      AND Articulo_Id IN (SELECT P.Articulo_Id FROM Boleta_Local_Detalle_Precios P WHERE P.Emp_Id = @Emp_Id AND P.Suc_Id = @Suc_Id AND P.Boleta_Id = @Boleta_Id)
    UPDATE Boleta_Local_Detalle_Precios SET Detalle_Estado = 'AP' WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Boleta_Id = @Boleta_Id
END
GO
-- INV_Movimiento_Verificar_Disp: the lines of an inventory movement whose quantity exceeds the stock of its
-- warehouse (the caller's "Articulos", shaped as its ExistenciasNegativas).
CREATE PROCEDURE dbo.INV_Movimiento_Verificar_Disp @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Mov_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT D.Emp_Id, D.Suc_Id, D.Bodega_Id, D.Mov_Id, D.Articulo_Id, A.Articulo_Nombre, ISNULL(B.AxB_Existencia, 0) AS Existencia_Actual,
           SUM(D.Detalle_Cantidad) AS Cantidad_Ajuste
    FROM Mov_Inventario_Detalle D
    INNER JOIN Articulo A ON A.Emp_Id = D.Emp_Id AND A.Articulo_Id = D.Articulo_Id
    LEFT JOIN Articulo_X_Bodega B ON B.Emp_Id = D.Emp_Id AND B.Suc_Id = D.Suc_Id AND B.Bodega_Id = D.Bodega_Id AND B.Articulo_Id = D.Articulo_Id
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Mov_Id = @Mov_Id
    GROUP BY D.Emp_Id, D.Suc_Id, D.Bodega_Id, D.Mov_Id, D.Articulo_Id, A.Articulo_Nombre, B.AxB_Existencia
    HAVING SUM(D.Detalle_Cantidad) > ISNULL(B.AxB_Existencia, 0)
END
GO
-- DemeExistenciaxArticulo: an article's stock in each warehouse of the branches of the same type as the given one.
CREATE PROCEDURE dbo.DemeExistenciaxArticulo @Emp_Id int, @Suc_Id int, @Articulo_Id varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    SELECT S.Suc_Id, S.Suc_Nombre, B.Bodega_Id, W.Bodega_Nombre, B.Articulo_Id, B.AxB_Existencia AS Existencia, B.AxB_Comprometido AS Comprometido,
           ISNULL(B.AxB_Existencia, 0) - ISNULL(B.AxB_Comprometido, 0) AS Disponible
    FROM Articulo_X_Bodega B
    INNER JOIN Sucursal S ON S.Emp_Id = B.Emp_Id AND S.Suc_Id = B.Suc_Id
    LEFT JOIN Bodega W ON W.Emp_Id = B.Emp_Id AND W.Suc_Id = B.Suc_Id AND W.Bodega_Id = B.Bodega_Id
    WHERE B.Emp_Id = @Emp_Id AND B.Articulo_Id = @Articulo_Id
      AND S.TipoSucursal_Id = (SELECT T.TipoSucursal_Id FROM Sucursal T WHERE T.Emp_Id = @Emp_Id AND T.Suc_Id = @Suc_Id)
    ORDER BY S.Suc_Id, B.Bodega_Id
END
GO
-- Inv_Consulta_Movimiento_Inventario: the kardex of articles in a range of branches between two dates: each
-- stock movement row (document type and number, quantity, net cost) with the balance it leaves.
CREATE PROCEDURE dbo.Inv_Consulta_Movimiento_Inventario @Emp_Id int, @Suc_Desde int, @Suc_Hasta int, @Fecha_Desde datetime, @Fecha_Hasta datetime,
    @Articulo_Desde varchar(50), @Articulo_Hasta varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    SELECT H.Suc_Id, S.Suc_Nombre, H.Bodega_Id, H.Articulo_Id, A.Articulo_Nombre, H.Cola_Fecha AS Fecha, H.Documento_Tipo, H.Documento_Id,
           H.Cola_Cantidad AS Cantidad, H.Cola_Costo_Neto AS Costo_Neto,
           SUM(H.Cola_Cantidad) OVER (PARTITION BY H.Suc_Id, H.Bodega_Id, H.Articulo_Id ORDER BY H.Cola_Fecha ROWS UNBOUNDED PRECEDING) AS Saldo
    FROM INV_Cola_Existencias_Histo H
    INNER JOIN Articulo A ON A.Emp_Id = H.Emp_Id AND A.Articulo_Id = H.Articulo_Id
    LEFT JOIN Sucursal S ON S.Emp_Id = H.Emp_Id AND S.Suc_Id = H.Suc_Id
    WHERE H.Emp_Id = @Emp_Id AND H.Suc_Id BETWEEN @Suc_Desde AND @Suc_Hasta AND H.Articulo_Id BETWEEN @Articulo_Desde AND @Articulo_Hasta
      AND H.Cola_Fecha >= @Fecha_Desde AND H.Cola_Fecha < DATEADD(day, 1, @Fecha_Hasta)
    ORDER BY H.Suc_Id, H.Bodega_Id, H.Articulo_Id, H.Cola_Fecha
END
GO
-- P_Consulta_Inv_Cola_Existencias_Lote: the traceability of a lot of an article: its lot stock movements.
CREATE PROCEDURE dbo.P_Consulta_Inv_Cola_Existencias_Lote @Emp_Id int, @Articulo_Id varchar(50), @Lote_Numero varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    SELECT L.Suc_Id, S.Suc_Nombre, L.Bodega_Id, L.Articulo_Id, A.Articulo_Nombre, L.Lote_Numero, L.Articulo_Fecha_Vence, L.Cola_Fecha AS Fecha,
           L.Documento_Tipo, L.Documento_Id, L.Cola_Cantidad AS Cantidad, L.Prov_Id, L.Cliente_Id
    FROM INV_Cola_Existencias_lote L
    INNER JOIN Articulo A ON A.Emp_Id = L.Emp_Id AND A.Articulo_Id = L.Articulo_Id
    LEFT JOIN Sucursal S ON S.Emp_Id = L.Emp_Id AND S.Suc_Id = L.Suc_Id
    WHERE L.Emp_Id = @Emp_Id AND L.Articulo_Id = @Articulo_Id AND (@Lote_Numero = '' OR L.Lote_Numero = @Lote_Numero)
    ORDER BY L.Cola_Fecha
END
GO
-- Lista_PedidosPendientes: a distribution centre's applied orders not yet prepared, created between two dates
-- (for a customer, or all with 0).
CREATE PROCEDURE dbo.Lista_PedidosPendientes @Emp_Id int, @Cedi_Id int, @Fecha_Desde datetime, @Fecha_Hasta datetime, @Cliente_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT P.Emp_Id, P.Suc_Id, S.Suc_Nombre, P.Pedido_Id, P.CEDI_Id, P.Bodega_Cedi, P.Cliente_Id, P.Pedido_Fecha_Crea, P.Pedido_Fecha_Aplica,
           P.Pedido_Lineas, P.Pedido_Cantidad, P.Pedido_Costo_Neto, P.Pedido_Observacion
    FROM Pedido_Encabezado P
    LEFT JOIN Sucursal S ON S.Emp_Id = P.Emp_Id AND S.Suc_Id = P.Suc_Id
    WHERE P.Emp_Id = @Emp_Id AND P.CEDI_Id = @Cedi_Id AND P.Pedido_Estado = 'AP'
      AND P.Pedido_Fecha_Crea >= @Fecha_Desde AND P.Pedido_Fecha_Crea < @Fecha_Hasta
      AND (@Cliente_Id = 0 OR P.Cliente_Id = @Cliente_Id)
    ORDER BY P.Pedido_Fecha_Crea, P.Pedido_Id
END
GO
-- Rep_Boleta_Local: a local goods receipt for printing, current or applied: header, supplier and lines.
CREATE PROCEDURE dbo.Rep_Boleta_Local @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Boleta_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT E.Emp_Id, E.Suc_Id, S.Suc_Nombre, E.Bodega_Id, E.Boleta_Id, E.Orden_Id, E.Prov_Id, P.Prov_Nombre, E.Boleta_Fecha, E.Boleta_Estado,
           E.Boleta_Subtotal, E.Boleta_Descuento, E.Boleta_Impuesto, E.Boleta_Total, D.Detalle_Id, D.Articulo_Id, A.Articulo_Nombre, D.Detalle_Num_Factura,
           D.Detalle_Cantidad_Pedida, D.Detalle_Cantidad_Entrada, D.Detalle_Bonificacion, D.Detalle_Costo_Bruto, D.Detalle_Descuento, D.Detalle_Costo_Neto,
           D.Detalle_Impuesto, D.Detalle_Total
    FROM Boleta_Local_Encabezado E
    INNER JOIN Boleta_Local_Detalle D ON D.Emp_Id = E.Emp_Id AND D.Suc_Id = E.Suc_Id AND D.Bodega_Id = E.Bodega_Id AND D.Boleta_Id = E.Boleta_Id
    LEFT JOIN Articulo A ON A.Emp_Id = D.Emp_Id AND A.Articulo_Id = D.Articulo_Id
    LEFT JOIN Proveedor P ON P.Emp_Id = E.Emp_Id AND P.Prov_Id = E.Prov_Id
    LEFT JOIN Sucursal S ON S.Emp_Id = E.Emp_Id AND S.Suc_Id = E.Suc_Id
    WHERE E.Emp_Id = @Emp_Id AND E.Suc_Id = @Suc_Id AND E.Bodega_Id = @Bodega_Id AND E.Boleta_Id = @Boleta_Id
    UNION ALL
    SELECT E.Emp_Id, E.Suc_Id, S.Suc_Nombre, E.Bodega_Id, E.Boleta_Id, E.Orden_Id, E.Prov_Id, P.Prov_Nombre, E.Boleta_Fecha, E.Boleta_Estado,
           E.Boleta_Subtotal, E.Boleta_Descuento, E.Boleta_Impuesto, E.Boleta_Total, D.Detalle_Id, D.Articulo_Id, A.Articulo_Nombre, D.Detalle_Num_Factura,
           D.Detalle_Cantidad_Pedida, D.Detalle_Cantidad_Entrada, D.Detalle_Bonificacion, D.Detalle_Costo_Bruto, D.Detalle_Descuento, D.Detalle_Costo_Neto,
           D.Detalle_Impuesto, D.Detalle_Total
    FROM Boleta_Local_Encabezado_Hist E
    INNER JOIN Boleta_Local_Detalle_Hist D ON D.Emp_Id = E.Emp_Id AND D.Suc_Id = E.Suc_Id AND D.Bodega_Id = E.Bodega_Id AND D.Boleta_Id = E.Boleta_Id
    LEFT JOIN Articulo A ON A.Emp_Id = D.Emp_Id AND A.Articulo_Id = D.Articulo_Id
    LEFT JOIN Proveedor P ON P.Emp_Id = E.Emp_Id AND P.Prov_Id = E.Prov_Id
    LEFT JOIN Sucursal S ON S.Emp_Id = E.Emp_Id AND S.Suc_Id = E.Suc_Id
    WHERE E.Emp_Id = @Emp_Id AND E.Suc_Id = @Suc_Id AND E.Bodega_Id = @Bodega_Id AND E.Boleta_Id = @Boleta_Id
END
GO
-- Rep_Inv_PedidoEspecial_Prov: the articles of customers' special orders created between two dates, by the
-- suppliers given (the article's suppliers), with the quantity ordered.
CREATE PROCEDURE dbo.Rep_Inv_PedidoEspecial_Prov @Emp_Id int, @Proveedores varchar(max), @Fecha_Desde datetime, @Fecha_Hasta datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT X.Prov_Id, P.Prov_Nombre, D.Articulo_Id, MAX(D.Articulo_Nombre) AS Articulo_Nombre, SUM(D.Detalle_Cantidad) AS Cantidad, COUNT(DISTINCT E.Pedido_Id) AS Pedidos
    FROM INV_Pedidos_Esp_Encabezado E
    INNER JOIN INV_Pedidos_Esp_Detalle D ON D.Emp_Id = E.Emp_Id AND D.Suc_Id = E.Suc_Id AND D.Pedido_Id = E.Pedido_Id
    INNER JOIN Articulo_x_Proveedor X ON X.Emp_Id = D.Emp_Id AND X.Articulo_Id = D.Articulo_Id
    LEFT JOIN Proveedor P ON P.Emp_Id = X.Emp_Id AND P.Prov_Id = X.Prov_Id
    WHERE E.Emp_Id = @Emp_Id AND E.Pedido_Fecha_Crea >= @Fecha_Desde AND E.Pedido_Fecha_Crea < DATEADD(day, 1, @Fecha_Hasta)
      AND ISNULL(E.Pedido_Estado, '') <> 'AN'
      AND (@Proveedores = '' OR X.Prov_Id IN (SELECT CAST(value AS int) FROM STRING_SPLIT(@Proveedores, ',') WHERE value <> ''))
    GROUP BY X.Prov_Id, P.Prov_Nombre, D.Articulo_Id
    ORDER BY X.Prov_Id, D.Articulo_Id
END
GO
-- Estadistica_Temporada: an article's sales season: quantity and cost sold in each month of each year.
CREATE PROCEDURE dbo.Estadistica_Temporada @Emp_Id int, @Articulo_Id varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    SELECT DATEPART(year, Fecha_Id) AS Ano, DATEPART(month, Fecha_Id) AS Mes, SUM(Estadistica_Cantidad_Lineas) AS Cantidad, SUM(Estadistica_Costo) AS Costo
    FROM Estadistica_Vta_Mes_Articulo
    WHERE Emp_Id = @Emp_Id AND Articulo_Id = @Articulo_Id
    GROUP BY DATEPART(year, Fecha_Id), DATEPART(month, Fecha_Id)
    ORDER BY DATEPART(year, Fecha_Id), DATEPART(month, Fecha_Id)
END
GO
-- Com_Sugerido_Sucursal: the articles a branch's warehouse should order (TPedido and TOrdenLocal
-- SugerirArticulos): for the articles of the houses, departments and type given (all with '' or 0) bought
-- from the supplier and agency given (all with 0; from the distribution centre with order type 1), what
-- lacks to cover the days of sale given (the article's maximum with 0 days) from the warehouse's stock plus
-- transit less commitments, rounded up to whole packs, with the cost it would be bought at.
CREATE PROCEDURE dbo.Com_Sugerido_Sucursal @Emp_Id int, @Tipo_Orden int, @Casas varchar(max), @Suc_Id int, @Bodega_Id int, @Cedi_Id int, @Prov_Id int,
    @Agencia_Id int, @Dias_PVD int, @Tipo_Sugerido int, @Incluye_Pedido_Esp bit, @Incluye_Demanda bit, @Bonificacion_Cubre bit, @Tipo_Articulo int = 0,
    @Departamentos varchar(max) = '' AS
BEGIN
    SET NOCOUNT ON;
    SELECT R.Articulo_ID, R.Articulo_Nombre, R.Detalle_Existencia, R.Detalle_Transito, R.Detalle_Comprometido, R.Detalle_Existencia_Cedi,
           R.Detalle_PromedioVentaDiaria, R.Detalle_Minimo_Existencia, R.Detalle_Maximo_Existencia, R.Detalle_Factor_Empaque, R.Detalle_Costo_Bruto,
           CEILING(R.Falta / R.Detalle_Factor_Empaque) * R.Detalle_Factor_Empaque AS Detalle_Sugerido,
           CEILING(R.Falta / R.Detalle_Factor_Empaque) * R.Detalle_Factor_Empaque AS Detalle_Cantidad
    FROM (SELECT A.Articulo_Id AS Articulo_ID, A.Articulo_Nombre, ISNULL(B.AxB_Existencia, 0) AS Detalle_Existencia,
                 ISNULL((SELECT SUM(T.Cola_Cantidad) FROM Inv_Cola_Transito T WHERE T.Emp_Id = @Emp_Id AND T.Suc_Id = @Suc_Id AND T.Bodega_Id = @Bodega_Id
                         AND T.Articulo_Id = A.Articulo_Id), 0) AS Detalle_Transito,
                 ISNULL(B.AxB_Comprometido, 0) AS Detalle_Comprometido,
                 ISNULL((SELECT SUM(C.AxB_Existencia) FROM Articulo_X_Bodega C WHERE C.Emp_Id = @Emp_Id AND C.Suc_Id = @Cedi_Id AND C.Articulo_Id = A.Articulo_Id), 0) AS Detalle_Existencia_Cedi,
                 ISNULL(B.AxB_Promedio_Diario, 0) AS Detalle_PromedioVentaDiaria, ISNULL(A.Articulo_Rotacion_Minimo, 0) AS Detalle_Minimo_Existencia,
                 ISNULL(A.Articulo_Rotacion_Maximo, 0) AS Detalle_Maximo_Existencia,
                 CASE WHEN ISNULL(PA.AxPA_Factor_Empaque, ISNULL(P.Prov_Factor_Empaque, 0)) > 0 THEN ISNULL(PA.AxPA_Factor_Empaque, P.Prov_Factor_Empaque) ELSE 1 END AS Detalle_Factor_Empaque,
                 CASE WHEN @Tipo_Orden = 1 THEN ISNULL((SELECT MAX(Y.AxS_Costo_Actual) FROM Articulo_x_Sucursal Y WHERE Y.Emp_Id = @Emp_Id AND Y.Suc_Id = @Cedi_Id
                                                        AND Y.Articulo_Id = A.Articulo_Id), ISNULL(X.AxS_Costo_Actual, 0))
                      ELSE ISNULL(PA.AxPA_Costo, ISNULL(P.Prov_costo, ISNULL(X.AxS_Costo_Actual, 0))) END AS Detalle_Costo_Bruto,
                 (CASE WHEN @Dias_PVD > 0 THEN ISNULL(B.AxB_Promedio_Diario, 0) * @Dias_PVD ELSE ISNULL(A.Articulo_Rotacion_Maximo, 0) END)
                   - (ISNULL(B.AxB_Existencia, 0) - ISNULL(B.AxB_Comprometido, 0)
                      + ISNULL((SELECT SUM(T.Cola_Cantidad) FROM Inv_Cola_Transito T WHERE T.Emp_Id = @Emp_Id AND T.Suc_Id = @Suc_Id AND T.Bodega_Id = @Bodega_Id
                                AND T.Articulo_Id = A.Articulo_Id), 0)) AS Falta
          FROM Articulo_x_Sucursal X
          INNER JOIN Articulo A ON A.Emp_Id = X.Emp_Id AND A.Articulo_Id = X.Articulo_Id
          LEFT JOIN Articulo_X_Bodega B ON B.Emp_Id = X.Emp_Id AND B.Suc_Id = X.Suc_Id AND B.Bodega_Id = @Bodega_Id AND B.Articulo_Id = X.Articulo_Id
          LEFT JOIN Articulo_x_Proveedor_Agencia PA ON PA.Emp_Id = A.Emp_Id AND PA.Articulo_Id = A.Articulo_Id AND PA.Prov_Id = @Prov_Id AND PA.Agencia_Id = @Agencia_Id
          LEFT JOIN Articulo_x_Proveedor P ON P.Emp_Id = A.Emp_Id AND P.Articulo_Id = A.Articulo_Id AND P.Prov_Id = @Prov_Id
          WHERE X.Emp_Id = @Emp_Id AND X.Suc_Id = @Suc_Id AND ISNULL(A.Articulo_Activo, 1) = 1
            AND (@Casas = '' OR A.Casa_Id IN (SELECT CAST(value AS int) FROM STRING_SPLIT(@Casas, ',') WHERE value <> ''))
            AND (@Departamentos = '' OR A.Depto_Id IN (SELECT CAST(value AS int) FROM STRING_SPLIT(@Departamentos, ',') WHERE value <> ''))
            AND (@Tipo_Articulo = 0 OR A.Tipo_Articulo_Id = @Tipo_Articulo)
            AND (@Prov_Id = 0 OR PA.Prov_Id IS NOT NULL OR P.Prov_Id IS NOT NULL)) R
    WHERE R.Falta > 0
    ORDER BY R.Articulo_ID
END
GO
-- Com_Sugerido_Sucursal_OrdenExterior: the same suggestion for a foreign purchase order (TOrdenExterior).
CREATE PROCEDURE dbo.Com_Sugerido_Sucursal_OrdenExterior @Emp_Id int, @Tipo_Orden int, @Casas varchar(max), @Suc_Id int, @Bodega_Id int, @Cedi_Id int,
    @Prov_Id int, @Agencia_Id int, @Dias_PVD int, @Tipo_Sugerido int, @Incluye_Demanda bit, @Incluye_Pedido_Esp bit, @Bonificacion_Cubre bit AS
BEGIN
    SET NOCOUNT ON;
    EXEC dbo.Com_Sugerido_Sucursal @Emp_Id, @Tipo_Orden, @Casas, @Suc_Id, @Bodega_Id, @Cedi_Id, @Prov_Id, @Agencia_Id, @Dias_PVD, @Tipo_Sugerido,
        @Incluye_Pedido_Esp, @Incluye_Demanda, @Bonificacion_Cubre, 0, ''
END
GO
-- INV_Despacho_PickingList: prepares a branch's applied order at its distribution centre (TPedido): a dispatch
-- (next sub-order) with the order's lines to pick, and the order marked PR by the preparing user.
CREATE PROCEDURE dbo.INV_Despacho_PickingList @Emp_Id int, @Cedi_Id int, @Suc_Id int, @Pedido_Id int, @Usuario_Id int, @Transporte bit AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @SubPedido_Id bigint
    DECLARE @Bodega_Cedi int
    IF NOT EXISTS (SELECT 1 FROM Pedido_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND Pedido_Estado = 'AP')
        RETURN;
    SELECT @Bodega_Cedi = Bodega_Cedi FROM Pedido_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id
    SELECT @SubPedido_Id = ISNULL(MAX(SubPedido_Id), 0) + 1 FROM Inv_Despacho_Encabezado
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @Cedi_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id
    INSERT INTO Inv_Despacho_Encabezado (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id, Bodega_CEDI, Desp_Tipo, Desp_Subtotal, Desp_Descuento, Desp_Impuesto,
        Desp_Total, Desp_Comentario, Desp_Estado, Desp_Original_Lineas, Desp_Original_Cantidad, Desp_Despachado_Lineas, Desp_Despachado_Cantidad,
        Desp_Fecha_Prepara, Desp_Usuario_Prepara, Desp_Impreso, Guia_id, Cliente_Id, Desp_Precio_Total, Desp_Fecha_Auditoria, Desp_Usuario_Auditoria,
        Desp_Fecha_Aplicado, Desp_Usuario_Aplica, Desp_Fecha_Transporte, Desp_Fecha_Recibido, Desp_Fecha_Anulado, Desp_Usuario_Anula, Desp_Fecha_Activado,
        Desp_Usuario_Activa, Desp_Impreso_Fecha, Desp_Usuario_Despacha, Desp_Estado_Despacho, Desp_Usuario_Conteo)
    SELECT @Emp_Id, @Cedi_Id, @Suc_Id, @Pedido_Id, @SubPedido_Id, @Bodega_Cedi, 1, SUM(Detalle_Cantidad * ISNULL(Detalle_Costo_Bruto, 0)),
        SUM(Detalle_Cantidad * ISNULL(Detalle_Descuento, 0)), SUM(Detalle_Cantidad * ISNULL(Detalle_Impuesto, 0)), SUM(Detalle_Cantidad * ISNULL(Detalle_Costo_Neto, 0)),
        'Picking list', 'PR', COUNT(*), SUM(Detalle_Cantidad), 0, 0, GETDATE(), @Usuario_Id, 0, 0, 0, 0, '19000101', 0,
        '19000101', 0, '19000101', '19000101', '19000101', 0, '19000101', 0, '19000101', 0, 'NO', 0
    FROM Pedido_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id
    INSERT INTO Inv_Despacho_Detalle (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id, Detalle_Id, Articulo_Id, Detalle_Fecha, Detalle_Bulto, Detalle_Cantidad_Pedida,
        Detalle_Cantidad_Auditada, Detalle_Costo_Bruto_Ped, Detalle_Descuento_Ped, Detalle_Impuesto_Ped, Detalle_Costo_Neto_Ped, Detalle_Estado)
    SELECT @Emp_Id, @Cedi_Id, @Suc_Id, @Pedido_Id, @SubPedido_Id, Detalle_Id, Articulo_Id, GETDATE(), 0, Detalle_Cantidad, 0, Detalle_Costo_Bruto, Detalle_Descuento,
        Detalle_Impuesto, Detalle_Costo_Neto, 'PR'
    FROM Pedido_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND Detalle_Cantidad > 0
    UPDATE Pedido_Detalle SET SubPedido_Id = @SubPedido_Id WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id
    UPDATE Pedido_Encabezado SET Pedido_Estado = 'PR', Pedido_Fecha_Prepara = GETDATE(), Pedido_Usuario_Prepara = @Usuario_Id, Pedido_Transporte = @Transporte
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id
END
GO
-- INV_Despacho_PickingList_IMP: the picking list of an order's last dispatch: each article to pick with its
-- quantity and its positions and stock in the centre's warehouse.
CREATE PROCEDURE dbo.INV_Despacho_PickingList_IMP @Emp_Id int, @Cedi_Id int, @Suc_Id int, @Pedido_Id int AS
BEGIN
    SET NOCOUNT ON;
    SELECT E.Emp_Id, E.CEDI_Id, E.Suc_Id, S.Suc_Nombre, E.Pedido_Id, E.SubPedido_Id, E.Bodega_CEDI, E.Desp_Fecha_Prepara, D.Detalle_Id, D.Articulo_Id,
           A.Articulo_Nombre, A.Articulo_Codigo_Principal, D.Detalle_Cantidad_Pedida AS Cantidad, B.AxB_Posicion_A1, B.AxB_Posicion_A2, B.AxB_Posicion_A3,
           B.AxB_Existencia AS Existencia
    FROM Inv_Despacho_Encabezado E
    INNER JOIN Inv_Despacho_Detalle D ON D.Emp_Id = E.Emp_Id AND D.CEDI_Id = E.CEDI_Id AND D.Suc_Id = E.Suc_Id AND D.Pedido_Id = E.Pedido_Id AND D.SubPedido_Id = E.SubPedido_Id
    LEFT JOIN Articulo A ON A.Emp_Id = D.Emp_Id AND A.Articulo_Id = D.Articulo_Id
    LEFT JOIN Articulo_X_Bodega B ON B.Emp_Id = E.Emp_Id AND B.Suc_Id = E.CEDI_Id AND B.Bodega_Id = E.Bodega_CEDI AND B.Articulo_Id = D.Articulo_Id
    LEFT JOIN Sucursal S ON S.Emp_Id = E.Emp_Id AND S.Suc_Id = E.Suc_Id
    WHERE E.Emp_Id = @Emp_Id AND E.CEDI_Id = @Cedi_Id AND E.Suc_Id = @Suc_Id AND E.Pedido_Id = @Pedido_Id
      AND E.SubPedido_Id = (SELECT MAX(M.SubPedido_Id) FROM Inv_Despacho_Encabezado M WHERE M.Emp_Id = @Emp_Id AND M.CEDI_Id = @Cedi_Id AND M.Suc_Id = @Suc_Id AND M.Pedido_Id = @Pedido_Id)
    ORDER BY B.AxB_Posicion_A1, D.Articulo_Id
END
GO
-- Inv_Despacho_AsignaPrep: assigns the preparing user to an order's dispatches at the centre and records
-- the user's last assignment there.
CREATE PROCEDURE dbo.Inv_Despacho_AsignaPrep @Emp_Id int, @Cedi_Id int, @Suc_Id int, @Pedido_Id int, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Inv_Despacho_Encabezado SET Desp_Usuario_Prepara = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @Cedi_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id
    DELETE FROM Inv_Despacho_Usuario WHERE Emp_Id = @Emp_Id AND CEDI_Id = @Cedi_Id AND Usuario_Id = @Usuario_Id
    INSERT INTO Inv_Despacho_Usuario (Emp_Id, CEDI_Id, Usuario_Id, Fecha_Ultima_Actualizacion) VALUES (@Emp_Id, @Cedi_Id, @Usuario_Id, GETDATE())
END
GO
-- INV_Datos_Cola_Picking_List: the lines of a point-of-sale document queued for picking at a printer
-- (TCola_Picking_Impresor); the document is recorded as taken by that printer.
CREATE PROCEDURE dbo.INV_Datos_Cola_Picking_List @Emp_Id int, @Suc_Id int, @Caja_Id int, @Pedido_Id bigint, @Impresor_Id int, @Cola_TipoDoc int,
    @Cola_Origen int AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO INV_Cola_Picking_Impresor (Emp_Id, Cedi_Id, Suc_Id, Caja_id, Cola_TipoDoc, Cola_Origen, Pedido_Id, Impresor_id, Cola_Fec_Inserta, Cliente_id, Cola_Estado)
    SELECT Emp_Id, Cedi_Id, Suc_Id, Caja_id, Cola_TipoDoc, Cola_Origen, Pedido_Id, @Impresor_Id, GETDATE(), Cliente_id, 0
    FROM Inv_Cola_Picking
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Caja_id = @Caja_Id AND Pedido_Id = @Pedido_Id AND Cola_TipoDoc = @Cola_TipoDoc AND Cola_Origen = @Cola_Origen;
    SELECT D.Detalle_Id, D.Articulo_Id, A.Articulo_Nombre, A.Articulo_Codigo_Principal, D.Detalle_Cantidad
    FROM Factura_Detalle D
    LEFT JOIN Articulo A ON A.Emp_Id = D.Emp_Id AND A.Articulo_Id = D.Articulo_Id
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Caja_Id = @Caja_Id AND D.TipoDoc_Id = @Cola_TipoDoc AND D.Factura_Id = @Pedido_Id
    ORDER BY D.Detalle_Id
END
GO
-- INV_Datos_Cola_Picking_List_PreVenta: the same for a pre-sale document (its pre-invoice's lines).
CREATE PROCEDURE dbo.INV_Datos_Cola_Picking_List_PreVenta @Emp_Id int, @Suc_Id int, @Caja_Id int, @Pedido_Id bigint, @Impresor_Id int, @Cola_TipoDoc int,
    @Cola_Origen int AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO INV_Cola_Picking_Impresor (Emp_Id, Cedi_Id, Suc_Id, Caja_id, Cola_TipoDoc, Cola_Origen, Pedido_Id, Impresor_id, Cola_Fec_Inserta, Cliente_id, Cola_Estado)
    SELECT Emp_Id, Cedi_Id, Suc_Id, Caja_id, Cola_TipoDoc, Cola_Origen, Pedido_Id, @Impresor_Id, GETDATE(), Cliente_id, 0
    FROM Inv_Cola_Picking
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Caja_id = @Caja_Id AND Pedido_Id = @Pedido_Id AND Cola_TipoDoc = @Cola_TipoDoc AND Cola_Origen = @Cola_Origen;
    SELECT D.Detalle_id AS Detalle_Id, D.Articulo_Id, A.Articulo_Nombre, A.Articulo_Codigo_Principal, D.Detalle_Cantidad
    FROM PV_Prefactura_Detalle D
    LEFT JOIN Articulo A ON A.Emp_Id = D.Emp_Id AND A.Articulo_Id = D.Articulo_Id
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_id = @Suc_Id AND D.Prefactura_Id = @Pedido_Id
    ORDER BY D.Detalle_id
END
GO
-- Inv_Deposito_Envia_Banco: sends a branch's deposit to the bank interface: the deposit is marked with its
-- interface number.
CREATE PROCEDURE dbo.Inv_Deposito_Envia_Banco @Emp_Id int, @Suc_Id int, @Deposito_Id int AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Deposito_Encabezado SET Interfaz_ID_Deposito = @Deposito_Id
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Deposito_Id = @Deposito_Id AND Interfaz_ID_Deposito IS NULL
END
GO
-- INV_Boleta_Loc_CEDI_Gen_Orden: makes the local purchase order of a delivery from the distribution centre
-- (TBoletaLocal.CreaOrdenCEDI): an applied order of the branch, from the centre's supplier, with the lines
-- of the branch's order to the centre; returns its number (Orden_id).
CREATE PROCEDURE dbo.INV_Boleta_Loc_CEDI_Gen_Orden @Emp_Id int, @Suc_Id int, @Pedido_Id bigint, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Orden_Id bigint
    DECLARE @Bodega_Id int
    IF NOT EXISTS (SELECT 1 FROM Pedido_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id)
        RETURN;
    SELECT @Orden_Id = Orden_Id FROM Orden_Local_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND Orden_Estado <> 'AN'
    IF @Orden_Id IS NULL
    BEGIN
        SELECT @Orden_Id = ISNULL(MAX(Orden_Id), 0) + 1 FROM Orden_Local_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
        SELECT @Bodega_Id = MIN(Bodega_Id) FROM Bodega WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
        INSERT INTO Orden_Local_Encabezado (Emp_Id, Suc_Id, Orden_Id, Bodega_Id, Prov_Id, Agencia_Id, Orden_Descuento_Global, Orden_Observacion, Orden_Costo_Bruto,
            Orden_Descuento, Orden_ProntoPago, Orden_Impuesto, Orden_Gasto, Orden_Bonificacion_Monto, Orden_Costo_Neto, Orden_Estado, Orden_Consignacion,
            Orden_Fecha_Crea, Orden_Usuario_Crea, Orden_Tipo_Transito, Prov_distribuye, Orden_Contador, Pedido_Id)
        SELECT @Emp_Id, @Suc_Id, @Orden_Id, @Bodega_Id, Prov_Id, Agencia_Id, 0, 'Pedido CEDI ' + CAST(@Pedido_Id AS varchar(20)), Pedido_Costo_Bruto,
            Pedido_Descuento, 0, Pedido_Impuesto, 0, 0, Pedido_Costo_Neto, 'GU', 0, GETDATE(), @Usuario_Id, 'N', 0, 0, @Pedido_Id
        FROM Pedido_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id
        INSERT INTO Orden_Local_Detalle (Emp_Id, Suc_Id, Orden_Id, Detalle_Id, Articulo_Id, Detalle_Transito, Detalle_Fecha, Detalle_Bulto, Detalle_Factor_Empaque,
            Detalle_Cantidad, Detalle_Cancelado, Detalle_Recibido, Detalle_Bonifica, Detalle_Factor_Unitario, Detalle_Costo_Bruto, Detalle_Porc_Descuento,
            Detalle_Descuento, Detalle_Costo_Neto, Detalle_Porc_Impuesto, Detalle_Impuesto, Detalle_Gasto, Detalle_Bonificacion_Monto, Detalle_SubTotal_Bruto,
            Detalle_SubTotal_Neto, Detalle_Total, Detalle_Estado, Detalle_Cantidad_Transito)
        SELECT @Emp_Id, @Suc_Id, @Orden_Id, Detalle_Id, Articulo_Id, 1, GETDATE(), 0, 1, Detalle_Cantidad, 0, 0, 0, ISNULL(Detalle_Factor_Unitario, 1),
            Detalle_Costo_Bruto, 0, Detalle_Descuento, Detalle_Costo_Neto, 0, Detalle_Impuesto, 0, 0, Detalle_Cantidad * ISNULL(Detalle_Costo_Bruto, 0),
            Detalle_Cantidad * ISNULL(Detalle_Costo_Neto, 0), Detalle_Cantidad * ISNULL(Detalle_Costo_Neto, 0), 'GU', 0
        FROM Pedido_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND Detalle_Cantidad > 0
        EXEC dbo.Inv_Orden_Local_Aplicar @Emp_Id, @Suc_Id, @Bodega_Id, @Orden_Id, @Usuario_Id
    END
    SELECT @Orden_Id AS Orden_id
END
GO
-- Inv_Gen_Boleta_Local_CEDI: rebuilds a local receipt from what the distribution centre dispatched for the
-- branch's order (TBoletaLocal.RecalculaBoleta): one line per dispatched article (the audited quantity, else
-- the ordered one) at the order's cost, and the receipt's totals.
CREATE PROCEDURE dbo.Inv_Gen_Boleta_Local_CEDI @Emp_Id int, @Suc_Id int, @Prov_Id int, @Bodega_Id int, @Boleta_Id int, @Orden_Id bigint, @Pedido_Id bigint AS
BEGIN
    SET NOCOUNT ON;
    DELETE FROM Boleta_Local_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
    INSERT INTO Boleta_Local_Detalle (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id, Detalle_Id, Articulo_Id, Detalle_Art_Nombre, Detalle_Tipo_Linea, Detalle_Fecha,
        Detalle_Transito, Detalle_Bulto, Detalle_Cantidad_Pedida, Detalle_Cantidad_Entrada, Detalle_Cantidad_Facturada, Detalle_Cantidad_Scaneo, Detalle_Bonificacion,
        Detalle_Costo_Bruto, Detalle_Porc_Descuento, Detalle_Descuento, Detalle_Costo_Neto, Detalle_Porc_Impuesto, Detalle_Impuesto, Detalle_SubTotal_Bruto,
        Detalle_SubTotal_Neto, Detalle_Gasto, Detalle_Total, Detalle_Bonificacion_Monto, Detalle_Factor_Unidades)
    SELECT @Emp_Id, @Suc_Id, @Bodega_Id, @Boleta_Id, ROW_NUMBER() OVER (ORDER BY G.Articulo_Id), G.Articulo_Id, A.Articulo_Nombre, 'N', GETDATE(), 1, 0,
        G.Pedida, G.Cantidad, G.Cantidad, G.Cantidad, 0, ISNULL(O.Detalle_Costo_Bruto, 0), ISNULL(O.Detalle_Porc_Descuento, 0),
        G.Cantidad * ISNULL(O.Detalle_Costo_Bruto, 0) * ISNULL(O.Detalle_Porc_Descuento, 0) / 100, ISNULL(O.Detalle_Costo_Neto, 0), ISNULL(O.Detalle_Porc_Impuesto, 0),
        G.Cantidad * ISNULL(O.Detalle_Costo_Neto, 0) * ISNULL(O.Detalle_Porc_Impuesto, 0) / 100, G.Cantidad * ISNULL(O.Detalle_Costo_Bruto, 0),
        G.Cantidad * ISNULL(O.Detalle_Costo_Neto, 0), 0, G.Cantidad * ISNULL(O.Detalle_Costo_Neto, 0) * (1 + ISNULL(O.Detalle_Porc_Impuesto, 0) / 100), 0, 1
    FROM (SELECT Articulo_Id, SUM(Detalle_Cantidad_Pedida) AS Pedida,
                 SUM(CASE WHEN ISNULL(Detalle_Cantidad_Auditada, 0) > 0 THEN Detalle_Cantidad_Auditada ELSE Detalle_Cantidad_Pedida END) AS Cantidad
          FROM Inv_Despacho_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id GROUP BY Articulo_Id) G
    LEFT JOIN Articulo A ON A.Emp_Id = @Emp_Id AND A.Articulo_Id = G.Articulo_Id
    LEFT JOIN Orden_Local_Detalle O ON O.Emp_Id = @Emp_Id AND O.Suc_Id = @Suc_Id AND O.Orden_Id = @Orden_Id AND O.Articulo_Id = G.Articulo_Id
        AND O.Detalle_Id = (SELECT MIN(M.Detalle_Id) FROM Orden_Local_Detalle M WHERE M.Emp_Id = @Emp_Id AND M.Suc_Id = @Suc_Id AND M.Orden_Id = @Orden_Id AND M.Articulo_Id = G.Articulo_Id)
    UPDATE Boleta_Local_Encabezado SET
        Boleta_Subtotal = ISNULL((SELECT SUM(D.Detalle_SubTotal_Bruto) FROM Boleta_Local_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0),
        Boleta_Descuento = ISNULL((SELECT SUM(D.Detalle_Descuento) FROM Boleta_Local_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0),
        Boleta_Impuesto = ISNULL((SELECT SUM(D.Detalle_Impuesto) FROM Boleta_Local_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0),
        Boleta_Total = ISNULL((SELECT SUM(D.Detalle_Total) FROM Boleta_Local_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Boleta_Id = @Boleta_Id), 0)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Boleta_Id = @Boleta_Id
END
GO
-- Inv_Reclamos_Aplicar: raises the claims of a received transfer (TReclamo.Insert_Masivo): for each line of
-- the movement received short, a claim (of the type given, saved GU) from the origin to the destination
-- branch for the missing quantity; returns the claim number (Reclamo).
CREATE PROCEDURE dbo.Inv_Reclamos_Aplicar @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Mov_Id int, @Suc_Destino int, @Tipo varchar(10), @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Reclamo int
    SELECT @Reclamo = ISNULL(MAX(CAST(No_Reclamo AS int)), 0) + 1 FROM Inv_Reclamo WHERE Emp_Id = @Emp_Id
    INSERT INTO Inv_Reclamo (Emp_Id, No_Reclamo, Detalle_Id, Fecha, Usuario_Crea, Estado, Suc_Id_Origen, Suc_Id_Destino, Tipo, No_Documento, Articulo_Id,
        Costo_Unitario, Precio_Unitario, Cantidad_Enviada, Cantidad_Recibida, Cantidad_Reclamo, Bodega_Id_Origen, Fecha_Ult_Actualizacion, Dividido)
    SELECT @Emp_Id, CAST(@Reclamo AS varchar(20)), D.Detalle_Id, GETDATE(), CAST(@Usuario_Id AS varchar(20)), 'GU', @Suc_Id, @Suc_Destino, @Tipo,
        CAST(@Mov_Id AS varchar(20)), D.Articulo_Id, D.Detalle_Costo_Unitario, D.Detalle_Precio_Unitario, D.Detalle_Cantidad, ISNULL(D.Detalle_Cantidad_Recibida, 0),
        D.Detalle_Cantidad - ISNULL(D.Detalle_Cantidad_Recibida, 0), @Bodega_Id, GETDATE(), 0
    FROM Mov_Inventario_Detalle D
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Bodega_Id = @Bodega_Id AND D.Mov_Id = @Mov_Id AND ISNULL(D.Detalle_Cantidad_Recibida, 0) < D.Detalle_Cantidad;
    SELECT @Reclamo AS Reclamo
END
GO
-- Functions of 025.
-- Obtener_Existencia_Lote: the stock of a lot of an article in a warehouse.
CREATE FUNCTION dbo.Obtener_Existencia_Lote(@Emp_Id int, @Suc_Id int, @Bodega_Id int, @Articulo_Id varchar(50), @Lote_Numero varchar(50)) RETURNS float AS
BEGIN
    RETURN (SELECT ISNULL(SUM(AxL_Existencia), 0) FROM Articulo_x_Bodega_x_Lote
            WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id AND Articulo_Id = @Articulo_Id AND Lote_Numero = @Lote_Numero)
END
GO
-- Obtener_Vales: what a branch still owes its customers of an article: the quantity of its sold lines pending
-- delivery (a physical count shows it beside the stock).
CREATE FUNCTION dbo.Obtener_Vales(@Emp_Id int, @Suc_Id int, @Articulo_Id varchar(50)) RETURNS float AS
BEGIN
    RETURN (SELECT SUM(ISNULL(Detalle_Cantidad, 0) - ISNULL(Detalle_Entregado, 0)) FROM Factura_Detalle_Pendiente_Entrega
            WHERE Emp_id = @Emp_Id AND Suc_id = @Suc_Id AND Articulo_Id = @Articulo_Id)
END
GO
