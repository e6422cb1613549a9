-- Dashboard tables (017_WELVAVEXDashboard): the monthly sales summary TDashVenta.Venta_Insert
-- writes and TDashboardData.Lista_Ventas_XML / Consulta_Fecha_Ventas read.
CREATE TABLE DSB_Venta (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Venta_Periodo varchar(20) NOT NULL,
    Suc_Nombre varchar(255) NULL,
    Suc_Direccion varchar(500) NULL,
    Tipo_Sucursal_Id int NULL,
    Tipo_Sucursal_Nombre varchar(255) NULL,
    Zona_Id int NULL,
    Zona_Nombre varchar(255) NULL,
    Nivel1_Nombre varchar(255) NULL,
    Nivel2_Nombre varchar(255) NULL,
    Nivel3_Nombre varchar(255) NULL,
    Venta_Exento float NULL,
    Venta_Descuento float NULL,
    Venta_Gravado float NULL,
    Venta_Impuesto float NULL,
    Venta_Fecha_Generacion datetime NULL
)
GO
