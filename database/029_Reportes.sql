-- Report tables (029_WELVAVEXReportes): the print log TBitacoraEjecucion writes and reads (original
-- or copy), the report access log TReportBitacoraAccesos writes, and the daily branch sales summary
-- the branch sales reports (TRepFact_VentasXSucursalResDia, ...) read.
CREATE TABLE Bitacora_Ejecucion_Reporte (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Report_ID bigint NULL,
    Usuario_Id int NULL,
    Fec_Consulta datetime NULL,
    Bitacora_Fecha datetime NULL,
    Bodega_Id int NULL,
    Documento_Id bigint NULL,
    Documento_Tipo varchar(20) NULL
)
GO
CREATE TABLE Report_Bitacora_Accesos (
    Reporte_Id bigint NULL,
    Reporte_Nombre varchar(255) NULL,
    Usuario_Id int NULL,
    Modulo_Id int NULL,
    Menu_Id int NULL,
    Fecha datetime NULL
)
GO
CREATE TABLE Estadistica_Vta_Dia_Sucursal (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Fecha_Id datetime NOT NULL,
    Estadistica_Clientes float NULL,
    Estadistica_Articulos float NULL,
    Estadistica_Precio_Gravado float NULL,
    Estadistica_Precio_Exento float NULL,
    Estadistica_Descuento float NULL,
    Estadistica_Impuesto float NULL,
    Estadistica_Gasto float NULL,
    Estadistica_Servicio float NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Fecha_Id)
)
GO
-- Counters and functions (issue 33)
-- The "Suc,Bod|Suc,Bod|" list of warehouses a report takes, as rows.
CREATE FUNCTION dbo.FN_Tabla_Bodega(@Lista varchar(max)) RETURNS TABLE AS RETURN (
    SELECT CAST(LEFT(value, CHARINDEX(',', value) - 1) AS int) AS Suc_Id,
           CAST(SUBSTRING(value, CHARINDEX(',', value) + 1, 20) AS int) AS Bod_Id
    FROM STRING_SPLIT(@Lista, '|') WHERE value <> ''
)
GO
