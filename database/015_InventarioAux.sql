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
    PRIMARY KEY (Emp_Id, Suc_Id, Pedido_Id, Detalle_Id)
)
GO
