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
-- The target, shrinkage, average-ticket and daily summaries TDashMeta, TDashMerma,
-- TDashTicketPromedio and TDashDiario write (each replaces its whole table) and TDashboardData's
-- Lista_Metas_XML, Lista_Mermas_XML, Lista_Ticket_Promedio_XML and Lista_Diario_XML read.
CREATE TABLE DSB_Meta (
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
    Meta_Dias_Habiles int NULL,
    Meta_Dias_Transacurridos int NULL,
    Meta_Monto float NULL,
    Meta_Fecha_Generacion datetime NULL
)
GO
CREATE TABLE DSB_Merma (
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
    Meta_Dias_Habiles int NULL,
    Meta_Dias_Transacurridos int NULL,
    Meta_Monto float NULL,
    Meta_Porc float NULL,
    Ajuste_Inv float NULL,
    Merma_Fecha_Generacion datetime NULL
)
GO
CREATE TABLE DSB_TicketPromedio (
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
    TicketPromedio_Dias_Habiles int NULL,
    TicketPromedio_Dias_Transacurridos int NULL,
    TicketPromedio_Monto float NULL,
    TicketPromedio_TicketProm float NULL,
    TicketPromedio_CantidadClientes int NULL,
    TicketPromedio_Fecha_Generacion datetime NULL
)
GO
CREATE TABLE DSB_Diario (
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
    Diario_Fecha_Generacion datetime NULL
)
GO
-- DashboardFactsTests (company 17500): user 17500 sees branch 1 of company 17500 and no other.
INSERT INTO Seg_Empresa_x_Usuario (Emp_Id, Usuario_Id) VALUES (17500, 17500)
GO
INSERT INTO Seg_Sucursal_x_Usuario (Emp_Id, Suc_Id, Usuario_Id) VALUES (17500, 1, 17500)
GO
