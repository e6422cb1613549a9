-- Tables of the Compras service's jobs (015 TCompras over 011 TArticuloXCompra): purchasing row
-- per company, branch, warehouse and article with its rotation limits (AXC_* min/max jobs).
CREATE TABLE Articulo_x_Compra (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    AxC_Existencia_Total float NULL,
    AxC_Transito float NULL,
    AxC_Promedio_Diario float NULL,
    AxC_Promedio_Diario_60 float NULL,
    AxC_Promedio_Diario_90 float NULL,
    AxC_Promedio_Estacion float NULL,
    AxC_Promedio_Utilidad_Diario float NULL,
    AxC_ABC varchar(5) NULL,
    AxC_ABC_Auto varchar(5) NULL,
    AxC_Activo bit NULL,
    AxC_Rotacion_Dias int NULL,
    AxC_Rotacion_Maximo float NULL,
    AxC_Rotacion_Minimo float NULL,
    AxC_Cantidad_Minima float NULL,
    AxC_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    AxC_Fec_Primera_Compra datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id)
)
GO
