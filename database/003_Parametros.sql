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

-- PROCESO_Definicion_Datos (TParametrosGeneral.Save, when the financial interface changes): the processes
-- of the SAP and JDE interfaces stay active only while Parametro_Generales.Interfaz_Financiera names theirs.
CREATE PROCEDURE dbo.PROCESO_Definicion_Datos AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Interfaz varchar(100) = ''
    SELECT @Interfaz = ISNULL(Parametro_Valor, '') FROM Parametro_Generales WHERE Parametro_Nombre = 'Interfaz_Financiera'
    UPDATE Proceso_Definicion SET Proceso_Activo = CASE WHEN @Interfaz LIKE 'SAP%' THEN 1 ELSE 0 END
    WHERE Proceso_Tipo_Origen = 'InterfacesSAP' OR Proceso_Tipo_Destino = 'InterfacesSAP'
    UPDATE Proceso_Definicion SET Proceso_Activo = CASE WHEN @Interfaz = 'JDE' THEN 1 ELSE 0 END
    WHERE Proceso_Tipo_Origen = 'InterfacesJDE' OR Proceso_Tipo_Destino = 'InterfacesJDE'
END
GO
