-- Part 012 (CentroDistribucion): the CEDI dispatch headers and lines, their lots, the preparation
-- history the handheld writes (TDespachoTiempo) and the transport guides (TGuia).
-- Columns as TDespacho (ListKey, Record_Load, ListarDetalle, ListarDetalleLotes, LlenarConteosEntrada),
-- TDespachoTiempo and TGuia read and write them.

CREATE TABLE Inv_Despacho_Encabezado (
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
    Desp_Tiempo_Preparacion varchar(200) NULL,
    PRIMARY KEY (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id)
)
GO

CREATE TABLE Inv_Despacho_Detalle (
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
