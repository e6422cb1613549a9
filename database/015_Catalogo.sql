-- Tables of the Catalogo services (007 WCFCatalogo, WCFCatalogoAux over 015 TCatalogo and TBancos, which use
-- the 011 classes), read from the classes' Insert/Modify/ListKey/Record_Load. PV_Alerta: TPVAlerta.Insert reads
-- @@IDENTITY.
CREATE TABLE Banco (
    Emp_Id int NOT NULL,
    Banco_Id int NOT NULL,
    Banco_Nombre varchar(255) NULL,
    Banco_Acepta_Cheque bit NULL,
    Banco_Fec_Actualizacion datetime NULL,
    Banco_Activo bit NULL,
    Codigo_Interfaz varchar(255) NULL,
    Moneda_Id int NULL
)
GO
CREATE TABLE Departamento (
    Emp_Id int NULL,
    Depto_Id int NULL,
    Depto_Nombre varchar(255) NULL,
    Depto_Etiqueta_Titulo varchar(255) NULL,
    Depto_Meta_Descripcion varchar(255) NULL,
    Depto_Fec_Actualizacion datetime NULL,
    Depto_Imagen_Header varchar(255) NULL,
    Depto_Imagen_Menu varchar(255) NULL
)
GO
CREATE TABLE PV_Alerta (
    Emp_Id int NULL,
    PV_Alerta_Nombre varchar(255) NULL,
    PV_Alerta_Descripcion varchar(255) NULL,
    PV_Alerta_Fecha_Inicio datetime NULL,
    PV_Alerta_Fecha_Final datetime NULL,
    PV_Alerta_Activa bit NULL,
    PV_Alerta_Color varchar(255) NULL,
    PV_Alerta_Fec_Actualizacion datetime NULL,
    PV_Alerta_Fec_Creacion datetime NULL,
    PV_Alerta_Busqueda_Articulo bit NULL,
    PV_Alerta_Escaneo_Articulo bit NULL,
    PV_Alerta_Mensaje varchar(255) NULL,
    PV_Alerta_Incluir_Bitacora_Venta bit NULL,
    PV_Tipo_Alerta_Id int NULL,
    PV_Alerta_Id int IDENTITY(1,1) NOT NULL
)
GO
CREATE TABLE Marca (
    Emp_Id int NULL,
    Marca_Id int NULL,
    Marca_Nombre varchar(255) NULL,
    Marca_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Camion (
    Emp_Id int NULL,
    Camion_Id int NULL,
    Suc_Id int NULL,
    Camion_Nombre varchar(255) NULL,
    Camion_Peso_Maximo float NULL,
    Camion_Volumen float NULL,
    Camion_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Tipo_Cliente (
    Emp_Id int NULL,
    Tipo_Id int NULL,
    Tipo_Nombre varchar(255) NULL,
    Tipo_Descuento float NULL,
    Tipo_Precio int NULL,
    Tipo_Fec_Actualizacion datetime NULL,
    Tipo_Acepta_Desc_Factura_Contado float NULL,
    Tipo_Acepta_Desc_Factura_Credito float NULL,
    Tipo_Solicita_Permiso_Facturar bit NULL,
    Tipo_Cobrar_Flete_Facturas_Monto float NULL,
    Tipo_Obliga_Cargar_Monedero bit NULL
)
GO
CREATE TABLE Impuesto (
    Emp_Id int NULL,
    Impuesto_Id int NULL,
    Impuesto_Nombre varchar(255) NULL,
    Impuesto_Porcentaje float NULL,
    Impuesto_Fec_Actualizacion datetime NULL,
    Impuesto_Aplica_Venta bit NULL,
    Impuesto_Aplica_Compra bit NULL,
    Suc_Id int NULL
)
GO
-- ---- CatalogoMasTests: supplier contacts, payment authorizers per branch, till resolutions ----
CREATE TABLE Proveedor_Contacto (
    Emp_Id int NOT NULL,
    Prov_Id int NOT NULL,
    Contacto_Id int NOT NULL,
    Contacto_Nombre varchar(100) NULL,
    Contacto_Puesto varchar(100) NULL,
    Contacto_Email varchar(100) NULL,
    Contacto_Celular varchar(30) NULL,
    Contacto_Fax varchar(30) NULL,
    Contacto_Telefono varchar(30) NULL,
    Contacto_Ext varchar(10) NULL,
    Contacto_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Prov_Id, Contacto_Id)
)
GO
CREATE TABLE Autorizador_Servicio_x_Sucursal (
    Emp_Id int NOT NULL,
    Autorizador_Id int NOT NULL,
    Suc_Id int NOT NULL,
    AxS_Fec_Actualizacion datetime NULL,
    AxS_CodigoInterno varchar(255) NULL,
    PRIMARY KEY (Emp_Id, Autorizador_Id, Suc_Id)
)
GO
CREATE TABLE Caja_Resolucion (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    SubDoc_Tipo_Consecutivo varchar(10) NOT NULL,
    Detalle_Id int NOT NULL,
    Serie_Id varchar(20) NULL,
    Resolucion_Id varchar(50) NULL,
    Resolucion_Fecha datetime NULL,
    Resolucion_Fec_Ingreso datetime NULL,
    Resolucion_Doc_Inicio int NULL,
    Resolucion_Doc_Final int NULL,
    Resolucion_Estado varchar(2) NULL,
    Resolucion_Fec_Vencimiento datetime NULL,
    Resolucion_Tipo_Comprobante_FE varchar(10) NULL,
    Usuario_Id int NULL,
    Resolucion_Establecimiento int NULL,
    Resolucion_Punto_Emision int NULL,
    Fec_Ult_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Caja_Id, SubDoc_Tipo_Consecutivo, Detalle_Id)
)
GO
CREATE TABLE Empleado (
    Empleado_Id int NOT NULL PRIMARY KEY,
    Empleado_Identificador varchar(50) NULL,
    Empleado_Nombre varchar(150) NULL,
    Empleado_Registro_Huella_Obligatorio bit NULL,
    Emp_Fecha_Actualizacion datetime NULL,
    Empleado_Huella1 varchar(255) NULL,
    Empleado_Huella2 varchar(255) NULL,
    Empleado_Huella1_Varbinary varbinary(max) NULL,
    Empleado_Huella2_Varbinary varbinary(max) NULL
)
GO
CREATE TABLE Caja (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Bodega_Apartado int NULL,
    Bodega_Factura int NULL,
    Cliente_Id int NULL,
    Tipo_Id int NULL,
    SubDoc_Id int NULL,
    Vendedor_Id int NULL,
    Caja_Nombre varchar(100) NULL,
    Caja_Factura bigint NULL,
    Caja_Devolucion bigint NOT NULL DEFAULT 0,
    Caja_Recibo bigint NULL,
    Caja_Operacion bigint NULL,
    Caja_Muestra_Error bit NULL,
    Caja_Utilizada bit NULL,
    Caja_Host varchar(100) NULL,
    Caja_Apartado_Pago varchar(255) NULL,
    Caja_Facturacion_Negativa bit NULL,
    Caja_Facturacion_Pago varchar(255) NULL,
    Caja_Cantidad_Maxima_Linea decimal(18,4) NULL,
    Caja_Monto_Maximo_Linea decimal(18,4) NULL,
    Caja_Monto_Maximo_Facturado decimal(18,4) NULL,
    Caja_Monto_Maximo_Acumulado decimal(18,4) NULL,
    Caja_Monto_Maximo_Acumulado_Bloqueo decimal(18,4) NULL,
    Caja_Fec_Actualizacion datetime NULL,
    Caja_Express bit NULL,
    Caja_Apartado bigint NULL,
    Caja_Enviar_Facturas_MonitorDesp bit NULL,
    Caja_Fec_Ult_Cierre_Z datetime NOT NULL DEFAULT '1900-01-01',
    Caja_Fec_Ult_Cierre_Z_Mensual datetime NOT NULL DEFAULT '1900-01-01',
    Caja_Journal bit NULL,
    Caja_Transaccion_Ficohsa bit NULL,
    Caja_Anulacion varchar(255) NULL,
    Caja_CreditoFiscal varchar(255) NULL,
    Caja_Nota varchar(255) NULL,
    Caja_Ticket varchar(255) NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Caja_Id)
)
GO
CREATE TABLE SubDocumento (
    Emp_Id int NOT NULL,
    SubDoc_Id int NOT NULL,
    SubDoc_Nombre varchar(100) NULL,
    Doc_Id int NOT NULL,
    SubDoc_Tipo_Consecutivo varchar(10) NULL,
    SubDoc_EsFacturaElectronica bit NULL,
    Consecutivo bigint IDENTITY(1,1) NOT NULL,
    SubDoc_Comportamiento varchar(255) NULL,
    SubDoc_Control_Resolucion bit NULL,
    SubDoc_DevuelveFP varchar(255) NULL,
    SubDoc_EsAnulacion bit NULL,
    SubDoc_Fec_Actualizacion datetime NULL,
    SubDoc_Id_Referencia bigint NULL,
    SubDoc_Solicita_Identificacion_Monto float NULL,
    SubDoc_Solicita_Identificacion_PV varchar(255) NULL,
    PRIMARY KEY (Emp_Id, Doc_Id, SubDoc_Id)
)
GO
CREATE TABLE Articulo_Sugerido (
    Emp_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Sustituto_Id varchar(50) NOT NULL,
    Articulo_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Articulo_Id, Sustituto_Id)
)
GO
CREATE TABLE Articulo_X_Bodega (
    CC_id int NULL,
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    AxB_Comprometido decimal(18,4) NULL,
    AxB_Existencia decimal(18,4) NULL,
    AxB_Existencia_Consignacion decimal(18,4) NULL,
    AxB_Existencia_Firme decimal(18,4) NULL,
    AxB_Posicion_A1 varchar(50) NULL,
    AxB_Posicion_A2 varchar(50) NULL,
    AxB_Posicion_A3 varchar(50) NULL,
    AxB_Posicion_B1 varchar(50) NULL,
    AxB_Posicion_B2 varchar(50) NULL,
    AxB_Posicion_B3 varchar(50) NULL,
    AxB_Posicion_A1_id int NULL,
    AxB_Posicion_A2_id int NULL,
    AxB_Posicion_A3_id int NULL,
    AxB_Posicion_B1_id int NULL,
    AxB_Posicion_B2_id int NULL,
    AxB_Posicion_B3_id int NULL,
    AxB_Promedio_Diario decimal(18,4) NULL,
    AxB_Promedio_Estacion decimal(18,4) NULL,
    AxB_Activo bit NULL,
    AxB_Fec_Actualizacion datetime NULL,
    AxB_Cant_Ult_Compra float NULL,
    AxB_Fec_Ult_Compra datetime NULL,
    AxB_Fec_Ult_Entrada datetime NULL,
    AxB_Fec_Ult_Salida datetime NULL,
    AxB_Fec_Ult_Venta datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id)
)
GO
CREATE TABLE Incidencia_Empleado (
    Emp_id int NOT NULL,
    Suc_id int NOT NULL,
    Empleado_Id int NOT NULL,
    Inc_id int NOT NULL,
    Usuario_Identificador varchar(50) NULL,
    Inc_Estado int NULL,
    Inc_Fecha_Ingreso datetime NULL,
    Usuario_id int NULL,
    Inc_Fecha_Salida datetime NULL,
    Inc_Tipo_Validacion int NULL,
    Inc_Param_Validacion int NULL,
    Inc_Param_Modulo int NULL,
    Inc_Tipo_Validacion_Salida int NULL,
    Inc_Param_Validacion_Salida int NULL,
    Inc_Param_Modulo_Salida int NULL,
    Inc_Caja int NULL,
    Inc_Modulo int NULL,
    PRIMARY KEY (Emp_id, Suc_id, Empleado_Id, Inc_id)
)
GO
CREATE TABLE FE_Identificacion_Tributaria (
    Identificacion_Id varchar(50) NOT NULL PRIMARY KEY,
    Identificacion_Formato int NULL,
    Identificacion_Nombre varchar(255) NULL,
    Identificacion_Telefono varchar(50) NULL,
    Identificacion_EMail varchar(255) NULL,
    Identificacion_EMail_CC varchar(255) NULL,
    Identificacion_Direccion varchar(255) NULL,
    Identificacion_Actividad varchar(50) NULL,
    Identificacion_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE SubDocumento_Tipo_Consecutivo (
    SubDoc_Tipo_Destino varchar(255) NULL,
    SubDoc_Tipo_Consecutivo varchar(10) NOT NULL PRIMARY KEY,
    SubDoc_Tipo_Es_Sucursal_FE bit NULL,
    SubDoc_Tipo_Nombre varchar(200) NULL,
    SubDoc_Tipo_Consecutivo_Cliente_FE bit NULL,
    SubDoc_Codigo_Interfaz varchar(255) NULL,
    SubDoc_Tipo_Consecutivo_Abreviatura varchar(255) NULL
)
GO
CREATE TABLE Receptor (
    IdEmisor int NULL,
    Id bigint NOT NULL PRIMARY KEY,
    Nombre varchar(200) NULL,
    TipoIdentificacion varchar(10) NULL,
    NumIdentificacion varchar(50) NULL,
    NumIdentificacion_Con_Formato varchar(50) NULL,
    NumIdentificacionExtranjero varchar(50) NULL,
    NombreComercial varchar(200) NULL,
    IdProvincia varchar(10) NULL,
    IdCanton varchar(10) NULL,
    IdDistrito varchar(10) NULL,
    IdBarrio varchar(10) NULL,
    OtrasSenas varchar(500) NULL,
    CodigoPaisTel varchar(10) NULL,
    NumeroTel varchar(30) NULL,
    CodigoPaisFax varchar(10) NULL,
    NumeroFax varchar(30) NULL,
    CorreoElectronico varchar(200) NULL,
    Identificacion_Formato int NULL,
    Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Tipo_Exoneracion (
    Consecutivo bigint NULL,
    Emp_Id int NOT NULL,
    Tipo_Exoneracion_Id int NOT NULL,
    Tipo_Exoneracion_Nombre varchar(200) NULL,
    Tipo_Exoneracion_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Tipo_Exoneracion_Id)
)
GO
