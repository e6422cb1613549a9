-- Compras tables (008_WELVAVEXCompras): the purchase suggestion, its lines and discounts, and the
-- supplier agency costs and discount definitions a supplier change reads. Columns read from the
-- code (TSugerido*, TSugeridoDetalle, TReg* records in 002). SQL Server script; one statement per
-- batch.
-- Sugerido_Encabezado: one suggestion per Emp_ID and Sugerido_ID; Sugerido_Estado AP = applied.
CREATE TABLE Sugerido_Encabezado (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL,
    Sugerido_Tipo int NULL,
    Centro_Compras int NULL,
    Sugerido_Consignacion bit NULL,
    Sugerido_Redondeo_Dum14 bit NULL,
    Sugerido_Total float NULL,
    Sugerido_Lineas int NULL,
    Sugerido_Estado varchar(2) NULL,
    Sugerido_Parametros varchar(max) NULL,
    Sugerido_Usuario_Crea int NULL,
    Sugerido_Fecha_Crea datetime NULL,
    Sugerido_Usuario_Calcula int NULL,
    Sugerido_Fecha_Calcula datetime NULL,
    Sugerido_Usuario_Aplica int NULL,
    Sugerido_Fecha_Aplica datetime NULL,
    Sugerido_Usuario_Anula int NULL,
    Sugerido_Fecha_Anula datetime NULL,
    Sugerido_Recibe_CEDI int NULL,
    Sugerido_Tipo_PVD int NULL,
    Sugerido_Incluye_Demanda bit NULL,
    Sugerido_Incluye_Pedido_Esp bit NULL,
    Sugerido_Carga_Excel bit NULL,
    PRIMARY KEY (Emp_ID, Sugerido_ID)
)
GO
-- Sugerido_Detalle: a line per branch and article, keyed by Emp_ID, Sugerido_ID and Linea_ID.
CREATE TABLE Sugerido_Detalle (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL,
    Linea_ID int NOT NULL,
    Suc_ID int NULL,
    Articulo_ID varchar(50) NULL,
    Proveedor_ID int NULL,
    Casa_Id int NULL,
    Existencia float NULL,
    Existencia_Sucursal float NULL,
    Existencia_CEDI float NULL,
    Transito float NULL,
    Comprometido float NULL,
    Minimo_Existencia float NULL,
    Maximo_Existencia float NULL,
    Rotacion_EnDias bit NULL,
    PromedioVentaDiaria float NULL,
    PVD_Mensual float NULL,
    Sugerido float NULL,
    Cantidad float NULL,
    Cantidad_Minima float NULL,
    Factor_Empaque float NULL,
    Bonificado int NULL,
    Bonificacion_Monto float NULL,
    Costo float NULL,
    Costo_Promedio float NULL,
    Precio_IVI float NULL,
    ProntoPago float NULL,
    Descuento float NULL,
    ABC varchar(5) NULL,
    Detalle_Pedido_Esp int NULL,
    Detalle_Demanda int NULL,
    PRIMARY KEY (Emp_ID, Sugerido_ID, Linea_ID)
)
GO
-- Sugerido_Descuento: the discount definitions applied to an article of the suggestion.
CREATE TABLE Sugerido_Descuento (
    Emp_Id int NOT NULL,
    Sugerido_Id int NOT NULL,
    Prov_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    DefDesc_Id int NOT NULL,
    Detalle_Desc_Porc float NULL,
    Detalle_Desc_Monto float NULL
)
GO
-- Sugerido_Costo, Sugerido_Pedido_Especial, Sugerido_Demanda: rows the generating procedure
-- keeps per suggestion; this part's code only deletes them by Emp_ID and Sugerido_ID.
CREATE TABLE Sugerido_Costo (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL
)
GO
CREATE TABLE Sugerido_Pedido_Especial (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL
)
GO
CREATE TABLE Sugerido_Demanda (
    Emp_ID int NOT NULL,
    Sugerido_ID int NOT NULL
)
GO
-- Sugerido_Pedido_Orden_Detalle: the orders applying a suggestion made (Tipo_Doc LOC = local
-- order, EXT = foreign order); e-mailing the suppliers walks them.
CREATE TABLE Sugerido_Pedido_Orden_Detalle (
    Emp_Id int NOT NULL,
    Sugerido_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Documento_ID bigint NOT NULL,
    Tipo_Doc varchar(3) NULL
)
GO
-- Proveedor_Agencia: a supplier's agencies (the first one gives the agency of a supplier change).
CREATE TABLE Proveedor_Agencia (
    Emp_Id int NOT NULL,
    Prov_Id int NOT NULL,
    Agencia_Id int NOT NULL,
    Agencia_Nombre varchar(100) NULL,
    Agencia_Email varchar(200) NULL,
    PRIMARY KEY (Emp_Id, Prov_Id, Agencia_Id)
)
GO
-- Articulo_x_Proveedor_Agencia: an article's cost at a supplier agency.
CREATE TABLE Articulo_x_Proveedor_Agencia (
    AxPA_Impuesto_Especifico float NULL, AxPA_Monto_Estiba float NULL, Cotizacion_Cliente varchar(255) NULL,
    Emp_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Prov_Id int NOT NULL,
    Agencia_Id int NOT NULL,
    AxPA_Costo float NULL,
    PRIMARY KEY (Emp_Id, Articulo_Id, Prov_Id, Agencia_Id)
)
GO
-- Prov_Def_Descuentos: discount definitions; DefDesc_Aplica_Fecha 1 = only within the dates of
-- the article's row in Articulo_Prov_Agencia_Descuento.
CREATE TABLE Prov_Def_Descuentos (
    Emp_Id int NOT NULL,
    DefDesc_Id int NOT NULL,
    DefDesc_Nombre varchar(100) NULL,
    DefDesc_Aplica_Fecha bit NULL,
    PRIMARY KEY (Emp_Id, DefDesc_Id)
)
GO
-- Articulo_Prov_Agencia_Descuento: the percentage of a definition for an article at an agency;
-- the dates are yyyymmdd text, compared with today's date in that form (style 112).
CREATE TABLE Articulo_Prov_Agencia_Descuento (
    Emp_Id int NOT NULL,
    Prov_Id int NOT NULL,
    Agencia_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    DefDesc_Id int NOT NULL,
    Detalle_Porcentaje float NULL,
    Detalle_Fecha_Inicial varchar(8) NULL,
    Detalle_Fecha_Final varchar(8) NULL
)
GO
