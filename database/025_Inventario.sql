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
-- Counters and functions (issue 33)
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
    Detalle_Cantidad_Recibida money NULL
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
    Detalle_Cantidad_Recibida money NULL,
    Detalle_Cantidad float NULL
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
    Boleta_Cedi_Observacion varchar(200) NULL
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
    Boleta_Subtotal_Dolar float NULL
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
    Factura_Id bigint NULL,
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
    Factura_Id bigint NULL,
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
    Factura_Dif_Costo float NULL
)
GO
-- Boleta_Local_Factura: first read at TBoletaExterior.3.vb.
CREATE TABLE Boleta_Local_Factura (
    Detalle_Num_Factura varchar(200) NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Boleta_Id int NULL,
    Factura_Numero bigint NULL,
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
    Factura_tipo_id int NULL
)
GO
-- Caja_Cierre: first read at TDepositoRetiro.vb.
CREATE TABLE Caja_Cierre (
    Usuario_id int NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_id int NULL,
    Cierre_id int NULL,
    Cierre_FP_Efectivo varchar(200) NULL,
    Cierre_FP_Tarjeta varchar(200) NULL,
    Cierre_FP_Cheque varchar(200) NULL,
    Cierre_Recibo_CxC varchar(200) NULL,
    Operacion_id int NULL,
    TipoDoc_id int NULL,
    SubDoc_id int NULL,
    Factura_Articulos float NULL,
    Factura_Exento float NULL,
    Factura_Impuesto float NULL,
    Factura_Servicio_Exento varchar(200) NULL,
    Factura_Servicio_Gravado varchar(200) NULL,
    Factura_Total float NULL,
    Cierre_Fecha_Apertura datetime NULL,
    Cierre_Fecha_Cierre datetime NULL,
    Cierre_Estado varchar(200) NULL,
    Cierre_Monto_Apertura_Efect float NULL,
    Cierre_Monto_Apertura_Art float NULL,
    Cierre_Retiro_Monto_Apertura float NULL,
    Cierre_En_Local varchar(200) NULL,
    Cierre_FP_Cupon varchar(200) NULL,
    Cierre_FP_Monedero varchar(200) NULL,
    Cierre_FP_NotaCredito varchar(200) NULL,
    Cierre_FP_Puntos varchar(200) NULL,
    Cierre_FP_CoPago varchar(200) NULL,
    Cierre_Ret_Efectivo varchar(200) NULL,
    Cierre_Ret_Tarjeta varchar(200) NULL,
    Cierre_Ret_Cheque varchar(200) NULL,
    Cierre_Ret_Cupon varchar(200) NULL,
    Cierre_Ret_Monedero varchar(200) NULL,
    Cierre_Ret_NotaCredito varchar(200) NULL,
    Cierre_Devoluciones varchar(200) NULL,
    Cierre_Devoluciones_Credito varchar(200) NULL,
    Cierre_Devoluciones_Efectivo varchar(200) NULL,
    Cierre_Deposito varchar(200) NULL,
    Cierre_Redondeo varchar(200) NULL,
    Cierre_Inicial_TC varchar(200) NULL,
    Cierre_Final_TC varchar(200) NULL,
    Cierre_Articulos_TC varchar(200) NULL,
    Cierre_Exento_TC varchar(200) NULL,
    Cierre_Gravado_TC varchar(200) NULL,
    Cierre_Descuento_TC float NULL,
    Cierre_Impuesto_TC float NULL,
    Cierre_Redondeo_TC varchar(200) NULL,
    Cierre_Creditos_TC varchar(200) NULL,
    Cierre_Devoluciones_TC varchar(200) NULL,
    Cierre_Notas_Credito_TC varchar(200) NULL,
    Cierre_No_Creditos_TC varchar(200) NULL,
    Cierre_No_Devoluciones_TC varchar(200) NULL,
    Cierre_No_Notas_Credito_TC varchar(200) NULL,
    Cierre_No_Contados_TC varchar(200) NULL,
    Cierre_Articulos_FC varchar(200) NULL,
    Cierre_Exento_FC varchar(200) NULL,
    Cierre_Gravado_FC varchar(200) NULL,
    Cierre_Descuento_FC float NULL,
    Cierre_Impuesto_FC float NULL,
    Cierre_Redondeo_FC varchar(200) NULL,
    Cierre_Creditos_FC varchar(200) NULL,
    Cierre_Devoluciones_FC varchar(200) NULL,
    Cierre_Notas_Credito_FC varchar(200) NULL,
    Cierre_No_Creditos_FC varchar(200) NULL,
    Cierre_No_Devoluciones_FC varchar(200) NULL,
    Cierre_No_Notas_Credito_FC varchar(200) NULL,
    Cierre_No_Contados_FC varchar(200) NULL,
    Cierre_Articulos_CF varchar(200) NULL,
    Cierre_Exento_CF varchar(200) NULL,
    Cierre_Gravado_CF varchar(200) NULL,
    Cierre_Descuento_CF float NULL,
    Cierre_Impuesto_CF float NULL,
    Cierre_Redondeo_CF varchar(200) NULL,
    Cierre_Creditos_CF varchar(200) NULL,
    Cierre_Devoluciones_CF varchar(200) NULL,
    Cierre_Notas_Credito_CF varchar(200) NULL,
    Cierre_No_Creditos_CF varchar(200) NULL,
    Cierre_No_Devoluciones_CF varchar(200) NULL,
    Cierre_No_Notas_Credito_CF varchar(200) NULL,
    Cierre_No_Contados_CF varchar(200) NULL,
    Cierre_Articulos_NC varchar(200) NULL,
    Cierre_Exento_NC varchar(200) NULL,
    Cierre_Gravado_NC varchar(200) NULL,
    Cierre_Descuento_NC float NULL,
    Cierre_Impuesto_NC float NULL,
    Cierre_Redondeo_NC varchar(200) NULL,
    Cierre_Creditos_NC varchar(200) NULL,
    Cierre_Devoluciones_NC varchar(200) NULL,
    Cierre_Notas_Credito_NC varchar(200) NULL,
    Cierre_No_Creditos_NC varchar(200) NULL,
    Cierre_No_Devoluciones_NC varchar(200) NULL,
    Cierre_No_Notas_Credito_NC varchar(200) NULL,
    Cierre_No_Contados_NC varchar(200) NULL,
    Cierre_Articulos_ND varchar(200) NULL,
    Cierre_Exento_ND varchar(200) NULL,
    Cierre_Gravado_ND varchar(200) NULL,
    Cierre_Descuento_ND float NULL,
    Cierre_Impuesto_ND float NULL,
    Cierre_Redondeo_ND varchar(200) NULL,
    Cierre_Creditos_ND varchar(200) NULL,
    Cierre_Devoluciones_ND varchar(200) NULL,
    Cierre_Notas_Credito_ND varchar(200) NULL,
    Cierre_No_Creditos_ND varchar(200) NULL,
    Cierre_No_Devoluciones_ND varchar(200) NULL,
    Cierre_No_Notas_Credito_ND varchar(200) NULL,
    Cierre_No_Contados_ND varchar(200) NULL,
    Cierre_Z_id int NULL,
    Cierre_Articulos varchar(200) NULL,
    Cierre_Costo float NULL,
    Cierre_Exento varchar(200) NULL,
    Cierre_Exento_Bruto varchar(200) NULL,
    Cierre_Gravado varchar(200) NULL,
    Cierre_Gravado_Bruto varchar(200) NULL,
    Cierre_Subtotal float NULL,
    Cierre_Descuento float NULL,
    Cierre_Impuesto float NULL,
    Cierre_Gasto float NULL,
    Cierre_Servicio varchar(200) NULL,
    Cierre_Total_Sin_Redondeo float NULL,
    Cierre_Total float NULL,
    Cierre_Retiro varchar(200) NULL,
    Articulo_Id varchar(50) NULL,
    Descuento_Id int NULL,
    Descuento_Fecha_Final datetime NULL,
    Marca_Comercial_Id bigint NULL,
    Promocion_Cupon_Id int NULL,
    Promocion_Fecha_Final datetime NULL,
    Promocion_Id int NULL,
    Promocion_Activa bit NULL,
    ListaP_Hasta datetime NULL,
    ListaP_Activa bit NULL,
    ListaP_Id int NULL,
    Modulo_Id int NULL,
    Rol_Id int NULL,
    Vendedor_Id int NULL,
    Programa_Id int NULL
)
GO
-- Caja_Cierre_Retiro: first read at TDepositoRetiro.vb.
CREATE TABLE Caja_Cierre_Retiro (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_id int NULL,
    Cierre_id int NULL,
    Retiro_id int NULL,
    Operacion_id int NULL,
    Usuario_Id int NULL,
    Retiro_Fecha datetime NULL,
    Retiro_Usuario_Autoriza int NULL,
    Retiro_Efectivo float NULL,
    Retiro_FondoCaja float NULL,
    Retiro_Cheque float NULL,
    Retiro_Tarjeta float NULL,
    Retiro_Monedero float NULL,
    Retiro_Cupon float NULL,
    Retiro_NotaCredito float NULL,
    Retiro_Estado varchar(200) NULL,
    Deposito_id int NULL,
    Retiro_MonedaExt float NULL,
    Retiro_Tipo varchar(200) NULL,
    TipoGasto_Id int NULL
)
GO
-- Caja_Cierre_Retiro_Monedas: first read at TDepositoRetiro.vb.
CREATE TABLE Caja_Cierre_Retiro_Monedas (
    Usuario_Nombre varchar(200) NULL,
    Usuario_Id int NULL,
    Moneda_Monto float NULL,
    Retiro_Estado varchar(200) NULL,
    Moneda_Cambio varchar(200) NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Cierre_id int NULL,
    Retiro_id int NULL,
    Moneda_id int NULL,
    Deposito_id int NULL,
    Deposito_NumeroControl varchar(200) NULL,
    Encargado_Id int NULL
)
GO
-- Caja_Cierre_Retiro_Tarjetas: first read at TDepositoRetiro.vb.
CREATE TABLE Caja_Cierre_Retiro_Tarjetas (
    Retiro_Estado varchar(200) NULL,
    Deposito_id int NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Cierre_id int NULL,
    Retiro_id int NULL,
    Tarjeta_id int NULL,
    Tarjeta_Monto float NULL,
    Autorizador_Id int NULL,
    Tarjeta_Impuesto float NULL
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
    Moneda_Cambio varchar(200) NULL,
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
-- Descuento_Venta: first read at TConteoProducto.6.vb.
CREATE TABLE Descuento_Venta (
    Descuento_Monto float NULL,
    Emp_Id int NULL,
    Descuento_Id int NULL,
    Tipo_Id int NULL,
    Descuento_Precio int NULL,
    Descuento_Aplica_Express bit NULL,
    Descuento_Aplica_Automatico bit NULL,
    Descuento_Aplica_Pago_Tarjeta bit NULL,
    Descuento_Aplica_Cliente bit NULL,
    Descuento_Fecha_Inicio datetime NULL,
    Descuento_Fecha_Final datetime NULL,
    Descuento_Hora_Inicio datetime NULL,
    Descuento_Hora_Final datetime NULL,
    Descuento_Dia float NULL,
    Descuento_Precio_Default bit NULL,
    Descuento_Nombre varchar(200) NULL,
    Descuento_Aplica_Tipo_Cliente bit NULL,
    Descuento_Aplica_Marca_Comercial float NULL,
    Descuento_Monto_Credito float NULL,
    Descuento_Dia1 bit NULL,
    Descuento_Dia2 bit NULL,
    Descuento_Dia3 bit NULL,
    Descuento_Dia4 bit NULL,
    Descuento_Dia5 bit NULL,
    Descuento_Dia6 bit NULL,
    Descuento_Dia7 bit NULL,
    Descuento_Global bit NULL,
    Descuento_Monto_Tarjeta float NULL,
    Descuento_Aplica_Volumen bit NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL
)
GO
-- Descuento_Venta_Articulo: first read at TConteoProducto.5.vb.
CREATE TABLE Descuento_Venta_Articulo (
    Emp_Id int NULL,
    Descuento_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Descuento_Porcentaje float NULL,
    Consecutivo int NULL
)
GO
-- Descuento_Venta_Categoria: first read at TConteoProducto.5.vb.
CREATE TABLE Descuento_Venta_Categoria (
    Emp_Id int NULL,
    Descuento_Id int NULL,
    Categoria_Id int NULL,
    Porcentaje_Contado float NULL,
    SubCategoria_Id int NULL,
    SubCategoria2_Id int NULL,
    SubCategoria3_Id int NULL,
    SubCategoria4_Id int NULL,
    Porcentaje_Credito float NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL
)
GO
-- Descuento_Venta_Departamento: first read at TConteoProducto.6.vb.
CREATE TABLE Descuento_Venta_Departamento (
    Emp_Id int NULL,
    Descuento_Id int NULL,
    Depto_Id int NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL
)
GO
-- Descuento_Venta_Proveedor: first read at TConteoProducto.6.vb.
CREATE TABLE Descuento_Venta_Proveedor (
    Emp_Id int NULL,
    Descuento_Id int NULL,
    Prov_Id int NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    Categoria_Id int NULL
)
GO
-- Descuento_Venta_Sucursal: first read at TConteoProducto.6.vb.
CREATE TABLE Descuento_Venta_Sucursal (
    Emp_Id int NULL,
    Descuento_Id int NULL,
    Suc_Id int NULL,
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL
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
    Estadistica_Cantidad_Lineas_Vta float NULL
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
-- Exp_Suborden_Encabezado: first read at TMovimiento.6.vb.
CREATE TABLE Exp_Suborden_Encabezado (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Orden_Id int NULL,
    Suborden_Mov_Bodega int NULL,
    Suborden_Mov_Id int NULL,
    CC_ID int NULL,
    Suborden_Total float NULL,
    Estatus_Id varchar(200) NULL,
    Suborden_Fec_Activar datetime NULL,
    Suborden_Fec_Despacho datetime NULL,
    Suborden_Fec_Imprime datetime NULL
)
GO
-- Exp_Suborden_Encabezado_Par: first read at TMov_Inventario_Detalle.vb.
CREATE TABLE Exp_Suborden_Encabezado_Par (
    Emp_Id int NULL,
    CC_ID int NULL,
    Orden_Id int NULL,
    Suc_Id int NULL,
    Suborden_Mov_Bodega int NULL,
    Suborden_Mov_Id int NULL,
    Estatus_Id varchar(200) NULL,
    Suborden_Total int NULL,
    Suborden_Fec_Activar datetime NULL,
    Suborden_Fec_Despacho datetime NULL,
    Suborden_Fec_Imprime datetime NULL,
    Estatus_Picking varchar(200) NULL,
    Usuario_Id_Picking int NULL,
    Suborden_Fec_Picking datetime NULL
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
    Ajuste_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Articulo_Existencia float NULL,
    Detalle_Costo_Actual float NULL,
    Detalle_Costo_Nuevo float NULL,
    Detalle_Diferencia_Costo float NULL,
    Detalle_Codigo_Hijo varchar(200) NULL,
    Detalle_Codigo_Padre varchar(200) NULL,
    Detalle_Hijo_Hereda_Precio float NULL,
    Detalle_Considera_Existencia float NULL,
    Detalle_Factor_Unitario int NULL,
    Detalle_Modifica_Precio float NULL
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
-- Inv_Cola_Picking: first read at TCola_Picking_Impresor.vb.
CREATE TABLE Inv_Cola_Picking (
    Caja_id int NULL,
    Cola_TipoDoc int NULL,
    Cola_Origen varchar(50) NULL,
    Cliente_id bigint NULL,
    Pedido_Id bigint NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Cedi_Id int NULL,
    Cola_Fec_Inserta datetime NULL,
    Pedido_Tipo int NULL,
    PreFactura_id bigint NULL,
    Cola_Estado int NULL,
    Consecutivo int NULL
)
GO
-- Inv_Cola_Picking_Impresor: first read at TCola_Picking_Impresor.vb.
CREATE TABLE Inv_Cola_Picking_Impresor (
    Emp_Id int NULL,
    Cedi_Id int NULL,
    Suc_Id int NULL,
    Caja_id int NULL,
    Cola_TipoDoc int NULL,
    Cola_Origen varchar(50) NULL,
    Pedido_Id bigint NULL,
    SubPedido_id bigint NULL,
    Impresor_id int NULL,
    Cola_Fec_Inserta datetime NULL,
    Pedido_Tipo int NULL,
    PreFactura_id bigint NULL,
    Cliente_id bigint NULL,
    Cola_Estado int NULL,
    Consecutivo int NULL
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
    Demanda_Id bigint NULL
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
    Consecutivo int NULL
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
    Factura_Numero bigint NULL,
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
-- Inv_Guia_Cliente_Encabezado: first read at TGuiaClienteEncabezado.vb.
CREATE TABLE Inv_Guia_Cliente_Encabezado (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Guia_Id bigint NULL,
    Cliente_Id bigint NULL,
    Cliente_Nombre varchar(200) NULL,
    Cliente_Direccion varchar(200) NULL,
    Cliente_Telefono varchar(200) NULL,
    Cliente_Ruta int NULL,
    Guia_Estado varchar(200) NULL,
    Guia_Total_Cobro float NULL,
    Guia_Total_NoCobro float NULL,
    Guia_Fecha_Crea datetime NULL,
    Guia_Usuario_Crea int NULL,
    Guia_Fecha_Modifica datetime NULL,
    Guia_Usuario_Modifica int NULL,
    Guia_Fecha_Aplica datetime NULL,
    Guia_Usuario_Aplica int NULL,
    Guia_Fecha_Imprime datetime NULL,
    Guia_Usuario_Imprime int NULL,
    Guia_Fecha_Liquida datetime NULL,
    Guia_Usuario_Liquida int NULL,
    Guia_Total_Peso_Cobro float NULL,
    Guia_Total_Peso_NoCobro float NULL,
    Guia_Total_Volumen_Cobro float NULL,
    Guia_Total_Volumen_NoCobro float NULL
)
GO
-- Inv_Guia_Transportista_Detalle: first read at TGuiaClienteEncabezado.vb.
CREATE TABLE Inv_Guia_Transportista_Detalle (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Guia_Id bigint NULL,
    Detalle_Guia_Cliente bigint NULL,
    Detalle_Id int NULL,
    Detalle_Bulto_General float NULL,
    Detalle_Bulto_Fragil float NULL,
    Cliente_Id int NULL,
    Cliente_Nombre varchar(200) NULL,
    Cliente_Ruta varchar(200) NULL,
    Guia_Estado varchar(200) NULL,
    Guia_Fecha_Crea datetime NULL,
    Guia_Total_Cobro float NULL,
    Guia_Total_NoCobro float NULL,
    Guia_Total_Peso_Cobro float NULL,
    Guia_Total_Peso_NoCobro float NULL,
    Guia_Total_Volumen_Cobro float NULL,
    Guia_Total_Volumen_NoCobro float NULL
)
GO
-- Inv_Guia_Transportista_Encabezado: first read at TGuiaClienteEncabezado.vb.
CREATE TABLE Inv_Guia_Transportista_Encabezado (
    Guia_Estado varchar(200) NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Guia_Id bigint NULL,
    Camion_Id int NULL,
    Chofer_Id int NULL,
    Guia_Fecha_Salida datetime NULL,
    Guia_Fecha_Ingreso datetime NULL,
    Guia_Observacion varchar(200) NULL,
    Guia_Fecha_Crea datetime NULL,
    Guia_Usuario_Crea int NULL,
    Guia_Fecha_Modifica datetime NULL,
    Guia_Usuario_Modifica int NULL,
    Guia_Fecha_Aplica datetime NULL,
    Guia_Usuario_Aplica int NULL,
    Guia_Fecha_Imprime datetime NULL,
    Guia_Usuario_Imprime int NULL,
    Guia_Fecha_DesAplica datetime NULL,
    Guia_Usuario_DesAplica int NULL,
    Guia_Fecha_Liquida datetime NULL,
    Guia_Usuario_Liquida int NULL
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
    Detalle_Modifica_Precio float NULL,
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
    Usuario_Crea varchar(200) NULL,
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
    Detalle_Costo_Unitario_Ant int NULL,
    Detalle_Costo_Bruto_Anterior int NULL,
    Detalle_Estado varchar(200) NULL,
    Detalle_Costo_Unitario_Dolar money NULL,
    Detalle_Costo_Unitario_Ant_Dolar int NULL,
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
    Detalle_Despachado varchar(200) NULL,
    Detalle_Despachado_Consig varchar(200) NULL,
    Detalle_Despachado_Firme varchar(200) NULL,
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
    Detalle_Rotacion_EnDias varchar(200) NULL,
    Detalle_Minimo_Existencia float NULL,
    Detalle_Maximo_Existencia float NULL,
    Detalle_Cantidad_Minima float NULL,
    Detalle_Cant_Transito float NULL,
    Detalle_Factor_Unitario int NULL,
    Detalle_Comprometido float NULL,
    Detalle_Demanda float NULL,
    Detalle_Pedido_Esp float NULL,
    AxC_Rotacion_Dias varchar(200) NULL,
    AxC_Rotacion_Maximo float NULL,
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
    CC_id int NULL
)
GO
-- PV_Servicio_Impuesto: first read at TFacturaInv.5.vb.
CREATE TABLE PV_Servicio_Impuesto (
    Impuesto_Id int NULL,
    Emp_Id int NULL,
    Servicio_Id varchar(200) NULL,
    SI_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    Impuesto_Nombre varchar(200) NULL
)
GO
-- Recibo_Forma_Pago: first read at TDepositoRetiro.vb.
CREATE TABLE Recibo_Forma_Pago (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Recibo_Id int NULL,
    Pago_Id int NULL,
    Pago_Numero varchar(200) NULL,
    Pago_Fecha datetime NULL,
    Pago_Descripcion varchar(200) NULL,
    Banco_Id int NULL,
    Pago_Total float NULL,
    Pago_Total_Moneda money NULL,
    Pago_Total_Tipo_Cambio money NULL,
    Moneda_Id int NULL,
    Tipo_Id int NULL,
    Pago_Aprovacion varchar(200) NULL,
    MonederoTarj_Id varchar(200) NULL,
    Tarjeta_id int NULL,
    Pago_Suc_Ref int NULL,
    Pago_Caj_Ref int NULL,
    Pago_Fac_Ref int NULL,
    Cierre_Id int NULL,
    Autorizador_Id int NULL
)
GO
-- Tarjeta: first read at TDepositoRetiro.vb.
CREATE TABLE Tarjeta (
    Tarjeta_Nombre varchar(200) NULL,
    Emp_Id int NULL,
    Tarjeta_Id int NULL,
    Tarjeta_Activa bit NULL,
    Tarjeta_Fec_Actualizacion datetime NULL,
    Codigo_Interfaz varchar(200) NULL,
    Tarjeta_Porcentaje float NULL,
    Articulo_Id varchar(50) NULL,
    Articulo_Nombre varchar(200) NULL,
    Prov_Id int NULL,
    Prov_Nombre varchar(200) NULL,
    Categoria_Id int NULL,
    Categoria_Nombre varchar(200) NULL,
    Depto_Id int NULL,
    Depto_Nombre varchar(200) NULL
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
-- Ticket_Detalle_Servicio_Impuesto: first read at TFacturaInv.vb.
CREATE TABLE Ticket_Detalle_Servicio_Impuesto (
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Servicio_id int NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Monto float NULL,
    Impuesto_Porc_Original float NULL,
    Impuesto_Porc_Exoneracion float NULL
)
GO
-- Tipo_Mov_Inventario: first read at TMovimiento.8.vb.
CREATE TABLE Tipo_Mov_Inventario (
    Tipo_Suma_Inventario bit NULL,
    Emp_Id int NULL,
    Tipo_Id int NULL,
    Tipo_Mov_Merma bit NULL,
    Tipo_Nombre varchar(200) NULL,
    Tipo_Tipo_Movimiento int NULL,
    Tipo_Estadistica bit NULL,
    Tipo_InterBodega bit NULL,
    Tipo_Fec_Actualizacion datetime NULL,
    Tipo_Activo bit NULL
)
GO
-- Tipo_Presentacion: first read at TConteoProducto.vb.
CREATE TABLE Tipo_Presentacion (
    Tipo_Presentacion_Id int NULL,
    Tipo_Presentacion_Nombre varchar(200) NULL,
    Emp_id int NULL
)
GO
-- Unidad: first read at TOrdenExterior.6.vb.
CREATE TABLE Unidad (
    Emp_Id int NULL,
    Unidad_Id int NULL,
    Unidad_Nombre varchar(200) NULL,
    Unidad_Tipo varchar(200) NULL,
    Unidad_Default bit NULL,
    Unidad_Simbolo varchar(200) NULL,
    Unidad_Fec_Actualizacion datetime NULL
)
GO
