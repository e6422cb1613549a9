-- Part 023 (InterfazCedi): the third party's staging tables of the CEDI interface (LORLEREN_SELTAVEX_*, on the
-- interface's SQL Server connection, here the same database) and the unit conversions the mass interface reads,
-- as TcediInterfaz and TCediInterfazMasiva name them. TCediInterfaz_SELTAVEX's CEFA_SELTAVEX_* tables are on
-- the Oracle side, which can't be had here.
CREATE TABLE LORLEREN_SELTAVEX_CONTROL (
    Tipo varchar(255) NULL,
    Referencia1 varchar(255) NULL,
    Referencia2 varchar(255) NULL,
    Referencia3 varchar(255) NULL,
    Referencia4 varchar(255) NULL,
    Referencia5 varchar(255) NULL,
    Cantidad_Lineas float NULL,
    Cantidad_Items float NULL,
    Modo varchar(255) NULL,
    Observacion varchar(255) NULL,
    FechaPublicacion datetime NULL,
    Mensaje_Error varchar(255) NULL
)
GO
CREATE TABLE LORLEREN_SELTAVEX_ENV_ENTREGA (
    Proveedor bigint NULL,
    Numero_Entrega varchar(255) NULL,
    ID_Farmacia varchar(255) NULL,
    Tipo_Pedido varchar(255) NULL,
    Numero_Solicitud varchar(255) NULL,
    ID_Producto varchar(255) NULL,
    Tipo_Linea varchar(255) NULL,
    Cantidad_Solicitada float NULL,
    Cantidad_Entregada float NULL,
    Factura varchar(255) NULL,
    Costo float NULL,
    Mensaje_Error varchar(255) NULL
)
GO
CREATE TABLE LORLEREN_SELTAVEX_REC_DEVOLUCION (
    ID_Farmacia varchar(255) NULL,
    Tipo varchar(255) NULL,
    Numero_Devolucion bigint NULL,
    ID_Producto varchar(255) NULL,
    Cantidad float NULL,
    Observacion varchar(255) NULL
)
GO
CREATE TABLE LORLEREN_SELTAVEX_REC_PEDIDO (
    Cliente_Sucursal varchar(255) NULL,
    Numero_Solicitud varchar(255) NULL,
    Codigo_Barra varchar(255) NULL,
    Cantidad_Bonificada float NULL,
    Cantidad_Solicitada float NULL,
    ID_Proveedor varchar(255) NULL
)
GO
CREATE TABLE Unidad_Conversion (
    Unidad_Conversion_Factor float NULL,
    Emp_Id int NULL,
    Unidad_Conversion_Id int NULL,
    Unidad_Id int NULL,
    Unidad_Conversion_Fec_Actualizacion datetime NULL
)
GO
