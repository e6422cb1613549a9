-- Part 012 (CentroDistribucion): the CEDI dispatch headers and lines, their lots, the preparation
-- history the handheld writes (TDespachoTiempo) and the transport guides (TGuia).
-- Columns as TDespacho (ListKey, Record_Load, ListarDetalle, ListarDetalleLotes, LlenarConteosEntrada),
-- TDespachoTiempo and TGuia read and write them.

CREATE TABLE Inv_Despacho_Encabezado (
    Desp_Facturado bit NULL,
    Desp_Transporte_Fecha datetime NULL,
    Consecutivo int NULL,
    Desp_Tiempo_Preparacion int NULL,
    Prov_Distribuye bit NULL,
    Desp_Transporte bit NULL,
    Asiento_Id int NOT NULL DEFAULT 0,
    Desp_Fecha_Conteo datetime NULL,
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
    Detalle_Comprometido float NULL,
    Consecutivo int NULL,
    detalle_Cantidad_Picking int NULL,
    Detalle_Cantidad_Picking_Cero float NULL,
    Bodega_CEDI int NULL,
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
    Consecutivo bigint NULL DEFAULT 0,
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
    Consecutivo bigint IDENTITY(1,1) NOT NULL,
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
    Articulo_id varchar(255) NULL,
    Detalle_Id int NULL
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
    Articulo_id varchar(255) NULL,
    Detalle_Id int NULL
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
    Gasto_Id int NULL,
    Detalle_Id int NULL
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
    Impuesto_Porc_Exoneracion float NULL,
    Detalle_Id int NULL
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
    Articulo_id varchar(255) NULL,
    Detalle_Id int NULL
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
    Articulo_id varchar(255) NULL,
    Detalle_Id int NULL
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
    Proforma_Credito int NULL,
    Usuario_Id int NULL,
    Proforma_Cliente varchar(255) NULL,
    Proforma_Cliente_Ruta int NULL,
    Proforma_Nota_Encabezado varchar(500) NULL,
    Proforma_Nota_Pie varchar(500) NULL,
    Proforma_Exento float NULL,
    Proforma_Gravado float NULL,
    Proforma_Costo_Bonificacion float NULL,
    Proforma_Transporte bit NULL,
    Proforma_Transporte_Fecha datetime NULL,
    Taller_Id int NULL,
    Reparacion_Id bigint NULL,
    Identificacion_Id varchar(50) NULL,
    Identificacion_Nombre varchar(255) NULL,
    Identificacion_Direccion varchar(500) NULL,
    Proforma_TipoDoc int NULL,
    Proforma_SubTipoDoc int NULL,
    Proforma_Exonera_Tipo varchar(255) NULL,
    Proforma_Exonera_NumDoc varchar(255) NULL,
    Proforma_Exonera_Nombre varchar(255) NULL,
    Proforma_Exonera_Fecha datetime NULL,
    Proforma_Exonera_Porcentaje float NULL
)
GO
-- The quote's lines and what hangs from them (012 TPrefacProforma, Tipo Proforma): twins of the
-- PV_Prefactura_Detalle* tables, keyed by Proforma_Id; services keep the Prefactura_Id column the
-- code writes and reads for both kinds.
CREATE TABLE PV_Proforma_Detalle (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Proforma_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Cantidad float NULL,
    Detalle_Costo_Unitario float NULL,
    Detalle_Precio_Unitario money NULL,
    Detalle_Descuento_Monto float NULL,
    Detalle_Descuento_Porc float NULL,
    Detalle_Gasto_Monto float NULL,
    Detalle_Impuesto_Monto float NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Total float NULL,
    Detalle_Costo_Unitario_Dolar money NULL,
    Detalle_Tipo_Cambio money NULL,
    Detalle_Tipo_Linea varchar(200) NULL,
    Detalle_Articulo_Principal varchar(50) NULL,
    Detalle_Porc_Precio_Sug float NULL,
    Detalle_Factor_Unidades float NULL,
    Detalle_Precio_Original money NULL
)
GO
CREATE TABLE PV_Proforma_Detalle_Bono (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Proforma_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Detalle_Cant_Facturado float NULL,
    Bonificacion_id int NULL,
    Articulo_bono varchar(255) NULL,
    Detalle_Cant_bono float NULL
)
GO
CREATE TABLE PV_Proforma_Detalle_Descuento (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Proforma_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Descuento_Id int NULL,
    Descuento_Nombre varchar(255) NULL,
    Descuento_Monto float NULL,
    Descuento_Porcentaje float NULL
)
GO
CREATE TABLE PV_Proforma_Detalle_Gasto_Articulo (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Proforma_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Gasto_Id int NULL,
    Detalle_Cantidad float NULL,
    Detalle_Precio_Unitario decimal(18,4) NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Impuesto_Monto float NULL,
    Detalle_Total float NULL
)
GO
CREATE TABLE PV_Proforma_Detalle_Impuestos (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Proforma_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Porc_Original float NULL,
    Impuesto_Porc_Exoneracion float NULL
)
GO
CREATE TABLE PV_Proforma_Detalle_Promocion (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Proforma_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Promocion_Tipo int NULL,
    Promocion_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Precio int NULL
)
GO
CREATE TABLE PV_Proforma_Detalle_Servicio (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Prefactura_Id bigint NULL,
    Servicio_Id int NULL,
    Detalle_Monto float NULL,
    Detalle_Impuesto float NULL,
    Detalle_Total float NULL
)
GO
CREATE TABLE PV_Proforma_Detalle_Servicio_Impuesto (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Prefactura_Id bigint NULL,
    Servicio_Id int NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Monto float NULL,
    Impuesto_Porc_Original float NULL,
    Impuesto_Porc_Exoneracion float NULL
)
GO
CREATE TABLE PV_Proforma_Gasto (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Proforma_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Gasto_Id int NULL,
    Gasto_Valor float NULL,
    Gasto_Monto float NULL,
    Gasto_Impuesto float NULL,
    Gasto_Total float NULL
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
    Caja_Id int NULL DEFAULT 0,
    Factura_id bigint NULL DEFAULT 0,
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
    Reparacion_Posicion_X int NULL DEFAULT 0,
    Reparacion_Descuento float NULL DEFAULT 0,
    Reparacion_Fecha_Despacho datetime NULL DEFAULT '19000101',
    Reparacion_Posicion_Y int NULL DEFAULT 0,
    Reparacion_Posicion_Z int NULL DEFAULT 0,
    Articulo_Garantia bit NULL,
    Articulo_Vendido bit NULL,
    Reparacion_Fecha_Reparado datetime NULL DEFAULT '19000101',
    Reparacion_Servicio float NULL DEFAULT 0,
    Reparacion_Fecha_Inicio datetime NULL DEFAULT '19000101',
    Reparacion_Subtotal_Gravado float NULL DEFAULT 0,
    Articulo_Fecha_Venta datetime NULL DEFAULT '19000101',
    Reparacion_Costo float NULL DEFAULT 0,
    Reparacion_Subtotal_Exento float NULL DEFAULT 0,
    Reparacion_Repuesto_Aplicado varchar(255) NULL DEFAULT '0',
    Tecnico_Id int NULL,
    Reparacion_Impuesto float NULL DEFAULT 0,
    Articulo_Catalogo varchar(255) NULL,
    Reparacion_Fec_Actualizacion datetime NULL,
    Reparacion_Fecha_Entrega datetime NULL DEFAULT '19000101',
    Articulo_Fecha_FinGarantia datetime NULL DEFAULT '19000101',
    Reparacion_Fecha_Aplicado datetime NULL DEFAULT '19000101',
    Reparacion_Total float NULL DEFAULT 0,
    Reparacion_Fecha_Contacto datetime NULL DEFAULT '19000101',
    Usuario_Id int NULL
)
GO

-- Procedures of part 012, worked out from their callers (TDespacho, TDespachoTiempo, TGuia,
-- TPrefacProforma, TDistribucion). Dispatch states: PR prepared, AU audited, AP applied (out of the
-- CEDI, in transit to the branch: Articulo_x_Compra.AxC_Transito), CA loaded on a guide, TR on the
-- road (guide applied), NO not dispatched. The quantity dispatched is the audited one once audited.

-- TDespacho.List: the CEDI monitor, dispatches of the CEDI prepared in the period (both dates whole
-- days; 1900-01-01, as the handheld sends them, leaves that end open), optionally of one state,
-- customer and preparer.
CREATE PROCEDURE dbo.Inv_Despacho_List @Emp_Id int, @CEDI_Id int, @Fecha_Desde datetime, @Fecha_Hasta datetime,
    @Estado varchar(2) = NULL, @Cliente_Id bigint = NULL, @Usuario_Id int = NULL
AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Emp_Id, A.CEDI_Id, A.Suc_Id, S.Suc_Nombre, A.Pedido_Id, A.SubPedido_Id, A.Bodega_CEDI, A.Guia_id,
           A.Cliente_Id, A.Desp_Tipo, A.Desp_Estado, A.Desp_Estado_Despacho, A.Desp_Original_Lineas,
           A.Desp_Original_Cantidad, A.Desp_Despachado_Lineas, A.Desp_Despachado_Cantidad, A.Desp_Total,
           A.Desp_Fecha_Prepara, A.Desp_Fecha_Auditoria, A.Desp_Fecha_Aplicado, A.Desp_Impreso,
           A.Desp_Usuario_Despacha, A.Desp_Comentario, ISNULL(C.Cliente_Nombre, '') AS Cliente_Nombre
    FROM Inv_Despacho_Encabezado A
    LEFT JOIN Sucursal S ON S.Emp_Id = A.Emp_Id AND S.Suc_Id = A.Suc_Id
    LEFT JOIN Cliente C ON C.Emp_Id = A.Emp_Id AND C.Cliente_Id = A.Cliente_Id
    WHERE A.Emp_Id = @Emp_Id AND A.CEDI_Id = @CEDI_Id
      AND (@Fecha_Desde <= '19000101' OR A.Desp_Fecha_Prepara >= @Fecha_Desde)
      AND (@Fecha_Hasta <= '19000101' OR A.Desp_Fecha_Prepara < DATEADD(day, 1, @Fecha_Hasta))
      AND (@Estado IS NULL OR @Estado = '' OR A.Desp_Estado = @Estado)
      AND (@Cliente_Id IS NULL OR @Cliente_Id = 0 OR A.Cliente_Id = @Cliente_Id)
      AND (@Usuario_Id IS NULL OR @Usuario_Id = 0 OR A.Desp_Usuario_Despacha = @Usuario_Id)
    ORDER BY A.Suc_Id, A.Pedido_Id, A.SubPedido_Id
END
GO

-- TDespacho.Imprimir: the print rows of one dispatch, one per line.
CREATE PROCEDURE dbo.INV_Despacho_IMP @Emp_Id int, @CEDI_Id int, @Suc_Id int, @Pedido_Id bigint, @SubPedido_Id bigint
AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Emp_Id, A.CEDI_Id, C.Suc_Nombre AS CEDI_Nombre, A.Suc_Id, S.Suc_Nombre, A.Pedido_Id, A.SubPedido_Id,
           A.Guia_id, A.Cliente_Id, A.Desp_Estado, A.Desp_Fecha_Prepara, A.Desp_Fecha_Aplicado, A.Desp_Comentario,
           D.Detalle_Id, D.Articulo_Id, R.Articulo_Nombre, D.Detalle_Bulto, D.Detalle_Cantidad_Pedida,
           D.Detalle_Cantidad_Auditada, D.Detalle_Costo_Neto_Desp, D.Detalle_Precio_Desp, A.Desp_Total
    FROM Inv_Despacho_Encabezado A
    JOIN Inv_Despacho_Detalle D ON D.Emp_Id = A.Emp_Id AND D.CEDI_Id = A.CEDI_Id AND D.Suc_Id = A.Suc_Id
         AND D.Pedido_Id = A.Pedido_Id AND D.SubPedido_Id = A.SubPedido_Id
    LEFT JOIN Articulo R ON R.Emp_Id = D.Emp_Id AND R.Articulo_Id = D.Articulo_Id
    LEFT JOIN Sucursal S ON S.Emp_Id = A.Emp_Id AND S.Suc_Id = A.Suc_Id
    LEFT JOIN Sucursal C ON C.Emp_Id = A.Emp_Id AND C.Suc_Id = A.CEDI_Id
    WHERE A.Emp_Id = @Emp_Id AND A.CEDI_Id = @CEDI_Id AND A.Suc_Id = @Suc_Id AND A.Pedido_Id = @Pedido_Id
      AND A.SubPedido_Id = @SubPedido_Id
    ORDER BY D.Detalle_Id
END
GO

-- TDespacho (automatic printing): the print rows of a dispatch for a printer; the dispatch is marked
-- printed, so it leaves the queue of the ones still to print.
CREATE PROCEDURE dbo.INV_Despacho_IMP_CEDI @Emp_Id int, @CEDI_Id int, @Suc_Id int, @Pedido_Id bigint, @SubPedido_Id bigint,
    @Impresor_Id int
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Inv_Despacho_Encabezado SET Desp_Impreso = 1, Desp_Impreso_Fecha = GETDATE()
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND SubPedido_Id = @SubPedido_Id
    EXEC dbo.INV_Despacho_IMP @Emp_Id, @CEDI_Id, @Suc_Id, @Pedido_Id, @SubPedido_Id
END
GO

-- TDespacho.Activar: a dispatch marked not dispatched (NO) goes back to prepared and commits its requested
-- quantities at the CEDI again (the reverse of INV_Despacho_SubPed_NoDesp's release; applying it releases them).
CREATE PROCEDURE dbo.INV_Despacho_SubPed_Activar @Emp_Id int, @CEDI_Id int, @Suc_Id int, @Pedido_Id bigint, @SubPedido_Id bigint,
    @Usuario_Id int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Bodega int
    SELECT @Bodega = Bodega_CEDI FROM Inv_Despacho_Encabezado
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND SubPedido_Id = @SubPedido_Id
      AND Desp_Estado = 'NO'
    UPDATE Articulo_x_Bodega
    SET AxB_Comprometido = ISNULL(AxB_Comprometido, 0) + (SELECT SUM(D.Detalle_Cantidad_Pedida) FROM Inv_Despacho_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id
              AND D.SubPedido_Id = @SubPedido_Id AND D.Articulo_Id = Articulo_x_Bodega.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @CEDI_Id AND Bodega_Id = @Bodega
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Inv_Despacho_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id
            AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id AND D.SubPedido_Id = @SubPedido_Id)
    UPDATE Inv_Despacho_Encabezado
    SET Desp_Estado = 'PR', Desp_Fecha_Activado = GETDATE(), Desp_Usuario_Activa = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id
      AND SubPedido_Id = @SubPedido_Id AND Desp_Estado = 'NO'
    UPDATE Inv_Despacho_Detalle SET Detalle_Estado = 'PR'
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND SubPedido_Id = @SubPedido_Id
END
GO

-- TDespacho.Aplicar: the dispatch is applied; each article's dispatched quantity leaves the CEDI's
-- warehouse (which releases what the order committed there, Inv_Pedido_Aplicar) and goes into the branch's transit. Returns the credit notes (NC) held against the
-- dispatch's lines, the rows the caller sends to electronic invoicing.
CREATE PROCEDURE dbo.INV_Despacho_SubPed_Aplicar @Emp_Id int, @CEDI_Id int, @Suc_Id int, @Pedido_Id bigint, @SubPedido_Id bigint,
    @Usuario_Id int, @SubDoc_NC int, @Guid varchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Bodega int
    DECLARE @Estado varchar(2)
    SELECT @Bodega = Bodega_CEDI, @Estado = Desp_Estado FROM Inv_Despacho_Encabezado
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND SubPedido_Id = @SubPedido_Id
    IF @Estado IS NULL
        RETURN;
    IF @Estado IN ('AP', 'CA', 'TR', 'RE', 'NO')
        RETURN;
    UPDATE Inv_Despacho_Detalle
    SET Detalle_Cantidad_Auditada = CASE WHEN ISNULL(Detalle_Cantidad_Auditada, 0) = 0 AND ISNULL(Detalle_Estado, '') <> 'AU'
                                         THEN Detalle_Cantidad_Pedida ELSE Detalle_Cantidad_Auditada END,
        Detalle_Estado = 'AP'
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND SubPedido_Id = @SubPedido_Id
    INSERT INTO INV_Cola_Existencias (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Tipo_Operacion, Cola_Cantidad, Documento_Tipo, Documento_Id, Cola_Costo_Neto)
    SELECT Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, GETDATE(), 0, -(SELECT SUM(D.Detalle_Cantidad_Auditada) FROM Inv_Despacho_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id
              AND D.SubPedido_Id = @SubPedido_Id AND D.Articulo_Id = Articulo_x_Bodega.Articulo_Id), 'DES', @Pedido_Id,
            (SELECT S.AxS_Costo_Actual FROM Articulo_x_Sucursal S WHERE S.Emp_Id = Articulo_x_Bodega.Emp_Id AND S.Suc_Id = Articulo_x_Bodega.Suc_Id AND S.Articulo_Id = Articulo_x_Bodega.Articulo_Id)
    FROM Articulo_x_Bodega
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @CEDI_Id AND Bodega_Id = @Bodega
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Inv_Despacho_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id
            AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id AND D.SubPedido_Id = @SubPedido_Id)
    UPDATE Articulo_x_Bodega
    SET AxB_Comprometido = ISNULL(AxB_Comprometido, 0) - (SELECT SUM(D.Detalle_Cantidad_Pedida) FROM Inv_Despacho_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id
              AND D.SubPedido_Id = @SubPedido_Id AND D.Articulo_Id = Articulo_x_Bodega.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @CEDI_Id AND Bodega_Id = @Bodega
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Inv_Despacho_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id
            AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id AND D.SubPedido_Id = @SubPedido_Id)
    UPDATE Articulo_x_Compra
    SET AxC_Transito = ISNULL(AxC_Transito, 0) + (SELECT SUM(D.Detalle_Cantidad_Auditada) FROM Inv_Despacho_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id
              AND D.SubPedido_Id = @SubPedido_Id AND D.Articulo_Id = Articulo_x_Compra.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
      AND Bodega_Id = (SELECT MIN(X.Bodega_Id) FROM Articulo_x_Compra X WHERE X.Emp_Id = Articulo_x_Compra.Emp_Id
            AND X.Suc_Id = Articulo_x_Compra.Suc_Id AND X.Articulo_Id = Articulo_x_Compra.Articulo_Id)
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM Inv_Despacho_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id
            AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id AND D.SubPedido_Id = @SubPedido_Id)
    UPDATE Inv_Despacho_Encabezado
    SET Desp_Estado = 'AP', Desp_Fecha_Aplicado = GETDATE(), Desp_Usuario_Aplica = @Usuario_Id,
        Desp_Despachado_Lineas = (SELECT COUNT(*) FROM Inv_Despacho_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id
            AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id AND D.SubPedido_Id = @SubPedido_Id AND D.Detalle_Cantidad_Auditada > 0),
        Desp_Despachado_Cantidad = (SELECT ISNULL(SUM(D.Detalle_Cantidad_Auditada), 0) FROM Inv_Despacho_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id
              AND D.SubPedido_Id = @SubPedido_Id)
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND SubPedido_Id = @SubPedido_Id
    SELECT DISTINCT F.Emp_Id, F.TipoDoc_Id, F.Suc_Id, F.Caja_Id, F.Factura_Id, F.SubDoc_Tipo_Consecutivo
    FROM Inv_Despacho_Detalle D
    JOIN Factura_Encabezado F ON F.Emp_Id = D.Emp_Id AND F.Suc_Id = D.CEDI_Id AND F.Caja_Id = D.Caja_Id AND F.Factura_Id = D.Factura_Id
    WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id
      AND D.SubPedido_Id = @SubPedido_Id AND F.SubDoc_Tipo_Consecutivo = 'NC'
END
GO

-- TDespacho.NoDespacharDocumento: the dispatch is marked not dispatched; an applied one gives its
-- quantities back to the CEDI and takes them out of the branch's transit; one not yet applied releases what the
-- order committed at the CEDI (as INV_Despacho_SubPed_Aplicar does); it leaves its guide.
CREATE PROCEDURE dbo.INV_Despacho_SubPed_NoDesp @Emp_Id int, @CEDI_Id int, @Suc_Id int, @Pedido_Id bigint, @SubPedido_Id bigint,
    @Usuario_Id int, @Estado varchar(2), @Guia_Id int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Bodega int
    SELECT @Bodega = Bodega_CEDI FROM Inv_Despacho_Encabezado
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND SubPedido_Id = @SubPedido_Id
    IF @Estado IN ('AP', 'CA', 'TR')
    BEGIN
        UPDATE Articulo_x_Bodega
        SET AxB_Existencia = ISNULL(AxB_Existencia, 0) + (SELECT SUM(D.Detalle_Cantidad_Auditada) FROM Inv_Despacho_Detalle D
                WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id
                  AND D.SubPedido_Id = @SubPedido_Id AND D.Articulo_Id = Articulo_x_Bodega.Articulo_Id)
        WHERE Emp_Id = @Emp_Id AND Suc_Id = @CEDI_Id AND Bodega_Id = @Bodega
          AND Articulo_Id IN (SELECT D.Articulo_Id FROM Inv_Despacho_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id
                AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id AND D.SubPedido_Id = @SubPedido_Id)
        UPDATE Articulo_x_Compra
        SET AxC_Transito = ISNULL(AxC_Transito, 0) - (SELECT SUM(D.Detalle_Cantidad_Auditada) FROM Inv_Despacho_Detalle D
                WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id
                  AND D.SubPedido_Id = @SubPedido_Id AND D.Articulo_Id = Articulo_x_Compra.Articulo_Id)
        WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
          AND Bodega_Id = (SELECT MIN(X.Bodega_Id) FROM Articulo_x_Compra X WHERE X.Emp_Id = Articulo_x_Compra.Emp_Id
                AND X.Suc_Id = Articulo_x_Compra.Suc_Id AND X.Articulo_Id = Articulo_x_Compra.Articulo_Id)
          AND Articulo_Id IN (SELECT D.Articulo_Id FROM Inv_Despacho_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id
                AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id AND D.SubPedido_Id = @SubPedido_Id)
    END
    ELSE
        UPDATE Articulo_x_Bodega
        SET AxB_Comprometido = ISNULL(AxB_Comprometido, 0) - (SELECT SUM(D.Detalle_Cantidad_Pedida) FROM Inv_Despacho_Detalle D
                WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id
                  AND D.SubPedido_Id = @SubPedido_Id AND D.Articulo_Id = Articulo_x_Bodega.Articulo_Id)
        WHERE Emp_Id = @Emp_Id AND Suc_Id = @CEDI_Id AND Bodega_Id = @Bodega
          AND Articulo_Id IN (SELECT D.Articulo_Id FROM Inv_Despacho_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.CEDI_Id = @CEDI_Id
                AND D.Suc_Id = @Suc_Id AND D.Pedido_Id = @Pedido_Id AND D.SubPedido_Id = @SubPedido_Id)
    IF @Guia_Id > 0
        UPDATE Inv_Guia_Detalle SET Estado = 'N'
        WHERE Emp_Id = @Emp_Id AND Guia_Id = @Guia_Id AND Tipo_id = 'DES' AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id
          AND Documento_Id = @Pedido_Id AND SubDocumento_Id = @SubPedido_Id
    UPDATE Inv_Despacho_Detalle SET Detalle_Estado = 'NO'
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND SubPedido_Id = @SubPedido_Id
    UPDATE Inv_Despacho_Encabezado
    SET Desp_Estado = 'NO', Guia_id = 0, Desp_Fecha_Anulado = GETDATE(), Desp_Usuario_Anula = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND SubPedido_Id = @SubPedido_Id
END
GO

-- TDespachoTiempo (end of preparation): the preparation ends now; its time is the minutes since
-- the first start the handheld recorded.
CREATE PROCEDURE dbo.INV_Despacho_Fin_Estado @Emp_Id int, @CEDI_Id int, @Suc_Id int, @Pedido_Id bigint, @SubPedido_Id bigint
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Inicio datetime
    SELECT @Inicio = MIN(Detalle_Fecha) FROM Inv_Despacho_Tiempo
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id
      AND SubPedido_Id = @SubPedido_Id AND Detalle_Estado = 'IN'
    UPDATE Inv_Despacho_Encabezado
    SET Desp_Fecha_Fin_Preparado = GETDATE(), Desp_Estado_Despacho = 'FI',
        Desp_Tiempo_Preparacion = DATEDIFF(minute, ISNULL(@Inicio, GETDATE()), GETDATE())
    WHERE Emp_Id = @Emp_Id AND CEDI_Id = @CEDI_Id AND Suc_Id = @Suc_Id AND Pedido_Id = @Pedido_Id AND SubPedido_Id = @SubPedido_Id
END
GO

-- TGuia.Aplicar: the guide leaves; its dispatches go on the road.
CREATE PROCEDURE dbo.INV_Guia_Trans_Aplicar @Emp_Id int, @Guia_Id int, @Usuario_Id int
AS
BEGIN
    SET NOCOUNT ON;
    IF NOT EXISTS (SELECT 1 FROM Inv_Guia_Encabezado WHERE Emp_Id = @Emp_Id AND Guia_Id = @Guia_Id AND ISNULL(Guia_Estado, '') NOT IN ('AP', 'LI'))
        RETURN;
    UPDATE Inv_Despacho_Encabezado
    SET Desp_Estado = 'TR', Desp_Transporte = 1, Desp_Transporte_Fecha = GETDATE()
    WHERE Emp_Id = @Emp_Id AND Guia_id = @Guia_Id
      AND EXISTS (SELECT 1 FROM Inv_Guia_Detalle G WHERE G.Emp_Id = @Emp_Id AND G.Guia_Id = @Guia_Id AND G.Tipo_id = 'DES'
            AND G.CEDI_Id = Inv_Despacho_Encabezado.CEDI_Id AND G.Suc_Id = Inv_Despacho_Encabezado.Suc_Id
            AND G.Documento_Id = Inv_Despacho_Encabezado.Pedido_Id AND G.SubDocumento_Id = Inv_Despacho_Encabezado.SubPedido_Id)
    UPDATE Inv_Guia_Encabezado SET Guia_Estado = 'AP', Guia_Fec_Aplicada = GETDATE(), Guia_Usuario_Aplica = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND Guia_Id = @Guia_Id
END
GO

-- TGuia.Imprimir: the print rows of a guide, one per document it carries.
CREATE PROCEDURE dbo.INV_Guia_Trans_IMP @Emp_Id int, @Guia_Id int
AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Emp_Id, A.Guia_Id, A.Camion_Id, A.Ruta_Id, A.Chofer_Id, A.Suc_Origen, O.Suc_Nombre AS Origen_Nombre,
           A.Guia_Marchamo, A.Guia_Observaciones, A.Guia_Estado, A.Guia_Fec_Crea, A.Guia_Fec_Aplicada,
           B.Detalle_id, B.CEDI_Id, B.Suc_Id, S.Suc_Nombre, B.Tipo_id, B.Documento_Id, B.SubDocumento_Id,
           B.Documento_Bultos, B.Ruta_Orden, B.Cliente_Id, B.Estado,
           D.Desp_Despachado_Lineas, D.Desp_Despachado_Cantidad, D.Desp_Total
    FROM Inv_Guia_Encabezado A
    JOIN Inv_Guia_Detalle B ON B.Emp_Id = A.Emp_Id AND B.Guia_Id = A.Guia_Id
    LEFT JOIN Inv_Despacho_Encabezado D ON D.Emp_Id = B.Emp_Id AND D.CEDI_Id = B.CEDI_Id AND D.Suc_Id = B.Suc_Id
         AND D.Pedido_Id = B.Documento_Id AND D.SubPedido_Id = B.SubDocumento_Id AND B.Tipo_id = 'DES'
    LEFT JOIN Sucursal S ON S.Emp_Id = B.Emp_Id AND S.Suc_Id = B.Suc_Id
    LEFT JOIN Sucursal O ON O.Emp_Id = A.Emp_Id AND O.Suc_Id = A.Suc_Origen
    WHERE A.Emp_Id = @Emp_Id AND A.Guia_Id = @Guia_Id
    ORDER BY B.Ruta_Orden, B.Detalle_id
END
GO

-- TGuia.Liquidar: the guide comes back; what it brings back (Inv_Guia_Devolucion) enters the given
-- warehouse of the CEDI and leaves the branch's transit; the guide is liquidated.
CREATE PROCEDURE dbo.Inv_Guia_Trans_Liquidar @Emp_Id int, @Caja_Id int, @Usuario_Id int, @Guia_Id int, @Bodega_Id int
AS
BEGIN
    SET NOCOUNT ON;
    IF NOT EXISTS (SELECT 1 FROM Inv_Guia_Encabezado WHERE Emp_Id = @Emp_Id AND Guia_Id = @Guia_Id AND Guia_Estado = 'AP')
        RETURN;
    INSERT INTO INV_Cola_Existencias (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Tipo_Operacion, Cola_Cantidad, Documento_Tipo, Documento_Id, Cola_Costo_Neto)
    SELECT Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, GETDATE(), 0, (SELECT SUM(V.Cantidad_Devuelta) FROM Inv_Guia_Devolucion V
            WHERE V.Emp_Id = @Emp_Id AND V.Guia_Id = @Guia_Id AND V.CEDI_id = Articulo_x_Bodega.Suc_Id
              AND V.Articulo_id = Articulo_x_Bodega.Articulo_Id), 'GUI', @Guia_Id,
            (SELECT S.AxS_Costo_Actual FROM Articulo_x_Sucursal S WHERE S.Emp_Id = Articulo_x_Bodega.Emp_Id AND S.Suc_Id = Articulo_x_Bodega.Suc_Id AND S.Articulo_Id = Articulo_x_Bodega.Articulo_Id)
    FROM Articulo_x_Bodega
    WHERE Emp_Id = @Emp_Id AND Bodega_Id = @Bodega_Id
      AND EXISTS (SELECT 1 FROM Inv_Guia_Devolucion V WHERE V.Emp_Id = @Emp_Id AND V.Guia_Id = @Guia_Id
            AND V.CEDI_id = Articulo_x_Bodega.Suc_Id AND V.Articulo_id = Articulo_x_Bodega.Articulo_Id)
    UPDATE Articulo_x_Compra
    SET AxC_Transito = ISNULL(AxC_Transito, 0) - (SELECT SUM(V.Cantidad_Devuelta) FROM Inv_Guia_Devolucion V
            WHERE V.Emp_Id = @Emp_Id AND V.Guia_Id = @Guia_Id AND V.Suc_id = Articulo_x_Compra.Suc_Id
              AND V.Articulo_id = Articulo_x_Compra.Articulo_Id)
    WHERE Emp_Id = @Emp_Id
      AND Bodega_Id = (SELECT MIN(X.Bodega_Id) FROM Articulo_x_Compra X WHERE X.Emp_Id = Articulo_x_Compra.Emp_Id
            AND X.Suc_Id = Articulo_x_Compra.Suc_Id AND X.Articulo_Id = Articulo_x_Compra.Articulo_Id)
      AND EXISTS (SELECT 1 FROM Inv_Guia_Devolucion V WHERE V.Emp_Id = @Emp_Id AND V.Guia_Id = @Guia_Id
            AND V.Suc_id = Articulo_x_Compra.Suc_Id AND V.Articulo_id = Articulo_x_Compra.Articulo_Id)
    UPDATE Inv_Guia_Encabezado SET Guia_Estado = 'LI'
    WHERE Emp_Id = @Emp_Id AND Guia_Id = @Guia_Id
END
GO

-- TDistribucion.Cargar_Articulos_Ext (Insert Into Tmp_Ordenes_Detalle Exec): per branch and article
-- of the purchase suggestion behind the calculation's order, the quantity the branch asked for, the
-- quantity the calculation entered for the article and the branch's share of it (all it asked for
-- when enough entered, else in proportion).
CREATE PROCEDURE dbo.Inv_Calculo_Exterior_Distribucion @Emp_Id int, @Suc_Id int, @Calculo_Id int
AS
BEGIN
    SET NOCOUNT ON;
    SELECT S.Emp_ID, S.Suc_ID, S.Articulo_ID,
           SUM(S.Cantidad - ISNULL(S.Bonificado, 0)) AS Cantidad_Pedida,
           MAX(E.Entrada) AS Cantidad_Entrada,
           CASE WHEN MAX(E.Entrada) >= MAX(T.Total) THEN SUM(S.Cantidad - ISNULL(S.Bonificado, 0))
                WHEN MAX(T.Total) = 0 THEN 0
                ELSE ROUND(SUM(S.Cantidad - ISNULL(S.Bonificado, 0)) * MAX(E.Entrada) / MAX(T.Total), 0) END AS Cantidad_Distribuir
    FROM Calculo_Encabezado C
    JOIN Sugerido_Pedido_Orden_Detalle P ON P.Emp_Id = C.Emp_Id AND P.Suc_Id = C.Suc_Id AND P.Tipo_Doc = 'EXT' AND P.Documento_ID = C.Orden_Id
    JOIN Sugerido_Detalle S ON S.Emp_ID = P.Emp_Id AND S.Sugerido_ID = P.Sugerido_Id
    JOIN (SELECT D.Articulo_Id, SUM(ISNULL(D.Detalle_Cantidad_Entrada, D.Detalle_Cantidad)) AS Entrada FROM Calculo_Detalle D
          WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Calculo_Id = @Calculo_Id GROUP BY D.Articulo_Id) E
         ON E.Articulo_Id = S.Articulo_ID
    JOIN (SELECT X.Articulo_ID, SUM(X.Cantidad - ISNULL(X.Bonificado, 0)) AS Total FROM Calculo_Encabezado Y
          JOIN Sugerido_Pedido_Orden_Detalle Z ON Z.Emp_Id = Y.Emp_Id AND Z.Suc_Id = Y.Suc_Id AND Z.Tipo_Doc = 'EXT' AND Z.Documento_ID = Y.Orden_Id
          JOIN Sugerido_Detalle X ON X.Emp_ID = Z.Emp_Id AND X.Sugerido_ID = Z.Sugerido_Id
          WHERE Y.Emp_Id = @Emp_Id AND Y.Suc_Id = @Suc_Id AND Y.Calculo_Id = @Calculo_Id GROUP BY X.Articulo_ID) T
         ON T.Articulo_ID = S.Articulo_ID
    WHERE C.Emp_Id = @Emp_Id AND C.Suc_Id = @Suc_Id AND C.Calculo_Id = @Calculo_Id
    GROUP BY S.Emp_ID, S.Suc_ID, S.Articulo_ID
END
GO

-- TDistribucion.Aplicar: the branch lines (Tipo 0) of the distribution leave the CEDI's warehouse
-- of the receipt it distributes and go into each branch's transit; the distribution is applied.
CREATE PROCEDURE dbo.Inv_Distribucion_Aplicar @Emp_Id int, @Suc_Id int, @Dist_Id bigint, @Usuario_Id int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Bodega int
    SELECT @Bodega = B.Bodega_Id FROM Inv_Dist_Encabezado A
    JOIN Boleta_Local_Encabezado B ON B.Emp_Id = A.Emp_Id AND B.Suc_Id = A.Suc_Id AND B.Boleta_Id = A.Boleta_Id
    WHERE A.Emp_Id = @Emp_Id AND A.Suc_Id = @Suc_Id AND A.Dist_Id = @Dist_Id
    INSERT INTO INV_Cola_Existencias (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Tipo_Operacion, Cola_Cantidad, Documento_Tipo, Documento_Id, Cola_Costo_Neto)
    SELECT Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, GETDATE(), 0, -(SELECT SUM(P.Detalle_Cantidad) FROM Inv_Dist_Detalle_Ped P
            WHERE P.Emp_id = @Emp_Id AND P.Suc_id = @Suc_Id AND P.Dist_id = @Dist_Id AND P.Tipo = 0
              AND P.Articulo_Id = Articulo_x_Bodega.Articulo_Id), 'DIS', @Dist_Id,
            (SELECT S.AxS_Costo_Actual FROM Articulo_x_Sucursal S WHERE S.Emp_Id = Articulo_x_Bodega.Emp_Id AND S.Suc_Id = Articulo_x_Bodega.Suc_Id AND S.Articulo_Id = Articulo_x_Bodega.Articulo_Id)
    FROM Articulo_x_Bodega
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
      AND Bodega_Id = ISNULL(@Bodega, (SELECT MIN(X.Bodega_Id) FROM Articulo_x_Bodega X WHERE X.Emp_Id = Articulo_x_Bodega.Emp_Id
            AND X.Suc_Id = Articulo_x_Bodega.Suc_Id AND X.Articulo_Id = Articulo_x_Bodega.Articulo_Id))
      AND EXISTS (SELECT 1 FROM Inv_Dist_Detalle_Ped P WHERE P.Emp_id = @Emp_Id AND P.Suc_id = @Suc_Id AND P.Dist_id = @Dist_Id
            AND P.Tipo = 0 AND P.Articulo_Id = Articulo_x_Bodega.Articulo_Id)
    UPDATE Articulo_x_Compra
    SET AxC_Transito = ISNULL(AxC_Transito, 0) + (SELECT SUM(P.Detalle_Cantidad) FROM Inv_Dist_Detalle_Ped P
            WHERE P.Emp_id = @Emp_Id AND P.Suc_id = @Suc_Id AND P.Dist_id = @Dist_Id AND P.Tipo = 0
              AND P.Destino = Articulo_x_Compra.Suc_Id AND P.Articulo_Id = Articulo_x_Compra.Articulo_Id)
    WHERE Emp_Id = @Emp_Id
      AND Bodega_Id = (SELECT MIN(X.Bodega_Id) FROM Articulo_x_Compra X WHERE X.Emp_Id = Articulo_x_Compra.Emp_Id
            AND X.Suc_Id = Articulo_x_Compra.Suc_Id AND X.Articulo_Id = Articulo_x_Compra.Articulo_Id)
      AND EXISTS (SELECT 1 FROM Inv_Dist_Detalle_Ped P WHERE P.Emp_id = @Emp_Id AND P.Suc_id = @Suc_Id AND P.Dist_id = @Dist_Id
            AND P.Tipo = 0 AND P.Destino = Articulo_x_Compra.Suc_Id AND P.Articulo_Id = Articulo_x_Compra.Articulo_Id)
    UPDATE Inv_Dist_Detalle_Art
    SET Detalle_Cantidad_Dist = (SELECT ISNULL(SUM(P.Detalle_Cantidad), 0) FROM Inv_Dist_Detalle_Ped P WHERE P.Emp_id = @Emp_Id
            AND P.Suc_id = @Suc_Id AND P.Dist_id = @Dist_Id AND P.Articulo_Id = Inv_Dist_Detalle_Art.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Dist_Id = @Dist_Id
    UPDATE Inv_Dist_Encabezado SET Dist_Estado = 'AP', Dist_Fecha_Aplica = GETDATE(), Dist_Usuario_Aplica = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Dist_Id = @Dist_Id
END
GO

-- TPrefacProforma.VerificarDisponible: the pre-invoice lines whose quantity exceeds what the
-- warehouse has free (existence less committed).
CREATE PROCEDURE dbo.INV_Prefactura_Verificar_Disp @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Prefactura_Id bigint
AS
BEGIN
    SET NOCOUNT ON;
    SELECT D.Articulo_Id, R.Articulo_Nombre, SUM(D.Detalle_Cantidad) AS Cantidad,
           ISNULL(MAX(B.AxB_Existencia), 0) - ISNULL(MAX(B.AxB_Comprometido), 0) AS Disponible
    FROM PV_Prefactura_Detalle D
    LEFT JOIN Articulo R ON R.Emp_Id = D.Emp_Id AND R.Articulo_Id = D.Articulo_Id
    LEFT JOIN Articulo_x_Bodega B ON B.Emp_Id = D.Emp_Id AND B.Suc_Id = D.Suc_Id AND B.Bodega_Id = @Bodega_Id AND B.Articulo_Id = D.Articulo_Id
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Prefactura_Id = @Prefactura_Id
    GROUP BY D.Articulo_Id, R.Articulo_Nombre
    HAVING SUM(D.Detalle_Cantidad) > ISNULL(MAX(B.AxB_Existencia), 0) - ISNULL(MAX(B.AxB_Comprometido), 0)
END
GO

-- TPrefacProforma.Picking: the pre-invoice goes to picking; its quantities are committed in the warehouse.
CREATE PROCEDURE dbo.Inv_Prefactura_Aplicar @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Prefactura_Id bigint, @Usuario_Id int,
    @Tipo_Cambio float
AS
BEGIN
    SET NOCOUNT ON;
    IF EXISTS (SELECT 1 FROM PV_Prefactura_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Prefactura_Id = @Prefactura_Id
               AND Prefactura_Estado IN ('PK', 'FA'))
        RETURN;
    UPDATE Articulo_x_Bodega
    SET AxB_Comprometido = ISNULL(AxB_Comprometido, 0) + (SELECT SUM(D.Detalle_Cantidad) FROM PV_Prefactura_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Prefactura_Id = @Prefactura_Id AND D.Articulo_Id = Articulo_x_Bodega.Articulo_Id)
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM PV_Prefactura_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id
            AND D.Prefactura_Id = @Prefactura_Id)
    UPDATE PV_Prefactura_Encabezado SET Prefactura_Estado = 'PK', Usuario_Id = @Usuario_Id
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Prefactura_Id = @Prefactura_Id
END
GO

-- TPrefacProforma.Facturar: the pre-invoice becomes an invoice of the branch's first till (the next
-- number of that till), header and lines; the stock leaves the warehouse (and what picking committed
-- is released); the invoice keeps the pre-invoice's number and the pre-invoice is closed.
CREATE PROCEDURE dbo.Inv_Prefactura_Facturar @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Prefactura_Id bigint, @Usuario_Id int,
    @Tipo_Cambio float
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Caja int
    DECLARE @Factura bigint
    DECLARE @Estado varchar(2)
    SELECT @Estado = Prefactura_Estado FROM PV_Prefactura_Encabezado
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Prefactura_Id = @Prefactura_Id
    IF @Estado IS NULL OR @Estado = 'FA'
        RETURN;
    SELECT @Caja = MIN(Caja_Id) FROM Caja WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
    SELECT @Factura = ISNULL(MAX(Factura_Id), 0) + 1 FROM Factura_Encabezado
    WHERE Emp_Id = @Emp_Id AND TipoDoc_Id = 1 AND Suc_Id = @Suc_Id AND Caja_Id = @Caja
    INSERT INTO Factura_Encabezado (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, SubDoc_Tipo_Consecutivo, Factura_Fecha,
        Cliente_Id, Factura_Cliente, Usuario_Id, Vendedor_Id, Bodega_Id, Factura_Articulos, Factura_Costo, Factura_Exento,
        Factura_Gravado, Factura_SubTotal, Factura_Descuento, Factura_Impuesto, Factura_Total, Factura_Saldo, Factura_Estado, PreFactura_id)
    SELECT Emp_Id, 1, Suc_Id, @Caja, @Factura, 'FA', GETDATE(), Cliente_Id, Prefactura_Cliente, @Usuario_Id, Vendedor_Id, @Bodega_Id,
        Prefactura_Articulos, Prefactura_Costo, Prefactura_Exento, Prefactura_Gravado, Prefactura_Subtotal, Prefactura_Descuento,
        Prefactura_Impuesto, Prefactura_Total, Prefactura_Total, 'AC', Prefactura_Id
    FROM PV_Prefactura_Encabezado WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Prefactura_Id = @Prefactura_Id
    INSERT INTO Factura_Detalle (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Detalle_Id, Articulo_Id, Bodega_Id, Detalle_Fecha,
        Detalle_Cantidad, Detalle_Costo_Unitario, Detalle_Precio_Unitario, Detalle_Descuento_Porc, Detalle_Descuento_Monto,
        Detalle_Impuesto_Porc, Detalle_Impuesto_Monto, Detalle_Total, Detalle_Tipo_Cambio)
    SELECT Emp_Id, 1, Suc_Id, @Caja, @Factura, Detalle_Id, Articulo_Id, @Bodega_Id, GETDATE(), Detalle_Cantidad, Detalle_Costo_Unitario,
        Detalle_Precio_Unitario, Detalle_Descuento_Porc, Detalle_Descuento_Monto, Detalle_Impuesto_Porc, Detalle_Impuesto_Monto,
        Detalle_Total, @Tipo_Cambio
    FROM PV_Prefactura_Detalle WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Prefactura_Id = @Prefactura_Id
    UPDATE Articulo_x_Bodega
    SET AxB_Existencia = ISNULL(AxB_Existencia, 0) - (SELECT SUM(D.Detalle_Cantidad) FROM PV_Prefactura_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Prefactura_Id = @Prefactura_Id AND D.Articulo_Id = Articulo_x_Bodega.Articulo_Id),
        AxB_Comprometido = CASE WHEN @Estado = 'PK' THEN ISNULL(AxB_Comprometido, 0) - (SELECT SUM(D.Detalle_Cantidad) FROM PV_Prefactura_Detalle D
            WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.Prefactura_Id = @Prefactura_Id AND D.Articulo_Id = Articulo_x_Bodega.Articulo_Id)
            ELSE AxB_Comprometido END
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Bodega_Id = @Bodega_Id
      AND Articulo_Id IN (SELECT D.Articulo_Id FROM PV_Prefactura_Detalle D WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id
            AND D.Prefactura_Id = @Prefactura_Id)
    UPDATE PV_Prefactura_Encabezado SET Prefactura_Estado = 'FA'
    WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id AND Prefactura_Id = @Prefactura_Id
END
GO
