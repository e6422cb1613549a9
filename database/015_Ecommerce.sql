-- Tables of the Ecommerce service (007 WCFEcommerce over 015 TEcommerce and the 018 classes):
-- the web sale (TEcoVenta.Crea_Orden_Compra, Venta_Datos_Pago; TEcoOrden) and the promotions
-- (TEcoPromocion). Columns as the code reads and writes them.
CREATE TABLE Eco_Venta_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Venta_Id int NOT NULL,
    Socio_Id bigint NULL,
    Venta_Estado varchar(2) NULL,
    Venta_Fecha datetime NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Suc_Id_PUP int NULL,
    Ubicacion_Id int NULL,
    Ubicacion_Nombre varchar(255) NULL,
    Ubicacion_Compania varchar(255) NULL,
    Ubicacion_Localidad varchar(255) NULL,
    Ubicacion_Num_Localidad varchar(50) NULL,
    Nivel1_Id int NULL,
    Nivel2_Id int NULL,
    Nivel3_Id int NULL,
    Nivel4_Id int NULL,
    Ubicacion_Barrio varchar(255) NULL,
    Ubicacion_Lado varchar(255) NULL,
    Ubicacion_Senas varchar(500) NULL,
    Ubicacion_Observaciones varchar(500) NULL,
    Ubicacion_Codigo_Postal varchar(50) NULL,
    Venta_Gasto_Monto float NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Venta_Id)
)
GO
CREATE TABLE Eco_Venta_Detalle (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Venta_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Articulo_Nombre varchar(255) NULL,
    Venta_Precio float NULL,
    Venta_Cantidad decimal(18, 4) NULL,
    Venta_Cantidad_Despacho decimal(18, 4) NULL,
    Calificacion_Puntuacion int NULL,
    Calificacion_Comentario varchar(500) NULL,
    Calificacion_Fecha datetime NULL
)
GO
CREATE TABLE Eco_Venta_Pago (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Venta_Id int NOT NULL,
    Tipo_Id int NULL,
    Forma_Pago_Id int NULL,
    Pago_Monto float NULL,
    Pago_Referencia1 varchar(255) NULL,
    Pago_Referencia2 varchar(255) NULL,
    Pago_Hash varchar(500) NULL
)
GO
CREATE TABLE Eco_Promocion (
    Emp_Id int NOT NULL,
    Promocion_Id int NOT NULL,
    Suc_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Fecha_Inicio datetime NULL,
    Promocion_Fecha_Final datetime NULL,
    Promocion_Mensaje varchar(500) NULL,
    Promocion_Imagen varchar(500) NULL,
    Promocion_Estado varchar(1) NULL,
    Usuario_Id int NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Promocion_Terminos_Condiciones varchar(max) NULL,
    Promocion_Terminos_Condiciones_Tipo int NULL,
    Promocion_LinkRuta varchar(500) NULL,
    Promocion_LinkTipo int NULL,
    Promocion_Seccion int NULL,
    PRIMARY KEY (Emp_Id, Promocion_Id)
)
GO
