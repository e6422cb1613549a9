-- FacturacionElectronica tables (021_WELVAVEXFacturacionElectronica). SQL Server script; one statement per batch.
-- The sale documents TFacturaElectronica reads to build the electronic document and writes its
-- answer back to (Ticket_* first, then Factura_*), with the columns 021 selects, updates and
-- joins on; the rest of these tables belongs to the invoicing part (020).
CREATE TABLE Ticket_Encabezado (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    SubDoc_Tipo_Consecutivo varchar(10) NULL,
    Factura_Fecha datetime NULL,
    Cliente_Id int NULL,
    Factura_Cliente varchar(255) NULL,
    Identificacion_Id varchar(50) NULL,
    Formato_id_Identificacion int NULL,
    Factura_Correo varchar(255) NULL,
    Factura_Num_Contingencia bigint NOT NULL DEFAULT 0,
    Factura_Exonera_Tipo varchar(10) NULL,
    Factura_Exonera_NumDoc varchar(50) NULL,
    Factura_Exonera_Nombre varchar(255) NULL,
    Factura_Exonera_Fecha datetime NULL,
    Factura_Folio_Electronico varchar(50) NOT NULL DEFAULT '',
    Factura_Clave_Numerica varchar(50) NOT NULL DEFAULT '',
    Factura_FE_IdOrigen bigint NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id)
)
GO
CREATE TABLE Factura_Encabezado (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    SubDoc_Tipo_Consecutivo varchar(10) NULL,
    Factura_Fecha datetime NULL,
    Cliente_Id int NULL,
    Factura_Cliente varchar(255) NULL,
    Identificacion_Id varchar(50) NULL,
    Formato_id_Identificacion int NULL,
    Factura_Correo varchar(255) NULL,
    Factura_Num_Contingencia bigint NOT NULL DEFAULT 0,
    Factura_Exonera_Tipo varchar(10) NULL,
    Factura_Exonera_NumDoc varchar(50) NULL,
    Factura_Exonera_Nombre varchar(255) NULL,
    Factura_Exonera_Fecha datetime NULL,
    Factura_Folio_Electronico varchar(50) NOT NULL DEFAULT '',
    Factura_Clave_Numerica varchar(50) NOT NULL DEFAULT '',
    Factura_FE_IdOrigen bigint NULL,
    Bodega_Id int NULL,
    Cierre_id int NULL,
    Factura_AcumMonedero int NULL,
    Factura_Articulos float NULL,
    Factura_Cedi bit NULL,
    Factura_Costo float NULL,
    Factura_Costo_Dolar float NULL,
    Factura_Descuento float NULL,
    Factura_Descuento_FP float NULL,
    Factura_Descuento_Tarjeta_FP float NULL,
    Factura_Estado varchar(200) NULL,
    Factura_Exento float NULL,
    Factura_Exento_Bruto float NULL,
    Factura_Exonera_Porcentaje float NULL,
    Factura_FP_Cheque float NULL,
    Factura_FP_Cupon float NULL,
    Factura_FP_Efectivo float NULL,
    Factura_FP_Monedero float NULL,
    Factura_FP_NotaCredito float NULL,
    Factura_FP_Puntos money NULL,
    Factura_FP_Tarjeta float NULL,
    Factura_Gasto float NULL,
    Factura_Gravado float NULL,
    Factura_Gravado_Bruto float NULL,
    Factura_Impuesto float NULL,
    Factura_Numero bigint NULL,
    Factura_OnLine bit NULL,
    Factura_Porc_Desc_Global float NULL,
    Factura_Puntos money NULL,
    Factura_Redondeo float NULL,
    Factura_Saldo float NULL,
    Factura_Servicios float NULL,
    Factura_Subtotal float NULL,
    Factura_Total float NULL,
    Factura_Total_Sin_Redondeo float NULL,
    Identificacion_Direccion varchar(200) NULL,
    Identificacion_Nombre varchar(200) NULL,
    MonederoTarj_id varchar(200) NULL,
    Operacion_id int NULL,
    PreFactura_id bigint NULL,
    Resolucion_id varchar(200) NULL,
    Serie_id varchar(200) NULL,
    SubDoc_id int NULL,
    Tipo_Id int NULL,
    Usuario_Id int NULL,
    Vendedor_Id int NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id)
)
GO
CREATE TABLE Ticket_Detalle (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    Detalle_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Detalle_Cantidad float NULL,
    Detalle_Precio_Unitario decimal(18,4) NULL,
    Detalle_Descuento_Monto float NULL,
    Detalle_Impuesto_Monto float NULL,
    Detalle_Impuesto_Porc float NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Detalle_Id)
)
GO
CREATE TABLE Factura_Detalle (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    Detalle_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Detalle_Cantidad float NULL,
    Detalle_Precio_Unitario decimal(18,4) NULL,
    Detalle_Descuento_Monto float NULL,
    Detalle_Impuesto_Monto float NULL,
    Detalle_Impuesto_Porc float NULL,
    Bodega_Id int NULL,
    Detalle_AcumMonedero int NULL,
    Detalle_Costo_Unitario float NULL,
    Detalle_Costo_Unitario_Dolar money NULL,
    Detalle_Descuento_Porc float NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Gasto_Monto float NULL,
    Detalle_Peso_Total float NULL,
    Detalle_PorcMonedero int NULL,
    Detalle_Puntaje float NULL,
    Detalle_Regalo bit NULL,
    Detalle_Saldo float NULL,
    Detalle_Tipo_Cambio money NULL,
    Detalle_Total float NULL,
    Detalle_Unidad_Simbolo varchar(200) NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Detalle_Id)
)
GO
CREATE TABLE Ticket_Detalle_Impuestos (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    Detalle_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Impuesto_Id int NOT NULL,
    Impuesto_Porc float NULL,
    Impuesto_Porc_Original float NULL,
    Impuesto_Porc_Exoneracion float NOT NULL DEFAULT 0,
    Impuesto_Cant float NULL,
    Impuesto_Precio money NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Detalle_Id, Impuesto_Id)
)
GO
CREATE TABLE Factura_Detalle_Impuestos (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    Detalle_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Impuesto_Id int NOT NULL,
    Impuesto_Porc float NULL,
    Impuesto_Porc_Original float NULL,
    Impuesto_Porc_Exoneracion float NOT NULL DEFAULT 0,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Detalle_Id, Impuesto_Id)
)
GO
CREATE TABLE PV_Servicio (
    Emp_Id int NOT NULL,
    Servicio_Id int NOT NULL,
    Servicio_Nombre varchar(255) NULL,
    PRIMARY KEY (Emp_Id, Servicio_Id)
)
GO
CREATE TABLE Ticket_Detalle_Servicio (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    Servicio_Id int NOT NULL,
    Detalle_Monto float NULL,
    Detalle_Total float NULL,
    Detalle_Impuesto float NULL,
    Detalle_Saldo float NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Servicio_Id)
)
GO
CREATE TABLE Factura_Detalle_Servicio (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    Servicio_Id int NOT NULL,
    Detalle_Monto float NULL,
    Detalle_Total float NULL,
    Detalle_Impuesto float NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Servicio_Id)
)
GO
CREATE TABLE Ticket_Forma_Pago (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Ticket_Id bigint NOT NULL,
    Pago_Id int NOT NULL,
    Tipo_Id int NOT NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Ticket_Id, Pago_Id)
)
GO
CREATE TABLE Factura_Forma_Pago (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    Pago_Id int NOT NULL,
    Tipo_Id int NOT NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Pago_Id)
)
GO
-- A return (Devolucion_Id) and the document it returns (TipoDoc_Factura, Suc_Factura,
-- Caja_Factura, Factura_Id).
CREATE TABLE Factura_Devolucion (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Devolucion_Id bigint NOT NULL,
    TipoDoc_Factura int NOT NULL,
    Suc_Factura int NOT NULL,
    Caja_Factura int NOT NULL,
    Factura_Id bigint NOT NULL,
    Factura_Folio_Electronico varchar(200) NULL,
    Factura_SubDoc_Tipo_Consecutivo int NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Devolucion_Id, TipoDoc_Factura, Suc_Factura, Caja_Factura, Factura_Id)
)
GO
-- The contingency queue: the invoicing parts insert a row without Cola_id (020 TFactura, 012
-- TDespacho.Insertar_Cola_FE), so the key is generated; TFacturaElectronica.Procesa_Cola_Contingencia
-- works it oldest first and moves each sent row to the history.
CREATE TABLE FE_Cola_Contingencia (
    Cola_Id bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    SubDoc_Id int NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    Cola_Origen varchar(20) NULL,
    Cola_Intento int NOT NULL DEFAULT 0,
    Cola_Fecha datetime NULL,
    Cola_Ultima_Envio datetime NULL,
    Cola_MSG_ERROR varchar(max) NULL
)
GO
CREATE TABLE FE_Cola_Contingencia_Histo (
    Cola_Id bigint NOT NULL PRIMARY KEY,
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    Cola_Origen varchar(20) NULL,
    Cola_Intento int NULL,
    Cola_Fecha datetime NULL,
    Cola_Ultima_Envio datetime NULL,
    Cola_MSG_ERROR varchar(max) NULL,
    Factura_FE_IdOrigen bigint NULL,
    Factura_Folio_Electronico varchar(50) NULL,
    Factura_Clave_Numerica varchar(50) NULL
)
GO
-- The usable credit of a return (TDevolucion.List_Devolucion_Nota, WCFFacturacion.Devolucion_List_Nota)
-- reads these columns of the return and the class of the ticket it was issued as.
ALTER TABLE Factura_Devolucion ADD Cliente_Id int NULL
GO
ALTER TABLE Factura_Devolucion ADD Devolucion_Fecha datetime NULL
GO
ALTER TABLE Factura_Devolucion ADD Devolucion_Total float NULL
GO
ALTER TABLE Factura_Devolucion ADD Devolucion_Saldo float NULL
GO
ALTER TABLE Factura_Devolucion ADD Devolucion_Gastado float NULL
GO
ALTER TABLE Factura_Devolucion ADD Devolucion_Efectivo int NULL
GO
ALTER TABLE Ticket_Encabezado ADD Factura_Clase int NULL
GO
ALTER TABLE Factura_Encabezado ADD Factura_Clase int NULL
GO
