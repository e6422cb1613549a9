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

-- Tables the code of this part (and its 015 facade methods) reads or writes.
-- TDashboard.vb:46
CREATE TABLE DSB_Compra (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Compra_Periodo varchar(255) NULL,
    Compra_Fecha datetime NULL,
    Suc_Nombre varchar(255) NULL,
    Suc_Direccion varchar(255) NULL,
    Tipo_Sucursal_Id int NULL,
    Tipo_Sucursal_Nombre varchar(255) NULL,
    Zona_Id int NULL,
    Zona_Nombre varchar(255) NULL,
    Nivel1_Nombre varchar(255) NULL,
    Nivel2_Nombre varchar(255) NULL,
    Nivel3_Nombre varchar(255) NULL,
    Compra_Monto float NULL,
    Compra_Cantidad float NULL,
    Compra_Fecha_Generacion datetime NULL
)
GO

-- WELVAVEX.Dashboard.vb:101
CREATE TABLE DSB_Ecommerce (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Ecommerce_Periodo varchar(255) NULL,
    Ecommerce_Fecha datetime NULL,
    Suc_Nombre varchar(255) NULL,
    Suc_Direccion varchar(255) NULL,
    Tipo_Sucursal_Id int NULL,
    Tipo_Sucursal_Nombre varchar(255) NULL,
    Zona_Id bigint NULL,
    Zona_Nombre varchar(255) NULL,
    Nivel1_Nombre varchar(255) NULL,
    Nivel2_Nombre varchar(255) NULL,
    Nivel3_Nombre varchar(255) NULL,
    Ecommerce_Monto float NULL,
    Ecommerce_Cantidad float NULL,
    Ecommerce_Fecha_Generacion datetime NULL
)
GO

-- TDashExcedente.vb:52
CREATE TABLE DSB_Excedente (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Excedente_Periodo varchar(255) NULL,
    Excedente_Fecha datetime NULL,
    Suc_Nombre varchar(255) NULL,
    Suc_Direccion varchar(255) NULL,
    Tipo_Sucursal_Id int NULL,
    Tipo_Sucursal_Nombre varchar(255) NULL,
    Zona_Id int NULL,
    Zona_Nombre varchar(255) NULL,
    Nivel1_Nombre varchar(255) NULL,
    Nivel2_Nombre varchar(255) NULL,
    Nivel3_Nombre varchar(255) NULL,
    Excedente_Monto float NULL,
    Excedente_Cantidad float NULL,
    Excedente_Fecha_Generacion datetime NULL
)
GO

-- TDashboardData.vb:138
CREATE TABLE DSB_General (
    General_Fec_Generacion datetime NULL,
    Emp_Id smallint NULL
)
GO

-- TDashInventario.vb:52
CREATE TABLE DSB_Inventario (
    Inventario_Fecha_Generacion datetime NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Inventario_Periodo varchar(255) NULL,
    Inventario_Fecha datetime NULL,
    Suc_Nombre varchar(255) NULL,
    Suc_Direccion varchar(255) NULL,
    Tipo_Sucursal_Id int NULL,
    Tipo_Sucursal_Nombre varchar(255) NULL,
    Zona_Id int NULL,
    Zona_Nombre varchar(255) NULL,
    Nivel1_Nombre varchar(255) NULL,
    Nivel2_Nombre varchar(255) NULL,
    Nivel3_Nombre varchar(255) NULL,
    Inventario_Monto float NULL,
    Inventario_Cantidad float NULL
)
GO

-- TDashboardData.9.vb:130
CREATE TABLE DSB_Lealtad (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Lealtad_Periodo varchar(255) NULL,
    Lealtad_Fecha datetime NULL,
    Suc_Nombre varchar(255) NULL,
    Suc_Direccion varchar(255) NULL,
    Tipo_Sucursal_Id int NULL,
    Tipo_Sucursal_Nombre varchar(255) NULL,
    Zona_Id bigint NULL,
    Zona_Nombre varchar(255) NULL,
    Nivel1_Nombre varchar(255) NULL,
    Nivel2_Nombre varchar(255) NULL,
    Nivel3_Nombre varchar(255) NULL,
    Lealtad_Monto float NULL,
    Lealtad_Cantidad float NULL,
    Lealtad_Venta varchar(255) NULL,
    Lealtad_Venta_Cantidad float NULL,
    Lealtad_Fecha_Generacion datetime NULL
)
GO

-- WELVAVEX.Dashboard.vb:33
CREATE TABLE DSB_VentaDiaria (
    VentaDiaria_Fecha_Generacion datetime NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL
)
GO

GO
-- The dashboard summaries as TDashboardData's LoadAll*Dashboard read them: every row, or per branch its
-- generation date.
CREATE PROCEDURE dbo.gsp_dashboard_LoadVentasDashboard_detbug AS
SELECT * FROM DSB_Venta
GO
CREATE PROCEDURE dbo.gsp_dashboard_LoadFechasVentasDashboard_detbug AS
SELECT DISTINCT Emp_Id, Suc_Id, Venta_Fecha_Generacion FROM DSB_Venta
GO
CREATE PROCEDURE dbo.gsp_dashboard_LoadMetasDashboard_detbug AS
SELECT * FROM DSB_Meta
GO
CREATE PROCEDURE dbo.gsp_dashboard_LoadFechasMetasDashboard_detbug AS
SELECT DISTINCT Emp_Id, Suc_Id, Meta_Fecha_Generacion FROM DSB_Meta
GO
CREATE PROCEDURE dbo.gsp_dashboard_LoadMermasDashboard_detbug AS
SELECT * FROM DSB_Merma
GO
CREATE PROCEDURE dbo.gsp_dashboard_LoadFechasMermasDashboard_detbug AS
SELECT DISTINCT Emp_Id, Suc_Id, Merma_Fecha_Generacion FROM DSB_Merma
GO
CREATE PROCEDURE dbo.gsp_dashboard_LoadTicketPromedioDashboard_detbug AS
SELECT * FROM DSB_TicketPromedio
GO
