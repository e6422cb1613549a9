-- Parametros tables (003_WelvavexParametros): the process and supplier parameter lists. SQL Server script; one statement per batch.
-- 003_WelvavexParametros/src/TParametrosProveedor.vb:46
CREATE TABLE Parametro_Proveedor (
    Parametro_Nombre varchar(255) NULL,
    Parametro_Valor varchar(255) NULL,
    Emp_Id int NULL,
    Prov_Id int NULL,
    Parametro_Fec_Actualizacion datetime NULL
)
GO
-- 003_WelvavexParametros/src/TParametrosProcesos.vb:44
CREATE TABLE Proceso_Parametros (
    Parametro_Nombre varchar(255) NULL,
    Parametro_Valor varchar(255) NULL,
    Parametro_Fec_Actualizacion datetime NULL
)
GO
