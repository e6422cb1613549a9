-- Inventario tables (025_WELVAVEXInventario). SQL Server script; one statement per batch.
-- Mov_Inventario_Encabezado: the header of an inventory movement (adjustment, cost adjustment,
-- transfer, production), read by TMovimiento.ListKey/ListMovimiento and rewritten by
-- Actualizar_Encabezado when the movement is applied.
CREATE TABLE Mov_Inventario_Encabezado (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Mov_Id int NOT NULL,
    Tipo_Id int NULL,
    Usuario_Id int NULL,
    Suc_Destino int NULL,
    Bodega_Destino int NULL,
    Mov_Tipo_Ajuste int NOT NULL,
    Mov_Fecha datetime NULL,
    Mov_Fecha_Aplicado datetime NULL,
    Mov_Fecha_Anulado datetime NULL,
    Mov_Fecha_Despachado datetime NULL,
    Mov_Fecha_Impreso datetime NULL,
    Mov_Fecha_Ingreso datetime NULL,
    Mov_Fecha_Recibido datetime NULL,
    Mov_Subtotal float NULL,
    Mov_Total float NULL,
    Mov_Precio_Total float NULL,
    Mov_Subtotal_Dolar float NULL,
    Mov_Subtotal_Ant_Dolar float NULL,
    Mov_Comentario varchar(500) NULL,
    Mov_Estado varchar(2) NOT NULL,
    Mov_Utilizado bit NULL,
    Mov_Interbodega bit NULL,
    Mov_Aplicar_Consignacion bit NULL,
    Mov_Usuario_Aplica int NULL,
    Mov_Usuario_Anula int NULL,
    Mov_Usuario_Recibe int NULL,
    Mov_Origen varchar(10) NULL,
    Mov_Numero bigint NULL,
    Serie_id varchar(20) NULL,
    Resolucion_id varchar(50) NULL,
    Resolucion_Fecha datetime NULL,
    Resolucion_Fec_Vencimiento datetime NULL,
    Resolucion_Doc_Inicio bigint NULL,
    Resolucion_Doc_Final bigint NULL,
    Resolucion_Tipo_Comprobante_FE varchar(10) NULL,
    Resolucion_Establecimiento int NULL,
    Resolucion_Punto_Emision int NULL,
    Mov_Estado_Interfaz varchar(2) NULL,
    Orden_Id bigint NOT NULL DEFAULT 0,
    Mov_Calc_Costo_Promedio bit NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Bodega_Id, Mov_Id)
)
GO
-- Inv_Cola_Comprometido: the committed-stock queue TColaComprometido.Insert (and the invoicing,
-- express and CEDI parts) write to: one signed quantity of an article per source document.
CREATE TABLE Inv_Cola_Comprometido (
    Detalle_Pedido varchar(255) NULL,
    Orden_Id int NULL,
    CC_Id int NULL,
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Cola_Fecha datetime NOT NULL,
    Cola_Cantidad float NOT NULL,
    Documento_Tipo varchar(10) NULL,
    Documento_Id bigint NULL
)
GO
-- Counters and functions (issue 33)
-- A comma list of article codes as rows (TMovimiento.ValidaExcelMasivo).
CREATE FUNCTION dbo.FN_Tabla(@Lista varchar(max)) RETURNS TABLE AS RETURN (
    SELECT CAST(value AS varchar(50)) AS Id FROM STRING_SPLIT(@Lista, ',') WHERE value <> ''
)
GO
-- The "Emp,Suc,Bod,Doc|..." list of sales documents (TNotaCreditoEncabezado) as rows.
CREATE FUNCTION dbo.FN_Tabla_Emp_Suc_Bod_Doc(@Lista varchar(max)) RETURNS TABLE AS RETURN (
    SELECT CAST(LEFT(V, P1 - 1) AS int) AS Emp_Id,
           CAST(SUBSTRING(V, P1 + 1, P2 - P1 - 1) AS int) AS Suc_Id,
           CAST(SUBSTRING(V, P2 + 1, P3 - P2 - 1) AS int) AS Bod_Id,
           CAST(SUBSTRING(V, P3 + 1, 20) AS bigint) AS Doc_Id
    FROM (SELECT V, P1, P2, CHARINDEX(',', V, P2 + 1) AS P3
          FROM (SELECT V, P1, CHARINDEX(',', V, P1 + 1) AS P2
                FROM (SELECT value AS V, CHARINDEX(',', value) AS P1 FROM STRING_SPLIT(@Lista, '|') WHERE value <> '') A) B) C
)
GO
