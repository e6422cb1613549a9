-- WCFInventarioAux special orders (025 TPedidoEspecial): header and lines, columns as its
-- Insertar_Encabezado/Insertar_Detalle, ListKey and LlenarDetallePedido read and write them.

CREATE TABLE INV_Pedidos_Esp_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Pedido_Id bigint NOT NULL,
    Cliente_Id bigint NULL,
    Pedido_Estado varchar(2) NULL,
    Pedido_Fecha_Crea datetime NULL,
    Pedido_Usuario_Crea int NULL,
    Pedido_Fecha_Aplica datetime NULL,
    Pedido_Usuario_Aplica int NULL,
    Pedido_Fecha_Vencimiento datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Pedido_Id)
)
GO

CREATE TABLE INV_Pedidos_Esp_Detalle (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Pedido_Id bigint NOT NULL,
    Detalle_Id int NOT NULL,
    Articulo_Id varchar(50) NULL,
    Articulo_Nombre varchar(255) NULL,
    Detalle_TipoLinea varchar(10) NULL,
    Detalle_Cantidad float NULL,
    Detalle_Sugerido float NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Pedido_Id, Detalle_Id)
)
GO

-- WCFInventarioAux pre-invoices (012 TPrefacProforma): the header the lock/unlock/locked-list
-- jobs update and read; columns as the pre-invoice and guide code reads them.
CREATE TABLE PV_Prefactura_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Prefactura_Id bigint NOT NULL,
    Proforma_Id int NULL,
    Cliente_Id int NULL,
    Usuario_Id int NULL,
    Vendedor_Id int NULL,
    Prefactura_Fecha datetime NULL,
    Prefactura_Fecha_Vencimiento datetime NULL,
    Prefactura_Cliente varchar(255) NULL,
    Prefactura_Cliente_Ruta int NULL,
    Prefactura_Credito int NULL,
    Prefactura_Observacion varchar(500) NULL,
    Prefactura_Nota_Encabezado varchar(500) NULL,
    Prefactura_Nota_Pie varchar(500) NULL,
    Prefactura_Articulos float NULL,
    Prefactura_Costo float NULL,
    Prefactura_Porc_Descuento float NULL,
    Prefactura_Exento float NULL,
    Prefactura_Gravado float NULL,
    Prefactura_Subtotal float NULL,
    Prefactura_Descuento float NULL,
    Prefactura_Impuesto float NULL,
    Prefactura_Total float NULL,
    Prefactura_Estado varchar(2) NULL,
    Prefactura_Servicios float NULL,
    Prefactura_Gasto float NULL,
    Prefactura_Costo_Bonificacion float NULL,
    Prefactura_Transporte bit NULL,
    Prefactura_Transporte_Fecha datetime NULL,
    Prefactura_En_Uso bit NULL,
    Prefactura_Usuario_Usa int NULL,
    Prefactura_Fecha_Uso datetime NULL,
    Taller_Id int NULL,
    Reparacion_Id bigint NULL,
    Identificacion_Id varchar(50) NULL,
    Identificacion_Nombre varchar(255) NULL,
    Identificacion_Direccion varchar(500) NULL,
    Prefactura_TipoDoc int NULL,
    Prefactura_SubTipoDoc int NULL,
    Prefactura_Exonera_Tipo varchar(255) NULL,
    Prefactura_Exonera_NumDoc varchar(255) NULL,
    Prefactura_Exonera_Nombre varchar(255) NULL,
    Prefactura_Exonera_Fecha datetime NULL,
    Prefactura_Exonera_Porcentaje float NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Prefactura_Id)
)
GO
-- The pre-invoice's service taxes (012 TPrefacProforma Insertar_/Determinar_/Borrar_Servicio_Impuesto).
CREATE TABLE PV_Prefactura_Detalle_Servicio_Impuesto (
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

-- WCFInventarioAux supplier returns (025 TDevolucionProveedor): the header whose state
-- ValidaEstadoDevolucion reads before a change.
CREATE TABLE Inv_Dev_Proveedor_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Devolucion_Id bigint NOT NULL,
    Boleta_Id int NULL,
    Devolucion_Estado varchar(2) NULL,
    Proveedor_Id int NULL,
    Usuario_Id int NULL,
    Devolucion_Fecha datetime NULL,
    Devolucion_Usuario_Aplica int NULL,
    Devolucion_Fecha_Aplica datetime NULL,
    Devolucion_Observacion varchar(500) NULL,
    Devolucion_Subtotal_Exento float NULL,
    Devolucion_Subtotal_Gravado float NULL,
    Devolucion_Desc_Exento float NULL,
    Devolucion_Desc_Gravado float NULL,
    Devolucion_Impuesto float NULL,
    Devolucion_Total float NULL,
    Devolucion_Total_Dolar float NULL,
    Devolucion_Tipo_Cambio float NULL,
    Devolucion_Subtotal_Exento_Proveedor float NULL,
    Devolucion_Subtotal_Gravado_Proveedor float NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Bodega_Id, Devolucion_Id)
)
GO

-- WCFInventarioAux distribution to branches (012 TDistribucion): the header ListDist reads
-- before a delete.
CREATE TABLE Inv_Dist_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Dist_Id bigint NOT NULL,
    Consecutivo int NULL,
    Dist_Estado varchar(2) NULL,
    Dist_Comentario varchar(500) NULL,
    Dist_Porcentaje float NULL,
    Dist_Politica int NULL,
    Dist_Clase varchar(10) NULL,
    Boleta_Tipo int NULL,
    Boleta_Id bigint NULL,
    Dist_Fecha_Crea datetime NULL,
    Dist_Fecha_Aplica datetime NULL,
    Dist_Fecha_PreDistribucion datetime NULL,
    Dist_Usuario_Crea bigint NULL,
    Dist_Usuario_Aplica bigint NULL,
    Prov_Distribuye bit NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Dist_Id)
)
GO
