-- ChatBot tables (013_WELVAVEXChatBot): the article search (TSolicitudArticulo.List) joins Articulo
-- (011_Catalogos.sql, which has the columns it reads) to the branch prices below, with the columns
-- it reads. Other parts read more columns of this table: they add them.
CREATE TABLE Articulo_x_Sucursal (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    AxS_Precio1 float NULL,
    AxS_Precio2 float NULL,
    AxS_Precio3 float NULL,
    AxS_Precio4 float NULL,
    AxS_Precio5 float NULL,
    AxS_Precio6 float NULL,
    AxS_Costo_Actual float NULL,
    AxS_Margen1 float NULL,
    AxS_Margen2 float NULL,
    AxS_Margen3 float NULL,
    AxS_Margen4 float NULL,
    AxS_Margen5 float NULL,
    AxS_Margen6 float NULL,
    AxS_Activo_Venta bit NULL,
    AXS_Ultimo_Costo float NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Articulo_Id)
)
GO
