-- Tables of the CatalogoAux2 / CatalogoAux3 services (007 WCFCatalogoAux2, WCFCatalogoAux3 over 015 TCatalogo,
-- TFacturacion and TExpress, which use 011 and 020 classes). Columns read from the classes' Insert/Modify/Record_Load.
CREATE TABLE PV_Lista_Precios_Encabezado (
    Emp_Id int NOT NULL,
    ListaP_Id int NOT NULL,
    ListaP_Nombre varchar(255) NULL,
    ListaP_Desde datetime NULL,
    ListaP_Hasta datetime NULL,
    ListaP_Activa bit NULL,
    ListaP_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, ListaP_Id)
)
GO
CREATE TABLE Monedero_Plan (
    Emp_id int NOT NULL,
    Monedero_id int NOT NULL,
    Monedero_Nombre varchar(255) NULL,
    Monedero_Desde datetime NULL,
    Monedero_Hasta datetime NULL,
    Monedero_Limite_Uso datetime NULL,
    Monedero_Estado bit NULL,
    Monedero_Acum_Sig_Compra bit NULL,
    Monedero_Activacion_Site bit NULL,
    Monedero_Asigna_Puntos_Site bit NULL,
    Monedero_Monto_Minimo decimal(18,4) NULL,
    Monedero_Monto_Minimo_Canje decimal(18,4) NULL,
    Aplica_Cliente bit NULL,
    Aplica_Validacion_Edad bit NULL,
    Edad_Minima_Permitida int NULL,
    Valida_Numero_Tarjeta bit NULL,
    Monedero_Monto_Maximo_Acumulado decimal(18,4) NULL,
    Dias_Inactividad_Limpieza_Saldo int NULL,
    Marca_Comercial_Id int NULL,
    Monedero_Acumula_FP_Monedero bit NULL,
    Monedero_Formula_Acum int NULL,
    Monedero_Hora_Inicio datetime NULL,
    Monedero_Hora_Final datetime NULL,
    Monedero_Dia1 bit NULL,
    Monedero_Dia2 bit NULL,
    Monedero_Dia3 bit NULL,
    Monedero_Dia4 bit NULL,
    Monedero_Dia5 bit NULL,
    Monedero_Dia6 bit NULL,
    Monedero_Dia7 bit NULL,
    Monedero_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, Monedero_id)
)
GO
CREATE TABLE Inv_Posicion_X (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Posicion_X_Id int NOT NULL,
    Posicion_X_Nombre varchar(255) NULL,
    Impresor_Id int NULL,
    Posicion_X_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Bodega_Id, Posicion_X_Id)
)
GO
CREATE TABLE Empresa_Min_Max (
    Emp_Id int NOT NULL,
    PV_Min decimal(18,4) NOT NULL,
    PV_Max decimal(18,4) NOT NULL,
    Rotacion_Dias bit NULL,
    Minimo decimal(18,4) NULL,
    Maximo decimal(18,4) NULL,
    EMM_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, PV_Min, PV_Max)
)
GO
CREATE TABLE Cadena_Impuesto_Cuenta_Conta (
    Impuesto_Cuenta_Conta varchar(255) NULL,
    Impuesto_Cuenta_Nombre varchar(255) NULL,
    Impuesto_Fecha_Modifica datetime NULL,
    Impuesto_Usuario_Modifica bigint NULL,
    Impuesto_Fec_Actualizacion datetime NULL,
    Emp_id int NOT NULL,
    Cadena_id int NOT NULL,
    Impuesto_id int NOT NULL,
    Impuesto_Tipo int NOT NULL,
    Impuesto_Fecha_Crea datetime NULL,
    Impuesto_Usuario_Crea bigint NULL,
    PRIMARY KEY (Emp_id, Cadena_id, Impuesto_id, Impuesto_Tipo)
)
GO
CREATE TABLE COMI_Comision (
    Emp_Id int NOT NULL,
    Comision_Id int NOT NULL,
    Comision_Nombre varchar(255) NULL,
    Comision_Contado bit NULL,
    Comision_Creditos bit NULL,
    Comision_Recibos bit NULL,
    Comision_Calculo int NULL,
    Comision_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Comision_Id)
)
GO
CREATE TABLE PV_Bonificacion_Encabezado (
    Emp_id int NOT NULL,
    Bonificacion_id int NOT NULL,
    Articulo_Id varchar(255) NULL,
    Bonificacion_Cantidad decimal(18,4) NULL,
    Bonificacion_Fecha_Inicio datetime NULL,
    Bonificacion_Fecha_Fin datetime NULL,
    Usuario_id int NULL,
    Bonificacion_Fecha_Ingreso datetime NULL,
    Bonificacion_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, Bonificacion_id)
)
GO
CREATE TABLE Factura_Tipo (
    Emp_id int NOT NULL,
    Factura_Tipo_id int NOT NULL,
    Factura_Tipo_Nombre varchar(255) NULL,
    Factura_Tipo_Local bit NULL,
    Factura_Tipo_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, Factura_Tipo_id)
)
GO
CREATE TABLE Incoterm (
    Emp_Id int NOT NULL,
    Incoterm_Id int NOT NULL,
    Incoterm_Nombre varchar(255) NULL,
    Incoterm_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Incoterm_Id)
)
GO
CREATE TABLE Preguntas (
    Emp_id int NOT NULL,
    Pregunta_id int NOT NULL,
    Pregunta_Descripcion varchar(255) NULL,
    Pregunta_Tipo int NULL,
    Pregunta_Activa bit NULL,
    Pregunta_Fecha_Inicial datetime NULL,
    Pregunta_Fecha_Final datetime NULL,
    Pregunta_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, Pregunta_id)
)
GO
CREATE TABLE Taller (
    Emp_Id int NOT NULL,
    Taller_Id int NOT NULL,
    Taller_Nombre varchar(255) NULL,
    Taller_Encargado varchar(255) NULL,
    Taller_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Taller_Id)
)
GO
-- Proveedor_Agencia is in 008_Compras.sql; the agency columns the Aux3 jobs write:
ALTER TABLE Proveedor_Agencia ADD Agencia_Cedula varchar(255) NULL
GO
ALTER TABLE Proveedor_Agencia ADD Agencia_Direccion varchar(255) NULL
GO
ALTER TABLE Proveedor_Agencia ADD Agencia_Fax varchar(255) NULL
GO
ALTER TABLE Proveedor_Agencia ADD Agencia_Telefono varchar(255) NULL
GO
ALTER TABLE Proveedor_Agencia ADD Agencia_Administrador varchar(255) NULL
GO
ALTER TABLE Proveedor_Agencia ADD Agencia_GLN varchar(255) NULL
GO
ALTER TABLE Proveedor_Agencia ADD Agencia_Fec_Actualizacion datetime NULL
GO
ALTER TABLE Proveedor_Agencia ADD Agencia_distribuye bit NULL
GO
ALTER TABLE Proveedor_Agencia ADD Agencia_descuento_financiero decimal(18,4) NULL
GO
ALTER TABLE Proveedor_Agencia ADD Agencia_dias_reposicion int NULL
GO
ALTER TABLE Proveedor_Agencia ADD Agencia_Factura_Manual bit NULL
GO
CREATE TABLE articulo_especif_definicion (
    Espec_Id int NOT NULL,
    Espec_Nombre varchar(255) NULL,
    Espec_Tipo varchar(255) NULL,
    Espec_Tipo_Busqueda varchar(255) NULL,
    Espec_Orden int NULL,
    Espec_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Espec_Id)
)
GO
CREATE TABLE Factura_Observacion (
    Observ_Id int NOT NULL,
    Observ_Nombre varchar(255) NULL,
    Observ_Tipo varchar(255) NULL,
    Observ_Tipo_Busqueda varchar(255) NULL,
    Observ_Orden int NULL,
    Observ_Columna bit NULL,
    Observ_Imprime bit NULL,
    Observ_Activa bit NULL,
    Observ_ActivarMultiple bit NULL,
    Observ_Imprimir bit NOT NULL DEFAULT 0,
    Observ_Relacion int NOT NULL DEFAULT 0,
    Observ_Agregar bit NOT NULL DEFAULT 0,
    Observ_Ultimo_Carga datetime NOT NULL DEFAULT '1900-01-01',
    Observ_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Observ_Id)
)
GO
CREATE TABLE Comision_Encabezado (
    Emp_Id int NOT NULL,
    Comision_Id int NOT NULL,
    Comision_Nombre varchar(255) NULL,
    Comision_Fecha datetime NULL,
    Comision_Fecha_Inicial datetime NULL,
    Comision_Fecha_Final datetime NULL,
    Comision_Estado varchar(255) NULL,
    Comision_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Comision_Id)
)
GO
CREATE TABLE Noticias (
    Emp_id int NOT NULL,
    Noticias_id bigint NOT NULL,
    Noticias_Descripcion varchar(255) NULL,
    Noticias_Activo bit NULL,
    Noticias_Fecha_Inicial datetime NULL,
    Noticias_Fecha_Final datetime NULL,
    Fec_Ult_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, Noticias_id)
)
GO
CREATE TABLE Temporada (
    Emp_Id int NOT NULL,
    Temporada_Id int NOT NULL,
    Temporada_Descripcion varchar(255) NULL,
    Temporada_Inicia varchar(255) NULL,
    Temporada_Finaliza varchar(255) NULL,
    Temporada_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Temporada_Id)
)
GO
CREATE TABLE Tipo_Gasto (
    Emp_id int NOT NULL,
    TipoGasto_id int NOT NULL,
    TipoGasto_Nombre varchar(255) NULL,
    TipoGasto_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, TipoGasto_id)
)
GO
CREATE TABLE Entrega_Direcciones (
    Emp_id int NOT NULL,
    Entrega_id int NOT NULL,
    Entrega_Nombre varchar(255) NULL,
    Entrega_Direccion varchar(255) NULL,
    Entrega_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, Entrega_id)
)
GO
CREATE TABLE Taller_Parametros (
    Emp_Id int NOT NULL,
    Taller_Id int NOT NULL,
    Parametro_Nombre varchar(100) NOT NULL,
    Parametro_Valor varchar(255) NULL,
    Parametro_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Taller_Id, Parametro_Nombre)
)
GO
CREATE TABLE Caja_Lector (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Lector_Puerto varchar(50) NULL,
    Lector_BitsXSegundo int NULL,
    Lector_BitDato int NULL,
    Lector_Paridad varchar(20) NULL,
    Lector_ParadaBit int NULL,
    Lector_ControlFujo varchar(20) NULL,
    Lector_InicioCodigo int NULL,
    Lector_FinalCodigo int NULL,
    Lector_CodigoPeso varchar(20) NULL,
    Lector_InicioPeso int NULL,
    Lector_FinalPeso int NULL,
    Caja_Lector_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Caja_Id)
)
GO
CREATE TABLE Cliente_Tarjeta (
    Emp_Id int NOT NULL,
    Cliente_Id bigint NOT NULL,
    Tarjeta_Detalle_Id int NOT NULL,
    Tarjeta_Id int NULL,
    Tarjeta_Nombre varchar(100) NULL,
    Tarjeta_Numero varchar(50) NULL,
    Tarjeta_Vence varchar(10) NULL,
    Tarjeta_Codigo varchar(10) NULL,
    Tarjeta_Fec_Ult_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Cliente_Id, Tarjeta_Detalle_Id)
)
GO
CREATE TABLE Autorizador_Tarjeta (
    Emp_Id int NOT NULL,
    Autorizador_Id int NOT NULL,
    Autorizador_Nombre varchar(100) NULL,
    Autorizador_Codigo varchar(50) NULL,
    Autorizador_Activo bit NULL,
    Autorizador_Cierre_Automatico bit NULL,
    Autorizador_Monto_Minimo_Voucher decimal(18,2) NULL,
    Autorizador_Terminal_Operacion varchar(50) NULL,
    Consecutivo int NULL,
    Autorizador_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Autorizador_Id)
)
GO
CREATE TABLE Articulo_x_Proveedor (
    Emp_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Prov_Id int NOT NULL,
    Prov_Parte varchar(50) NULL,
    Prov_Principal bit NULL,
    Prov_costo float NULL,
    Prov_Desc_Financiero float NULL,
    Prov_Desc_Comercial float NULL,
    Prov_Disponible bit NULL,
    Prov_Factor_Empaque float NULL,
    Prov_Impuesto_Especifico float NULL,
    Prov_Monto_Estiba float NULL,
    Prov_Bonificacion_Monto float NULL,
    Prov_Precio_Maximo decimal(18,4) NULL,
    Prov_Fec_Actualizacion datetime NULL,
    AXP_Costo float NULL,
    AXP_Parte varchar(255) NULL,
    PRIMARY KEY (Emp_Id, Articulo_Id, Prov_Id)
)
GO
CREATE TABLE Inv_Pedido_Web_Estatus (
    Emp_id int NOT NULL,
    Suc_id int NOT NULL,
    Prefactura_id bigint NOT NULL,
    Pedidoweb_id bigint NOT NULL,
    Pedidoweb_Suc_id int NULL,
    Cliente_Id bigint NULL,
    Estado_id int NULL,
    Prefactura_Fecha datetime NULL,
    Pedidoweb_Cantidad_Lineas bigint NULL,
    Pedidoweb_Fec_Ult_Actualizacion datetime NULL,
    Pedidoweb_Observacion varchar(500) NULL,
    PRIMARY KEY (Emp_id, Suc_id, Prefactura_id, Pedidoweb_id)
)
GO
CREATE TABLE Inv_Pedido_Web_Estatus_Detalle (
    Emp_id int NOT NULL,
    Suc_id int NOT NULL,
    Prefactura_id bigint NOT NULL,
    Pedidoweb_id bigint NOT NULL,
    Detalle_id int NOT NULL,
    Estado_id int NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Suc_id int NULL,
    Detalle_Caja_id int NULL,
    Detalle_Tipo_Documento int NULL,
    Detalle_Documento_id bigint NULL,
    Detalle_Prov_id int NULL,
    Detalle_Agencia_id int NULL,
    Usuario_id int NULL,
    Detalle_Observacion varchar(500) NULL,
    PRIMARY KEY (Emp_id, Suc_id, Prefactura_id, Pedidoweb_id, Detalle_id)
)
GO
CREATE TABLE Articulo_Sustituto (
    Emp_Id int NOT NULL,
    Sustituto_Id int NOT NULL,
    Sustituto_Nombre varchar(200) NULL,
    Sustituto_Estado varchar(10) NULL,
    Usuario_Id int NULL,
    Sustituto_Fec_Actualizacion datetime NULL,
    Articulo_Id varchar(255) NULL,
    PRIMARY KEY (Emp_Id, Sustituto_Id)
)
GO
CREATE TABLE Articulo_Sustituto_Detalle (
    Emp_Id int NOT NULL,
    Sustituto_Id int NOT NULL,
    Articulo_Id varchar(50) NOT NULL,
    Sustituto_Tipo varchar(10) NULL,
    Sustituto_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Sustituto_Id, Articulo_Id)
)
GO
CREATE TABLE Cliente_Afiliado (
    Emp_Id int NOT NULL,
    Cliente_Id bigint NOT NULL,
    Afiliado_Id int NOT NULL,
    Afiliado_Nombre varchar(200) NULL,
    Afiliado_CodigoInterno varchar(50) NULL,
    Afiliado_Parentesco varchar(50) NULL,
    Afiliado_Estado varchar(1) NULL,
    Afiliado_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Cliente_Id, Afiliado_Id)
)
GO

-- 015_WELVAVEXControlBussness/src/TLealtad.vb:422
CREATE TABLE Exp_Factura_Express (
    Emp_Id int NULL,
    Suc_Id int NULL,
    TipoDoc_id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Cierre_Id int NULL
)
GO
-- 015_WELVAVEXControlBussness/src/TLealtad.vb:419
CREATE TABLE Exp_Orden_Pago_Par (
    Pago_Orden_Id_Interfaz varchar(255) NULL,
    Emp_Id int NULL,
    CC_Id int NULL,
    Suc_Id int NULL,
    Orden_Id int NULL,
    Tipo_Id int NULL,
    Pago_Total float NULL,
    Pago_Id int NULL,
    Pago_Fecha datetime NULL,
    Pago_Numero varchar(255) NULL,
    Pago_Descripcion varchar(255) NULL,
    Pago_Aprovacion varchar(255) NULL,
    Moneda_Id int NULL,
    MonederoTarj_Id varchar(255) NULL,
    Tarjeta_Id int NULL,
    Pago_Total_Moneda decimal(18,4) NULL,
    Pago_Total_Tipo_Cambio decimal(18,4) NULL
)
GO
-- 015_WELVAVEXControlBussness/src/TSincronizacion.vb:928
CREATE TABLE Monedero_Bitacora_Acum (
    Terminal_Id varchar(100) NULL,
    Bitacora_Fecha_Aplicacion datetime NULL,
    Bitacora_Estado int NULL,
    Bitacora_Num_Intentos varchar(255) NULL,
    Bitacora_Id bigint NULL,
    Emp_Id int NULL,
    TipoDoc_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Bitacora_Fecha datetime NULL
)
GO
