-- Tables of the Facturacion, Preventa, Reportes and CuentasXCobrar services (007 over 015) that no part's
-- file creates. Report descriptions (029 TDescripciones): Insert writes ID, description, image and stamp
-- only, ListKey reads title and replica flag as they are (CStr/CBool), so those two have defaults.
CREATE TABLE Report_Descripciones (
    Report_ID bigint NOT NULL PRIMARY KEY,
    Report_Desc varchar(255) NULL,
    Report_Imagen varchar(max) NULL,
    Report_Titulo varchar(255) NOT NULL DEFAULT '',
    Report_Consulta_BD_Replica bit NOT NULL DEFAULT 0,
    Report_Fec_Actualizacion datetime NULL
)
GO
-- POS button bars (020 TBarra_Opcion): keyed by Nombre, BO_Padre is the parent option.
CREATE TABLE PV_Barra_Opcion (
    Nombre varchar(100) NOT NULL PRIMARY KEY,
    FX varchar(50) NULL,
    Barra varchar(50) NULL,
    Texto varchar(255) NULL,
    ImageIndex varchar(50) NULL,
    ToolTip varchar(255) NULL,
    Enabled bit NOT NULL DEFAULT 1,
    BO_Padre varchar(100) NULL,
    BO_Fec_Actualizacion datetime NULL
)
GO
-- Presale headers (020 TPreventa): the state the jobs read and write (2 invoiced, 3 cancelled, 0 once
-- unlocked) and the presale type (1 pro-forma).
CREATE TABLE PV_Preventa_Encabezado (
    Afiliado_Id int NULL,
    Preventa_Proforma_Fecha_Vence datetime NULL,
    Preventa_Costo float NULL,
    Preventa_Subtotal float NULL,
    Preventa_Descuento float NULL,
    Preventa_Gasto float NULL,
    Preventa_Impuesto float NULL,
    Tipo_Id int NULL,
    SubDoc_id int NULL,
    Bodega_Id int NULL,
    Preventa_Exento float NULL,
    Preventa_Exento_Bruto float NULL,
    Preventa_Gravado float NULL,
    Preventa_Gravado_Bruto float NULL,
    Preventa_Descuento_Exento float NULL,
    Preventa_Descuento_Gravado float NULL,
    Preventa_Servicio float NULL,
    Ubicacion_Id int NULL,
    Preventa_Clase varchar(255) NULL,
    Preventa_Porc_Desc_Global bit NULL,
    MonederoTarj_id varchar(50) NULL,
    Monedero_WS_Consecutivo int NULL,
    Operacion_Id int NULL,
    Cierre_id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Factura_Fecha datetime NULL,
    Preventa_Analizada bit NULL,
    Preventa_Nota_Encabezado varchar(255) NULL,
    Preventa_Nota_Pie varchar(255) NULL,
    Identificacion_Id varchar(50) NULL,
    Identificacion_Nombre varchar(255) NULL,
    Identificacion_Direccion varchar(500) NULL,
    Identificacion_Correo varchar(255) NULL,
    Preventa_Descuento_FP float NULL,
    Preventa_Descuento_Tarjeta_FP float NULL,
    Preventa_Exonera_Tipo varchar(255) NULL,
    Preventa_Exonera_NumDoc varchar(255) NULL,
    Preventa_Exonera_Nombre varchar(255) NULL,
    Preventa_Exonera_Fecha datetime NULL,
    Preventa_Exonera_Porcentaje float NULL,
    Preventa_Porc_Retencion float NULL,
    Preventa_Monto_Retencion float NULL,
    Preventa_Porc_Percepcion float NULL,
    Preventa_Monto_Percepcion float NULL,
    Nivel1_Id int NULL,
    Nivel2_Id int NULL,
    Identificacion_Correo_CC varchar(255) NULL,
    Actividad_Economica varchar(50) NULL,
    Identificacion_Id_Formato varchar(255) NULL,
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Preventa_Id bigint NOT NULL,
    Estado int NOT NULL DEFAULT 0,
    Preventa_Tipo int NOT NULL DEFAULT 0,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Preventa_Id)
)
GO
-- Presale monitor (020 TPreventa.Listar_Monitor): the header columns the monitor lists.
ALTER TABLE PV_Preventa_Encabezado ADD Cliente_Id int NULL
GO
ALTER TABLE PV_Preventa_Encabezado ADD Preventa_Cliente varchar(255) NULL
GO
ALTER TABLE PV_Preventa_Encabezado ADD Vendedor_Id int NULL
GO
ALTER TABLE PV_Preventa_Encabezado ADD Usuario_Id int NULL
GO
ALTER TABLE PV_Preventa_Encabezado ADD Preventa_Fecha datetime NULL
GO
ALTER TABLE PV_Preventa_Encabezado ADD Preventa_Articulos float NULL
GO
ALTER TABLE PV_Preventa_Encabezado ADD Preventa_Total float NULL
GO
-- Card payments (011 TsckTarjeta_Autorizada, 020 TFactura.Obtiene_FormasPago_Tarjeta): Detalle_Id is
-- the next number of the invoice's rows.
CREATE TABLE sckTarjeta_Autorizada (
    Entidad varchar(50) NOT NULL,
    Emp_Id int NOT NULL,
    TipoDoc_id int NOT NULL,
    Suc_id int NOT NULL,
    Caja_id int NOT NULL,
    Factura_id bigint NOT NULL,
    Detalle_Id int NOT NULL,
    Trans_id varchar(10) NULL,
    Tarjeta varchar(50) NULL,
    Fecha_expira varchar(10) NULL,
    Nombre varchar(255) NULL,
    Fecha datetime NULL,
    Total float NULL,
    Referencia varchar(100) NULL,
    Autorizacion varchar(100) NULL,
    Estado varchar(10) NULL,
    Tarjeta_id int NULL,
    Cierre_id bigint NULL,
    Facturado bit NULL,
    Usuario_Autoriza int NULL,
    Invoice varchar(100) NULL,
    Autorizador_Id int NULL,
    Operacion_Id int NULL,
    Guid varchar(100) NULL,
    Codigo_Respuesta varchar(100) NULL,
    Error_Respuesta varchar(max) NULL,
    Transaccion varchar(100) NULL,
    Tags varchar(max) NULL,
    Caja_Terminal varchar(100) NULL,
    Impuesto_Venta float NULL,
    Impuesto_Descuento float NULL,
    MerchantID varchar(100) NULL,
    NumeroMerchantID varchar(100) NULL,
    Sincronizar bit NULL,
    Modo_Entrada varchar(50) NULL,
    PRIMARY KEY (Entidad, Emp_Id, TipoDoc_id, Suc_id, Caja_id, Factura_id, Detalle_Id)
)
GO
-- Lines still to be delivered (020 TFactura: delivery vouchers and home delivery).
CREATE TABLE Factura_Detalle_Pendiente_Entrega (
    Emp_id int NOT NULL,
    TipoDoc_id int NOT NULL,
    Suc_id int NOT NULL,
    Caja_id int NOT NULL,
    Factura_id bigint NOT NULL,
    Detalle_Id int NOT NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Cantidad float NULL,
    Detalle_Entregado float NULL,
    Detalle_Domicilio float NULL,
    Bodega_Id int NULL,
    Centro_Id bigint NULL,
    Detalle_Auditada int NULL,
    PRIMARY KEY (Emp_id, TipoDoc_id, Suc_id, Caja_id, Factura_id, Detalle_Id)
)
GO
-- Layaways (020 TApartado, TApartadoEncabezado): the layaway header as the invoice header is
-- written, and the layaway balance.
CREATE TABLE Apartado_Encabezado (
    Factura_Costo_Bonificacion float NULL,
    Asiento_id int NULL,
    Factura_Servicios float NULL,
    Factura_Descuento_FP int NULL,
    Factura_Descuento_Tarjeta_FP int NULL,
    Resolucion_Fec_Vencimiento datetime NULL,
    Marca_Comercial_Id int NULL,
    Consecutivo bigint NULL,
    Factura_Redondeo float NOT NULL DEFAULT 0,
    Factura_FP_Apartado float NULL,
    Factura_Apartado_Id int NULL,
    Factura_Cambio_Efectivo float NULL,
    Emp_Id int NOT NULL,
    TipoDoc_id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    Tipo_Id int NULL,
    SubDoc_id int NULL,
    Bodega_Id int NULL,
    Cliente_Id int NULL,
    Factura_Cliente varchar(255) NULL,
    Operacion_id int NULL,
    Cierre_id bigint NULL,
    Usuario_Id int NULL,
    Factura_Usuario varchar(255) NULL,
    Vendedor_Id int NULL,
    Factura_Vendedor varchar(255) NULL,
    Factura_Fecha datetime NULL,
    Factura_Articulos float NULL,
    Factura_Puntos float NULL,
    Factura_Costo float NULL,
    Factura_Costo_Dolar float NULL,
    Factura_Exento float NULL,
    Factura_Exento_Bruto float NULL,
    Factura_Gravado float NULL,
    Factura_Gravado_Bruto float NULL,
    Factura_Subtotal float NULL,
    Factura_Descuento float NULL,
    Factura_Descuento_Gravado float NULL,
    Factura_Descuento_Exento float NULL,
    Factura_Impuesto float NULL,
    Factura_Gasto float NULL,
    Factura_Total_Sin_Redondeo float NULL,
    Factura_Total float NULL,
    Factura_Saldo float NULL,
    Factura_Porc_Desc_Global float NULL,
    Factura_AcumMonedero float NULL,
    MonederoTarj_id varchar(50) NULL,
    Factura_OnLine bit NULL,
    Factura_FP_Efectivo float NULL,
    Factura_FP_Tarjeta float NULL,
    Factura_FP_Cheque float NULL,
    Factura_FP_Monedero float NULL,
    Factura_FP_NotaCredito float NULL,
    Factura_FP_Cupon float NULL,
    Factura_FP_Puntos float NULL,
    Factura_Origen varchar(50) NULL,
    Factura_Cedi bit NULL,
    PreFactura_id bigint NULL,
    CF_Tarjeta_Id varchar(50) NULL,
    Factura_Nota_Encabezado varchar(max) NULL,
    Factura_Nota_Pie varchar(max) NULL,
    Factura_Unidad_Simbolo varchar(20) NULL,
    Factura_Numero varchar(100) NULL,
    Serie_id varchar(50) NULL,
    Resolucion_id varchar(50) NULL,
    Resolucion_Fecha datetime NULL,
    Resolucion_Doc_Inicio varchar(50) NULL,
    Resolucion_Doc_Final varchar(50) NULL,
    Resolucion_Tipo_Comprobante_FE varchar(50) NULL,
    Identificacion_Id varchar(50) NULL,
    Identificacion_Nombre varchar(255) NULL,
    Identificacion_Direccion varchar(max) NULL,
    Factura_Estado varchar(10) NULL,
    Apartado_Id bigint NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id)
)
GO
CREATE TABLE Apartado (
    Apartado_Fec_Actualizacion datetime NULL,
    Emp_Id int NOT NULL,
    TipoDoc_id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id bigint NOT NULL,
    Cliente_Id int NULL,
    Apdo_Fecha datetime NULL,
    Apdo_Vencimiento datetime NULL,
    Apdo_Estado varchar(10) NULL,
    Apdo_Total float NULL,
    Apdo_Saldo float NULL,
    Apdo_Cancelado float NULL,
    Apdo_Impreso bit NULL,
    Apdo_Factura_Id bigint NULL,
    Apdo_Factura_Caja int NULL,
    Apdo_Factura_Fecha datetime NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id)
)
GO
-- Presale lines, as loading a presale for invoicing reads them (TPreventa.Carga_Detalle_Preventa_Facturar,
-- WCFPreventa.Preventas_Cargar_Detalle_Facturar).
CREATE TABLE PV_Preventa_Detalle (
    Detalle_Costo_Unitario float NULL,
    Detalle_Porc_Precio_Sug float NULL,
    Detalle_Factor_Unidades int NULL,
    Detalle_Costo_Unitario_Dolar float NULL,
    Detalle_Tipo_Cambio float NULL,
    Detalle_Desc_Financiero_Porc float NULL,
    Detalle_Desc_Financiero_Monto float NULL,
    Emp_Id int NOT NULL,
    TipoDoc_id int NOT NULL,
    Suc_Id int NOT NULL,
    Preventa_Id bigint NOT NULL,
    Detalle_Id int NOT NULL,
    Articulo_Id varchar(50) NULL,
    Bodega_Id int NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Cantidad float NULL,
    Detalle_Precio_Unitario float NULL,
    Detalle_Descuento_Monto float NULL,
    Detalle_Descuento_Porc float NULL,
    Detalle_Gasto_Monto float NULL,
    Detalle_Impuesto_Monto float NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Total float NULL,
    Detalle_Tiene_Serie bit NULL,
    Detalle_Precio_Original float NULL,
    Detalle_Interfaz_Autorizacion varchar(50) NULL,
    Detalle_Venta_Extraordinaria bit NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_id, Suc_Id, Preventa_Id, Detalle_Id)
)
GO
