-- Quotations of the Express service (019 TCotizacion: Insertar_Encabezado / Insertar_Detalle).
CREATE TABLE Exp_Cotizacion_Encabezado (
    Emp_Id int NOT NULL,
    CC_id int NOT NULL,
    Cotizacion_Id int NOT NULL,
    Suc_Id int NULL,
    Cotizacion_Precio_total float NULL,
    Cotizacion_Cliente varchar(255) NULL,
    Cotizacion_Contacto varchar(255) NULL,
    Cotizacion_Direccion varchar(500) NULL,
    Cotizacion_Email varchar(255) NULL,
    Cotizacion_Telefono varchar(50) NULL,
    Cotizacion_Usuario varchar(100) NULL,
    Cotizacion_Fec_ingreso datetime NULL,
    Cotizacion_Fec_actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, CC_id, Cotizacion_Id)
)
GO
CREATE TABLE Exp_Cotizacion_Detalle (
    Detalle_Cotizacion_Cliente varchar(255) NULL, Detalle_Total float NULL, Detalle_Cancelado float NULL,
    Detalle_Existencia varchar(255) NULL, Detalle_SubTotal_Neto float NULL, Detalle_Impuesto float NULL,
    Detalle_Bonifica float NULL, Detalle_Transito bit NULL, Detalle_Bonificacion_Monto float NULL,
    Detalle_SubTotal_Bruto float NULL, Detalle_ProntoPago float NULL, Detalle_Porc_ProntoPago float NULL,
    Detalle_Cantidad float NULL, Detalle_Factor_Empaque varchar(255) NULL, Detalle_Porc_Impuesto float NULL,
    Detalle_Sugerido float NULL, Detalle_Porc_Cotizacion_Telefono float NULL, Detalle_Bulto float NULL,
    Detalle_Cotizacion_Precio_total float NULL, Detalle_Pedido_Esp float NULL,
    Detalle_Cotizacion_Direccion varchar(255) NULL, Temporada_Cantidad float NULL, Detalle_Factor_Unitario int NULL,
    Detalle_Fecha datetime NULL, Detalle_Cotizacion_Telefono varchar(255) NULL, Detalle_Recibido float NULL,
    Detalle_Costo_Neto float NULL,
    Emp_Id int NOT NULL,
    CC_id int NOT NULL,
    Cotizacion_Id int NOT NULL,
    Detalle_Id int NOT NULL,
    Articulo_Id int NULL,
    Cotizacion_cantidad float NULL,
    Cotizacion_Precio float NULL,
    PRIMARY KEY (Emp_Id, CC_id, Cotizacion_Id, Detalle_Id)
)
GO
