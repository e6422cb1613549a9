-- FacturacionElectronica tables (021_WELVAVEXFacturacionElectronica). SQL Server script; one statement per batch.
-- The sale documents TFacturaElectronica reads to build the electronic document and writes its
-- answer back to (Ticket_* first, then Factura_*), with the columns 021 selects, updates and
-- joins on; the rest of these tables belongs to the invoicing part (020).
CREATE TABLE Ticket_Encabezado (
    Asiento_id int NULL,
    Factura_Apartado_Id int NULL,
    Factura_Devolucion_Efectivo float NULL,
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
    Asiento_id int NULL,
    Factura_Apartado_Id int NULL,
    Factura_Devolucion_Efectivo float NULL,
    Factura_Descuento_FP int NULL,
    Factura_Descuento_Tarjeta_FP int NULL,
    factura_formato_extranjero int NULL,
    Factura_Total float NULL,
    Vendedor_Id bigint NULL,
    Factura_Servicio_Externo float NULL,
    Tipo_Id int NULL,
    Bodega_Id int NULL,
    Usuario_Id int NULL,
    Factura_Articulos float NULL,
    Factura_Puntos decimal(18,4) NULL,
    Factura_Costo float NULL,
    Factura_Exento float NULL,
    Factura_Exento_Bruto float NULL,
    Factura_Gravado float NULL,
    Factura_Gravado_Bruto float NULL,
    Factura_Subtotal float NULL,
    Factura_Descuento float NULL,
    Factura_Impuesto float NULL,
    Factura_Gasto float NULL,
    Factura_Total_Sin_Redondeo float NULL,
    Factura_FP_Efectivo float NULL,
    Factura_FP_Tarjeta float NULL,
    Factura_FP_Cheque float NULL,
    Operacion_id int NULL,
    Cierre_Id int NULL,
    Factura_Numero int NULL,
    SubDoc_Id int NULL,
    CF_Tarjeta_Id varchar(50) NULL,
    PreFactura_id int NULL,
    MonederoTarj_Id varchar(50) NULL,
    Factura_Origen varchar(10) NULL,
    Factura_Exonera_Porcentaje float NULL,
    Factura_Numero_CAI varchar(100) NULL,
    Factura_Autorizacion_DTE varchar(100) NULL,
    Cliente_Registro varchar(50) NULL,
    Cliente_Telefono varchar(50) NULL,
    Factura_Cliente_Telefono varchar(50) NULL,
    Factura_Cliente_Direccion varchar(500) NULL,
    Factura_Cliente_Cedula varchar(50) NULL,
    Factura_Cliente_Plazo int NULL,
    Factura_Cliente_Precio int NULL,
    Factura_Cliente_DUI varchar(50) NULL,
    Afiliado_Id int NULL,
    Factura_Afiliado varchar(255) NULL,
    Factura_Afiliado_CodigoInterno varchar(50) NULL,
    Factura_Afiliado_Parentesco varchar(50) NULL,
    Factura_Usuario varchar(255) NULL,
    Factura_Vendedor varchar(255) NULL,
    Factura_Descuento_Exento float NULL,
    Factura_Descuento_Gravado float NULL,
    Factura_Redondeo float NULL,
    Factura_Servicios float NULL,
    Factura_Nota_Encabezado varchar(max) NULL,
    Factura_Nota_Pie varchar(max) NULL,
    Factura_Cambio_Efectivo float NULL,
    Factura_Saldo float NULL,
    Factura_Porc_Desc_Global float NULL,
    Factura_AcumMonedero float NULL,
    Factura_OnLine bit NULL,
    Factura_FP_Monedero float NULL,
    Factura_FP_CoPago float NULL,
    Factura_FP_NotaCredito float NULL,
    Factura_FP_Cupon float NULL,
    Factura_FP_Puntos float NULL,
    Factura_Unidad_Simbolo varchar(20) NULL,
    Serie_id varchar(50) NULL,
    Resolucion_id varchar(50) NULL,
    Resolucion_Fecha datetime NULL,
    Resolucion_Doc_Inicio int NULL,
    Resolucion_Doc_Final int NULL,
    Resolucion_Tipo_Comprobante_FE varchar(10) NULL,
    Identificacion_Nombre varchar(255) NULL,
    Identificacion_Direccion varchar(500) NULL,
    Identificacion_Correo varchar(255) NULL,
    Factura_Estado varchar(10) NULL,
    Resolucion_Fec_Vencimiento datetime NULL,
    Marca_Comercial_Id int NULL,
    Factura_Exonera_Registro_Doc varchar(100) NULL,
    Guid varchar(50) NULL,
    Factura_Numero_Acceso varchar(100) NULL,
    Factura_Porc_Retencion float NULL,
    Factura_Monto_Retencion float NULL,
    Factura_Porc_Percepcion float NULL,
    Factura_Monto_Percepcion float NULL,
    Nivel1_Id int NULL,
    Nivel2_Id int NULL,
    Identificacion_Correo_CC varchar(255) NULL,
    Actividad_Economica varchar(50) NULL,
    Factura_Costo_Dolar float NULL,
    Factura_Costo_Bonificacion float NULL,
    Factura_FP_Apartado float NULL,
    Factura_Cedi bit NULL,
    Articulo_id varchar(255) NULL,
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
    detalle_manejo_costo varchar(10) NULL,
    Detalle_Unidad_Simbolo varchar(20) NULL,
    Detalle_Peso_Total float NULL,
    detalle_costo_fact float NULL,
    Detalle_Precio_Original float NULL,
    Detalle_Desc_Financiero_Porc float NULL,
    Detalle_Desc_Financiero_Monto float NULL,
    PV_Alerta_Id bigint NULL,
    detalle_comision_adm_seguro float NULL,
    Detalle_Venta_Extraordinaria bit NULL,
    Detalle_Articulo_Nombre varchar(255) NULL,
    Detalle_Saldo float NULL,
    Bodega_Id int NULL,
    Detalle_Total float NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Costo_Unitario float NULL,
    Detalle_Descuento_Porc float NULL,
    Detalle_Gasto_Monto float NULL,
    Detalle_Puntaje decimal(18,4) NULL,
    Detalle_Regalo bit NULL,
    Detalle_Costo_Unitario_Dolar float NULL,
    Detalle_Tipo_Cambio float NULL,
    Detalle_Porc_Precio_Sug float NULL,
    Detalle_Factor_Unidades int NULL,
    Detalle_Tiene_Serie bit NULL,
    Detalle_AcumMonedero float NULL,
    Detalle_PorcMonedero float NULL,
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
CREATE TABLE Ticket_Detalle_Impuestos (
    Impuesto_Cant float NULL,
    Impuesto_Precio float NULL,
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
CREATE TABLE Factura_Detalle_Impuestos (
    Impuesto_Cant float NULL,
    Impuesto_Precio float NULL,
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
    Detalle_Saldo float NULL,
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
CREATE TABLE Factura_Detalle_Servicio (
    Detalle_Saldo float NULL,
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
    Factura_Id bigint NULL,
    Pago_Anulado int NULL,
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
    Pago_Cupon_Automatico bit NULL,
    Cierre_Id int NULL,
    Pago_Fecha_Vencimiento varchar(50) NULL,
    Ticket_Id bigint NULL,
    Pago_Fecha datetime NULL,
    Pago_Numero varchar(50) NULL,
    Pago_Descripcion varchar(255) NULL,
    Pago_Aprovacion varchar(50) NULL,
    Moneda_Id int NULL,
    Banco_Id int NULL,
    MonederoTarj_Id varchar(50) NULL,
    Tarjeta_id int NULL,
    Pago_Total float NULL,
    Autorizador_Id int NULL,
    Tarjeta_Impuesto float NULL,
    Pago_Anulado int NULL,
    Pago_Total_Moneda float NULL,
    Pago_Total_Tipo_Cambio float NULL,
    Pago_Suc_Ref int NULL,
    Pago_Caj_Ref int NULL,
    Pago_Fac_Ref bigint NULL,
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
    Factura_Numero int NULL,
    Serie_id_Factura varchar(255) NULL,
    Factura_Folio_Electronico varchar(255) NULL,
    Factura_SubDoc_Tipo_Consecutivo varchar(255) NULL,
    SubDoc_id int NULL,
    Devolucion_Numero int NULL,
    Serie_id varchar(50) NULL,
    Resolucion_id varchar(50) NULL,
    SubDoc_id_Factura varchar(255) NULL,
    Resolucion_id_Factura varchar(255) NULL,
    Cierre_Id int NULL,
    Operacion_Id int NULL,
    Factura_Identificador_FE varchar(255) NULL,
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Devolucion_Id bigint NOT NULL,
    TipoDoc_Factura int NOT NULL,
    Suc_Factura int NOT NULL,
    Caja_Factura int NOT NULL,
    Factura_Id bigint NOT NULL,
    PRIMARY KEY (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Devolucion_Id, TipoDoc_Factura, Suc_Factura, Caja_Factura, Factura_Id)
)
GO
-- The contingency queue: the invoicing parts insert a row without Cola_id (020 TFactura, 012
-- TDespacho.Insertar_Cola_FE), so the key is generated; TFacturaElectronica.Procesa_Cola_Contingencia
-- works it oldest first and moves each sent row to the history.
CREATE TABLE FE_Cola_Contingencia (
    Factura_Numero_Acceso varchar(100) NULL,
    Factura_Identificador_FE varchar(255) NULL,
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
    Factura_Clave_Numerica varchar(50) NULL,
    Factura_Numero_Acceso varchar(200) NULL,
    SubDoc_id int NULL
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

-- Tables the code of this part (and its 015 facade methods) reads or writes.
-- TBarrio_FE.vb:110
CREATE TABLE Barrio (
    IdProvincia int NULL,
    IdCanton int NULL,
    IdDistrito int NULL,
    IdBarrio int NULL,
    Descripcion varchar(255) NULL,
    Fec_Actualizacion datetime NULL
)
GO

-- TCanton_FE.vb:103
CREATE TABLE Canton (
    IdProvincia int NULL,
    IdCanton int NULL,
    Descripcion varchar(255) NULL,
    Fec_Actualizacion datetime NULL
)
GO

-- TDistrito_FE.vb:117
CREATE TABLE Distrito (
    IdProvincia int NULL,
    IdCanton int NULL,
    IdDistrito int NULL,
    Descripcion varchar(255) NULL,
    Fec_Actualizacion datetime NULL
)
GO

-- TEmisor_FE.vb:109
CREATE TABLE Emisor (
    IdEmisor bigint NULL,
    NumIdentificacion bigint NULL,
    TipoIdentificacion varchar(255) NULL,
    NombreComercial varchar(255) NULL,
    NumeroAreaTel int NULL,
    NumeroTel int NULL,
    NumeroAreaFax int NULL,
    NumeroFax int NULL,
    CorreoElectronico varchar(255) NULL,
    IdProvincia varchar(255) NULL,
    IdCanton varchar(255) NULL,
    IdDistrito varchar(255) NULL,
    IdBarrio varchar(255) NULL,
    OtrasSenas varchar(255) NULL,
    Nombre varchar(255) NULL,
    NombreCertificado varchar(255) NULL,
    PinCertificado varchar(255) NULL,
    IndActivo int NULL,
    UsuarioATV varchar(255) NULL,
    ClaveATV varchar(255) NULL,
    Logo varchar(255) NULL,
    Pais varchar(255) NULL,
    PaginaWeb varchar(255) NULL,
    Fec_Actualizacion datetime NULL
)
GO

-- TFactura_FE.vb:128
CREATE TABLE Factura (
    idFactura bigint NULL,
    IdEmisor int NULL,
    IdReceptor varchar(255) NULL,
    NumConsecutivo varchar(255) NULL,
    NumDocumento varchar(255) NULL,
    FechaRegistro datetime NULL,
    EstadoHacienda varchar(255) NULL,
    TotalComprobante decimal(18,4) NULL,
    TipoDocumento bigint NULL,
    Estado int NULL,
    XMLMensajeHacienda varchar(255) NULL,
    IndError int NULL
)
GO

-- TFactura.49.vb:115
CREATE TABLE Factura_Electronica (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    TipoDoc_Id smallint NULL,
    SubDoc_Id int NULL,
    Factura_Id int NULL,
    Factura_Identificador_FE varchar(255) NULL,
    Factura_Peticion_Infile varchar(255) NULL,
    Factura_Respuesta_Infile varchar(255) NULL,
    Factura_XML_Respuesta varchar(255) NULL,
    Factura_Fecha datetime NULL,
    Factura_Error varchar(255) NULL,
    Factura_FE_Exitosa bit NULL
)
GO

-- TOrigen_FE.vb:45
CREATE TABLE Origen (
    IdOrigen varchar(255) NULL,
    Descripcion varchar(255) NULL
)
GO

-- Provincia_FE.vb:226
CREATE TABLE Provincia (
    IdProvincia int NULL,
    Descripcion varchar(255) NULL,
    Fec_Actualizacion datetime NULL
)
GO

-- Tipo_Identificacion_FE.vb:124
CREATE TABLE Tipo_Identificacion (
    TipoIdentificacion varchar(255) NULL,
    Descripcion varchar(255) NULL,
    Tipo_Formato_id int NULL,
    Tipo_Formato_Dato varchar(255) NULL,
    Tipo_Formato_Extranjero bit NULL,
    Fec_Actualizacion datetime NULL
)
GO
