-- Catalogos tables (011_WELVAVEXCatalogos). SQL Server script; one statement per batch.
-- Bitacora_SQL: the log TBitacoraSQL.Guardar writes (one row per statement that changed a
-- catalog table), in the synchronizer's database (HKLM\Software\CyvoDor\Sincronizador).
CREATE TABLE Bitacora_SQL (
    Bitacora_Id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Bitacora_Fecha datetime NOT NULL,
    Bitacora_Concepto varchar(100) NULL,
    Tabla_Nombre varchar(100) NOT NULL,
    Bitacora_Sentencia varchar(max) NOT NULL,
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Bitacora_Referencia varchar(100) NULL
)
GO
