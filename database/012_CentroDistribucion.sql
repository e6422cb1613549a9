-- Part 012 (CentroDistribucion): the CEDI dispatch headers and lines, their lots, the preparation
-- history the handheld writes (TDespachoTiempo) and the transport guides (TGuia).
-- Columns as TDespacho (ListKey, Record_Load, ListarDetalle, ListarDetalleLotes, LlenarConteosEntrada),
-- TDespachoTiempo and TGuia read and write them.

CREATE TABLE Inv_Despacho_Encabezado (
    Desp_Facturado bit NULL, Desp_Transporte_Fecha datetime NULL, Consecutivo int NULL, Desp_Tiempo_Preparacion int NULL, Prov_Distribuye bit NULL, Desp_Transporte bit NULL, Asiento_Id int NULL, Desp_Fecha_Conteo datetime NULL,
    Emp_Id int NOT NULL,
    CEDI_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Pedido_Id bigint NOT NULL,
    SubPedido_Id bigint NOT NULL,
    Bodega_CEDI int NULL,
    Guia_id int NULL,
    Cliente_Id bigint NULL,
    Desp_Tipo int NULL,
    Desp_Subtotal float NULL,
    Desp_Descuento float NULL,
    Desp_Impuesto float NULL,
    Desp_Total float NULL,
    Desp_Precio_Total float NULL,
    Desp_Comentario varchar(255) NULL,
    Desp_Estado varchar(2) NULL,
    Desp_Original_Lineas int NULL,
    Desp_Original_Cantidad float NULL,
    Desp_Despachado_Lineas int NULL,
    Desp_Despachado_Cantidad float NULL,
    Desp_Fecha_Prepara datetime NULL,
    Desp_Usuario_Prepara int NULL,
    Desp_Fecha_Auditoria datetime NULL,
    Desp_Usuario_Auditoria int NULL,
    Desp_Fecha_Aplicado datetime NULL,
    Desp_Usuario_Aplica int NULL,
    Desp_Fecha_Transporte datetime NULL,
    Desp_Fecha_Recibido datetime NULL,
    Desp_Fecha_Anulado datetime NULL,
    Desp_Usuario_Anula int NULL,
    Desp_Fecha_Activado datetime NULL,
    Desp_Usuario_Activa int NULL,
    Desp_Impreso bit NULL,
    Desp_Impreso_Fecha datetime NULL,
    Desp_Usuario_Despacha int NULL,
    Desp_Estado_Despacho varchar(2) NULL,
    Desp_Usuario_Conteo int NULL,
    Desp_Fecha_Fin_Preparado datetime NULL,
    Desp_Peso float NULL,
    Desp_Volumen float NULL,
    Desp_Factura_Directo bit NULL,
    PRIMARY KEY (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id)
)
GO

CREATE TABLE Inv_Despacho_Detalle (
    Detalle_Comprometido float NULL, Consecutivo int NULL, detalle_Cantidad_Picking int NULL, Detalle_Cantidad_Picking_Cero float NULL, Bodega_CEDI int NULL,
    Emp_Id int NOT NULL,
    CEDI_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Pedido_Id bigint NOT NULL,
    SubPedido_Id bigint NOT NULL,
    Detalle_Id int NOT NULL,
    Articulo_Id varchar(50) NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Bulto int NULL,
    Detalle_Cantidad_Pedida float NULL,
    Detalle_Cantidad_Auditada float NULL,
    Detalle_Costo_Bruto_Ped float NULL,
    Detalle_Descuento_Ped float NULL,
    Detalle_Impuesto_Ped float NULL,
    Detalle_Costo_Neto_Ped float NULL,
    Detalle_Precio_Ped float NULL,
    Detalle_Costo_Bruto_Desp float NULL,
    Detalle_Descuento_Desp float NULL,
    Detalle_Impuesto_Desp float NULL,
    Detalle_Costo_Neto_Desp float NULL,
    Detalle_Precio_Desp float NULL,
    Detalle_Estado varchar(2) NULL,
    PRIMARY KEY (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id, Detalle_Id)
)
GO

CREATE TABLE Inv_Despacho_Detalle_Lote (
    Emp_Id int NOT NULL,
    CEDI_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Pedido_Id bigint NOT NULL,
    SubPedido_Id bigint NOT NULL,
    Detalle_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Lote_Numero varchar(50) NOT NULL,
    Lote_Cantidad float NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Usuario_Id int NULL,
    Detalle_Existente bit NULL,
    Fecha_Actualizacion datetime NULL
)
GO

CREATE TABLE Inv_Despacho_Tiempo (
    Consecutivo bigint NULL,
    Emp_Id int NOT NULL,
    CEDI_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Pedido_Id bigint NOT NULL,
    SubPedido_Id bigint NOT NULL,
    Detalle_Id int NOT NULL,
    Detalle_Usuario_Id int NULL,
    Detalle_Estado varchar(2) NULL,
    Detalle_Fecha datetime NULL,
    PRIMARY KEY (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id, Detalle_Id)
)
GO

CREATE TABLE INV_Conteo_Entrada_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Conteo_Id int NOT NULL,
    Conteo_Tipo int NULL,
    Conteo_Documento bigint NULL,
    Conteo_Estado varchar(2) NULL,
    Documento_Aplica_Conteo int NULL,
    Conteo_Fecha datetime NULL,
    Conteo_Usuario_Crea int NULL,
    Conteo_Fecha_Aplica datetime NULL,
    Conteo_Usuario_Aplica int NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Conteo_Id)
)
GO

CREATE TABLE Inv_Guia_Encabezado (
    Emp_Id int NOT NULL,
    Guia_Id int NOT NULL,
    Camion_Id int NULL,
    Ruta_Id int NULL,
    Chofer_Id int NULL,
    Suc_Id int NULL,
    Suc_Origen int NULL,
    Guia_Marchamo varchar(100) NULL,
    Guia_Observaciones varchar(255) NULL,
    Guia_Estado varchar(2) NULL,
    Guia_Fec_Crea datetime NULL,
    Guia_Usuario_Crea int NULL,
    Guia_Fec_Aplicada datetime NULL,
    Guia_Usuario_Aplica int NULL,
    PRIMARY KEY (Emp_Id, Guia_Id)
)
GO

CREATE TABLE Inv_Guia_Detalle (
    Emp_Id int NOT NULL,
    Guia_Id int NOT NULL,
    Detalle_id int NOT NULL,
    CEDI_Id int NULL,
    Suc_Id int NULL,
    Tipo_id varchar(3) NULL,
    Documento_Id bigint NULL,
    SubDocumento_Id bigint NULL,
    Documento_Bultos int NULL,
    Ruta_Orden bigint NULL,
    Cliente_Id bigint NULL,
    Estado varchar(2) NULL,
    PRIMARY KEY (Emp_Id, Guia_Id, Detalle_id)
)
GO

-- Lot columns TDespacho.ListarDetalleLotes reads from the article record.
ALTER TABLE Articulo_Info ADD Articulo_Vence bit NULL
GO
ALTER TABLE Articulo_Info ADD Articulo_Dias_Vence int NULL
GO
ALTER TABLE Articulo_Info ADD Articulo_Aplica_Lote bit NULL
GO

-- Part 012: the invoicing queue, generated invoices, distribution detail, guide returns, routes and
-- the pre-invoice detail tables TDespacho, TDistribucion, TGuia and TPrefacProforma read and write.
CREATE TABLE INV_Cola_Despacho_Fact (
    Cola_Fec_Inserta datetime NULL,
    Emp_id int NULL,
    CEDI_id int NULL,
    Suc_id int NULL,
    Pedido_Id int NULL,
    Pedido_Tipo int NULL,
    Prefactura_id bigint NULL,
    Cliente_id int NULL,
    Cola_TipoDoc int NULL,
    Cola_Estado int NULL,
    Consecutivo int NULL,
    Cola_SubDoc int NULL
)
GO
CREATE TABLE Inv_Dist_Detalle_Art (
    Articulo_Id varchar(255) NULL,
    Emp_Id int NULL,
    Suc_id int NULL,
    Dist_id bigint NULL,
    Detalle_Cantidad_Dist float NULL,
    Detalle_Cantidad float NULL
)
GO
CREATE TABLE Inv_Dist_Detalle_Ped (
    Destino int NULL,
    Articulo_Id varchar(255) NULL,
    Detalle_Cantidad float NULL,
    Detalle_Existencia float NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Dist_id bigint NULL,
    Tipo smallint NULL,
    Detalle_PVD float NULL,
    Boleta_Id int NULL,
    Bodega_Id int NULL
)
GO
CREATE TABLE Inv_Factura_Generadas_Despacho (
    Tipo_id int NULL,
    Caja_id int NULL,
    Factura_id bigint NULL,
    Factura_Fecha datetime NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Suc_id_Pedido int NULL,
    Pedido_id bigint NULL,
    PreFactura_id bigint NULL
)
GO
CREATE TABLE Inv_Factura_Generadas_Histo (
    Tipo_id int NULL,
    Caja_id int NULL,
    Factura_id bigint NULL,
    Factura_Fecha datetime NULL,
    Emp_id int NULL,
    Suc_id int NULL
)
GO
CREATE TABLE Inv_Guia_Devolucion (
    Cantidad_Devuelta float NULL,
    CEDI_id int NULL,
    Suc_id int NULL,
    Pedido_id int NULL,
    SubPedido_Id bigint NULL,
    Emp_id int NULL,
    Guia_id int NULL,
    Articulo_id varchar(255) NULL
)
GO
CREATE TABLE Inv_Guia_Devolucion_Lote (
    Emp_id int NULL,
    Guia_id int NULL,
    Cedi_id int NULL,
    Suc_id int NULL,
    Pedido_id int NULL,
    SubPedido_id bigint NULL,
    Articulo_id varchar(255) NULL,
    Lote_Numero varchar(255) NULL,
    Cantidad_Devuelta float NULL,
    Lote_Vence bit NULL,
    Lote_Fecha_Vencimiento datetime NULL,
    Detalle_Id int NULL,
    Usuario_Id int NULL,
    Usuario_Id_Autoriza int NULL
)
GO
CREATE TABLE INV_Ruta_Cliente (
    Ruta_Orden bigint NULL,
    Emp_Id int NULL,
    Cliente_Id bigint NULL,
    Ruta_Id int NULL,
    Ruta_Default bit NULL,
    Ruta_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE PV_Prefactura_Detalle_Bono (
    Detalle_Cant_Facturado float NULL,
    Bonificacion_id int NULL,
    Articulo_bono varchar(255) NULL,
    Detalle_Cant_bono float NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    PreFactura_id bigint NULL,
    Articulo_id varchar(255) NULL
)
GO
CREATE TABLE PV_Prefactura_Detalle_Descuento (
    Descuento_Id int NULL,
    Descuento_Nombre varchar(255) NULL,
    Descuento_Monto float NULL,
    Descuento_Porcentaje float NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    PreFactura_id bigint NULL,
    Articulo_id varchar(255) NULL
)
GO
CREATE TABLE PV_Prefactura_Detalle_Gasto_Articulo (
    Articulo_Id varchar(255) NULL,
    Detalle_Cantidad float NULL,
    Detalle_Precio_Unitario decimal(18,4) NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Impuesto_Monto float NULL,
    Detalle_Total float NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Prefactura_Id bigint NULL,
    Gasto_Id int NULL
)
GO
CREATE TABLE PV_Prefactura_Detalle_Impuestos (
    Articulo_Id varchar(255) NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Emp_Id int NULL,
    Suc_id int NULL,
    Prefactura_Id bigint NULL,
    Impuesto_Porc_Original float NULL,
    Impuesto_Porc_Exoneracion float NULL
)
GO
CREATE TABLE PV_Prefactura_Detalle_Promocion (
    Promocion_Tipo int NULL,
    Promocion_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Precio int NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    PreFactura_id bigint NULL,
    Articulo_id varchar(255) NULL
)
GO
CREATE TABLE PV_Prefactura_Detalle_Servicio (
    Detalle_Total float NULL,
    Emp_Id int NULL,
    Suc_id int NULL,
    Prefactura_Id bigint NULL,
    Servicio_Id int NULL,
    Detalle_Monto float NULL,
    Detalle_Impuesto float NULL
)
GO
CREATE TABLE PV_Prefactura_Gasto (
    Gasto_Id int NULL,
    Gasto_Valor float NULL,
    Gasto_Monto float NULL,
    Gasto_Impuesto float NULL,
    Gasto_Total float NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    PreFactura_id bigint NULL,
    Articulo_id varchar(255) NULL
)
GO
CREATE TABLE PV_Prefactura_Patrocinador (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Prefactura_Id bigint NULL,
    Detalle_Id int NULL,
    Promocion_Id int NULL,
    Promocion_Cant_Cupones float NULL,
    Promocion_Cant_Patrocinadores float NULL,
    Promocion_Limite_Cupones varchar(255) NULL,
    Promocion_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Pv_Prefactura_Web (
    Cantidad float NULL,
    Fecha_Actualizacion datetime NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Usuario_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Cliente_Id int NULL,
    Fecha_Inicio datetime NULL
)
GO
CREATE TABLE Pv_Prefactura_Web_Bitacora (
    Emp_id int NULL,
    Suc_Id int NULL,
    Usuario_Id int NULL,
    Vendedor_Id int NULL,
    Cliente_Id int NULL,
    Cliente_Nombre varchar(255) NULL,
    Fecha_Inicia datetime NULL,
    Fecha_Finaliza datetime NULL,
    Prefactura_Id int NULL,
    Comentario varchar(255) NULL
)
GO
CREATE TABLE PV_Proforma_Encabezado (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Proforma_Id int NULL,
    Cliente_Id int NULL,
    Vendedor_Id int NULL,
    Proforma_Fecha datetime NULL,
    Proforma_Fecha_Vencimiento datetime NULL,
    Proforma_Observacion varchar(255) NULL,
    Proforma_Articulos float NULL,
    Proforma_Costo float NULL,
    Proforma_Subtotal float NULL,
    Proforma_Descuento float NULL,
    Proforma_Gasto float NULL,
    Proforma_Impuesto float NULL,
    Proforma_Total float NULL,
    Proforma_Estado varchar(255) NULL,
    Proforma_Fecha_Aplica datetime NULL,
    Proforma_Usuario_Aplica int NULL,
    Prefactura_Id int NULL,
    Proforma_Credito int NULL
)
GO
CREATE TABLE Sucursal_x_Cedi (
    Emp_Id int NULL,
    Cedi_Id int NULL,
    Suc_Id int NULL,
    Cliente_Id int NULL,
    Cadena_Id int NULL,
    SxC_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Taller_Reparacion (
    Caja_Id int NULL,
    Factura_id bigint NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Prefactura_Id bigint NULL,
    Taller_Id int NULL,
    Reparacion_Id bigint NULL,
    Cliente_Nombre varchar(255) NULL,
    Articulo_Id varchar(255) NULL,
    Articulo_Nombre varchar(255) NULL,
    Articulo_Serie varchar(255) NULL,
    Articulo_Modelo varchar(255) NULL,
    Reparacion_Fecha datetime NULL,
    Cliente_Id int NULL,
    Reparacion_Estado int NULL,
    Reparacion_Posicion_X int NULL,
    Reparacion_Descuento float NULL,
    Reparacion_Fecha_Despacho datetime NULL,
    Reparacion_Posicion_Y int NULL,
    Reparacion_Posicion_Z int NULL,
    Articulo_Garantia bit NULL,
    Articulo_Vendido bit NULL,
    Reparacion_Fecha_Reparado datetime NULL,
    Reparacion_Servicio float NULL,
    Reparacion_Fecha_Inicio datetime NULL,
    Reparacion_Subtotal_Gravado float NULL,
    Articulo_Fecha_Venta datetime NULL,
    Reparacion_Costo float NULL,
    Reparacion_Subtotal_Exento float NULL,
    Reparacion_Repuesto_Aplicado varchar(255) NULL,
    Tecnico_Id int NULL,
    Reparacion_Impuesto float NULL,
    Articulo_Catalogo varchar(255) NULL,
    Reparacion_Fec_Actualizacion datetime NULL,
    Reparacion_Fecha_Entrega datetime NULL,
    Articulo_Fecha_FinGarantia datetime NULL,
    Reparacion_Fecha_Aplicado datetime NULL,
    Reparacion_Total float NULL,
    Reparacion_Fecha_Contacto datetime NULL,
    Usuario_Id int NULL
)
GO
