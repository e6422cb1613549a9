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
