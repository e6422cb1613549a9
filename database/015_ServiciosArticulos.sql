-- Tables the Ecommerce app lookups (018 TEcoArticulo.ListaArticuloxSucursal, TEcoArticuloXSucursal) and
-- the ConsultaArticulo article images (011 TArticuloImagen) use and no other script creates.
CREATE TABLE Eco_Articulo_x_Sucursal (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    AxS_Precio1 float NULL,
    AxS_Activo_Venta bit NULL,
    AXS_Calificacion_Cantidad int NULL,
    AXS_Calificacion_Puntuacion float NULL,
    AxS_Top_Venta int NULL,
    AxS_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Articulo_Id)
)
GO
CREATE TABLE Articulo_Imagenes (
    Imagen_Id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Emp_Id int NOT NULL,
    Articulo_Id varchar(30) NOT NULL,
    Imagen_Path varchar(255) NULL,
    Imagen_Principal bit NULL,
    Imagen_Fec_Actualizacion datetime NULL,
    Nombre varchar(255) NULL,
    Articulo_Galeria_Id int NULL,
    Articulo_Variable_Conjunto varchar(255) NULL
)
GO
