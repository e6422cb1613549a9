-- Part 020 (Facturacion): the tables its jobs TEnvioCorreo.ProcesaColaCorreo and
-- TEnvioWhatsApp.ProcesaColaWhatsApp read and write, and the general settings they load
-- (TParametrosGeneral.Load).

CREATE TABLE Parametro_Generales (
    Nivel varchar(100) NULL,
    Parametro_Nombre varchar(100) NOT NULL PRIMARY KEY,
    Parametro_Valor varchar(max) NULL
)
GO
-- Consecutivo is supplied by the table: the queue's writer (011 TcolaEnviaCorreo.Insert) leaves it out.
CREATE TABLE PV_Cola_Envio_Correo (
    Consecutivo bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id int NOT NULL,
    Cola_Monto float NULL,
    Cola_Detalle varchar(max) NULL,
    Cola_Fecha datetime NULL,
    Cola_Ultimo_Envio datetime NULL,
    Cola_Correo varchar(500) NULL,
    Cola_Intento int NOT NULL DEFAULT 0,
    Cola_MSG_Error varchar(max) NULL,
    FacturaTipo_Id int NULL,
    Cola_Telefono varchar(50) NULL
)
GO
CREATE TABLE PV_Cola_Envio_Correo_Histo (
    Emp_Id int NOT NULL,
    TipoDoc_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Caja_Id int NOT NULL,
    Factura_Id int NOT NULL,
    Cola_Monto float NULL,
    Cola_Fecha datetime NULL,
    Cola_Ultimo_Envio datetime NULL,
    Cola_Fecha_Procesado datetime NULL,
    Cola_Correo varchar(500) NULL,
    FacturaTipo_Id int NULL,
    Cola_Telefono varchar(50) NULL
)
GO

-- Tables the code of this part (and its 015 facade methods) reads or writes.
-- TApartado.vb:949
CREATE TABLE Apartado_Detalle (
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Detalle_Cantidad float NULL,
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Consecutivo bigint NULL,
    Bodega_Id int NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Saldo float NULL,
    Detalle_Costo_Unitario float NULL,
    Detalle_Costo_Unitario_Dolar float NULL,
    Detalle_Tipo_Cambio float NULL,
    Detalle_Precio_Unitario decimal(18,4) NULL,
    Detalle_Descuento_Monto float NULL,
    Detalle_Descuento_Porc float NULL,
    Detalle_Impuesto_Monto float NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Puntaje decimal(18,4) NULL,
    Detalle_Total float NULL,
    Detalle_AcumMonedero float NULL,
    Detalle_PorcMonedero float NULL,
    Detalle_Regalo bit NULL,
    Detalle_Tiene_Serie bit NULL,
    Detalle_Gasto_Monto float NULL,
    Detalle_Articulo_Nombre varchar(255) NULL,
    Detalle_Unidad_Simbolo varchar(20) NULL,
    Detalle_Peso_Total float NULL,
    Detalle_Precio_Original float NULL
)
GO

-- TApartadoEncabezado.5.vb:129
CREATE TABLE Apartado_Detalle_Descuento (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Descuento_Id int NULL,
    Descuento_Nombre float NULL,
    Descuento_Monto float NULL,
    Descuento_Porcentaje float NULL,
    Descuento_Origen float NULL,
    Consecutivo bigint NULL
)
GO

-- TApartadoEncabezado.5.vb:17
CREATE TABLE Apartado_Detalle_Impuestos (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Cant float NULL,
    Impuesto_Precio float NULL,
    TipoDoc_id int NULL,
    Consecutivo bigint NULL
)
GO

-- TApartadoEncabezado.7.vb:208
CREATE TABLE Apartado_Detalle_Observacion (
    Consecutivo bigint NULL,
    Emp_Id smallint NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Observ_Id int NULL,
    FacObs_Valor float NULL,
    FacObs_Fec_Actualizacion datetime NULL,
    GrupoObs_Id int NULL,
    Observ_Custom_Id int NULL,
    FacObs_Nombre varchar(255) NULL
)
GO

-- TApartadoEncabezado.7.vb:258
CREATE TABLE Apartado_Detalle_Promocion (
    Consecutivo bigint NULL,
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Promocion_Tipo varchar(255) NULL,
    Promocion_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Precio float NULL
)
GO

-- TApartadoEncabezado.3.vb:307
CREATE TABLE Apartado_Detalle_Serie (
    Emp_id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_id smallint NULL,
    Caja_id smallint NULL,
    Factura_id int NULL,
    Articulo_id varchar(255) NULL,
    Detalle_Fecha datetime NULL,
    Detalle_DiasGarantia int NULL,
    Detalle_ID int NULL,
    Detalle_Serie varchar(255) NULL,
    Detalle_Devuelto bit NULL,
    Detalle_Fecha_Dev datetime NULL,
    Consecutivo bigint NULL
)
GO

-- TFacturaLinea.17.vb:38
CREATE TABLE Aseguradora (
    Aseguradora_Nombre varchar(255) NULL,
    Aseguradora_Activa bit NULL,
    Usuario_Id int NULL,
    GrupoObs_Id int NULL,
    Aseguradora_Imprime_Ticket bit NULL,
    Aseguradora_Interfaz_Externa bit NULL,
    Aseguradora_Nombre_Interfaz varchar(255) NULL,
    Aseguradora_URL_Interfaz varchar(255) NULL,
    Aseguradora_Usuario_Interfaz varchar(255) NULL,
    Aseguradora_Password_Interfaz varchar(255) NULL,
    Aseguradora_Publicacion_Interfaz int NULL,
    Aseguradora_Fec_Actualizacion datetime NULL,
    Aseguradora_Copago_Desc_Financiero bit NULL,
    Aseguradora_Digita_Poliza_No_Existe bit NULL,
    Aseguradora_Formula_Copago int NULL,
    Aseguradora_Acumula_Monedero bit NULL,
    Doc_Id int NULL,
    SubDoc_Id int NULL,
    Aseguradora_SubDoc_Defecto bit NULL,
    Aseguradora_Descuento_Articulo bit NULL,
    Aseguradora_Descuento_Nota bit NULL,
    Aseguradora_Imprime_Copago bit NULL,
    Aseguradora_Id int IDENTITY(1,1) NOT NULL,
    Emp_Id smallint NULL
)
GO

-- TFacturaLinea.17.vb:38
CREATE TABLE Aseguradora_Articulo (
    ArticuloAseg_Fec_Actualizacion datetime NULL,
    Aseguradora_Articulo_Id int IDENTITY(1,1) NOT NULL,
    Aseguradora_Id int NULL,
    Aseguradora_Articulo_Descuento float NULL,
    Articulo_Id varchar(255) NULL
)
GO

-- TCXCRecibo.11.vb:67 (first seen in 025)
CREATE TABLE Caja_Cierre (
    Emp_id smallint NOT NULL,
    Suc_id smallint NOT NULL,
    Caja_id smallint NOT NULL,
    Cierre_id int NOT NULL,
    Cierre_Estado varchar(255) NOT NULL DEFAULT '',
    Usuario_Id int NOT NULL DEFAULT 0,
    Operacion_id int NOT NULL DEFAULT 0,
    Cierre_Fecha_Apertura datetime NULL,
    Cierre_Fecha_Cierre datetime NULL,
    Cierre_Monto_Apertura_Efect float NOT NULL DEFAULT 0,
    Cierre_Monto_Apertura_Art float NOT NULL DEFAULT 0,
    Cierre_Retiro_Monto_Apertura float NOT NULL DEFAULT 0,
    Cierre_En_Local varchar(255) NOT NULL DEFAULT '',
    Cierre_FP_Efectivo float NOT NULL DEFAULT 0,
    Cierre_FP_Tarjeta float NOT NULL DEFAULT 0,
    Cierre_FP_Cheque float NOT NULL DEFAULT 0,
    Cierre_FP_Cupon float NOT NULL DEFAULT 0,
    Cierre_FP_Monedero float NOT NULL DEFAULT 0,
    Cierre_FP_NotaCredito float NOT NULL DEFAULT 0,
    Cierre_FP_Puntos float NOT NULL DEFAULT 0,
    Cierre_FP_CoPago float NOT NULL DEFAULT 0,
    Cierre_Ret_Efectivo float NOT NULL DEFAULT 0,
    Cierre_Ret_Tarjeta float NOT NULL DEFAULT 0,
    Cierre_Ret_Cheque float NOT NULL DEFAULT 0,
    Cierre_Ret_Cupon float NOT NULL DEFAULT 0,
    Cierre_Ret_Monedero float NOT NULL DEFAULT 0,
    Cierre_Ret_NotaCredito float NOT NULL DEFAULT 0,
    Cierre_Devoluciones float NOT NULL DEFAULT 0,
    Cierre_Devoluciones_Credito float NOT NULL DEFAULT 0,
    Cierre_Devoluciones_Efectivo float NOT NULL DEFAULT 0,
    Cierre_Deposito varchar(255) NOT NULL DEFAULT '',
    Cierre_Redondeo float NOT NULL DEFAULT 0,
    Cierre_Inicial_TC int NOT NULL DEFAULT 0,
    Cierre_Final_TC int NOT NULL DEFAULT 0,
    Cierre_Articulos_TC int NOT NULL DEFAULT 0,
    Cierre_Exento_TC float NOT NULL DEFAULT 0,
    Cierre_Gravado_TC float NOT NULL DEFAULT 0,
    Cierre_Descuento_TC float NOT NULL DEFAULT 0,
    Cierre_Impuesto_TC float NOT NULL DEFAULT 0,
    Cierre_Redondeo_TC float NOT NULL DEFAULT 0,
    Cierre_Creditos_TC float NOT NULL DEFAULT 0,
    Cierre_Devoluciones_TC float NOT NULL DEFAULT 0,
    Cierre_Notas_Credito_TC float NOT NULL DEFAULT 0,
    Cierre_No_Creditos_TC int NOT NULL DEFAULT 0,
    Cierre_No_Devoluciones_TC int NOT NULL DEFAULT 0,
    Cierre_No_Notas_Credito_TC int NOT NULL DEFAULT 0,
    Cierre_No_Contados_TC int NOT NULL DEFAULT 0,
    Cierre_Articulos_FC int NOT NULL DEFAULT 0,
    Cierre_Exento_FC float NOT NULL DEFAULT 0,
    Cierre_Gravado_FC float NOT NULL DEFAULT 0,
    Cierre_Descuento_FC float NOT NULL DEFAULT 0,
    Cierre_Impuesto_FC float NOT NULL DEFAULT 0,
    Cierre_Redondeo_FC float NOT NULL DEFAULT 0,
    Cierre_Creditos_FC float NOT NULL DEFAULT 0,
    Cierre_Devoluciones_FC float NOT NULL DEFAULT 0,
    Cierre_Notas_Credito_FC float NOT NULL DEFAULT 0,
    Cierre_No_Creditos_FC int NOT NULL DEFAULT 0,
    Cierre_No_Devoluciones_FC int NOT NULL DEFAULT 0,
    Cierre_No_Notas_Credito_FC int NOT NULL DEFAULT 0,
    Cierre_No_Contados_FC int NOT NULL DEFAULT 0,
    Cierre_Articulos_CF int NOT NULL DEFAULT 0,
    Cierre_Exento_CF float NOT NULL DEFAULT 0,
    Cierre_Gravado_CF float NOT NULL DEFAULT 0,
    Cierre_Descuento_CF float NOT NULL DEFAULT 0,
    Cierre_Impuesto_CF float NOT NULL DEFAULT 0,
    Cierre_Redondeo_CF float NOT NULL DEFAULT 0,
    Cierre_Creditos_CF float NOT NULL DEFAULT 0,
    Cierre_Devoluciones_CF float NOT NULL DEFAULT 0,
    Cierre_Notas_Credito_CF float NOT NULL DEFAULT 0,
    Cierre_No_Creditos_CF int NOT NULL DEFAULT 0,
    Cierre_No_Devoluciones_CF int NOT NULL DEFAULT 0,
    Cierre_No_Notas_Credito_CF int NOT NULL DEFAULT 0,
    Cierre_No_Contados_CF int NOT NULL DEFAULT 0,
    Cierre_Articulos_NC int NOT NULL DEFAULT 0,
    Cierre_Exento_NC float NOT NULL DEFAULT 0,
    Cierre_Gravado_NC float NOT NULL DEFAULT 0,
    Cierre_Descuento_NC float NOT NULL DEFAULT 0,
    Cierre_Impuesto_NC float NOT NULL DEFAULT 0,
    Cierre_Redondeo_NC float NOT NULL DEFAULT 0,
    Cierre_Creditos_NC float NOT NULL DEFAULT 0,
    Cierre_Devoluciones_NC float NOT NULL DEFAULT 0,
    Cierre_Notas_Credito_NC float NOT NULL DEFAULT 0,
    Cierre_No_Creditos_NC int NOT NULL DEFAULT 0,
    Cierre_No_Devoluciones_NC int NOT NULL DEFAULT 0,
    Cierre_No_Notas_Credito_NC int NOT NULL DEFAULT 0,
    Cierre_No_Contados_NC int NOT NULL DEFAULT 0,
    Cierre_Articulos_ND int NOT NULL DEFAULT 0,
    Cierre_Exento_ND float NOT NULL DEFAULT 0,
    Cierre_Gravado_ND float NOT NULL DEFAULT 0,
    Cierre_Descuento_ND float NOT NULL DEFAULT 0,
    Cierre_Impuesto_ND float NOT NULL DEFAULT 0,
    Cierre_Redondeo_ND float NOT NULL DEFAULT 0,
    Cierre_Creditos_ND float NOT NULL DEFAULT 0,
    Cierre_Devoluciones_ND float NOT NULL DEFAULT 0,
    Cierre_Notas_Credito_ND float NOT NULL DEFAULT 0,
    Cierre_No_Creditos_ND int NOT NULL DEFAULT 0,
    Cierre_No_Devoluciones_ND int NOT NULL DEFAULT 0,
    Cierre_No_Notas_Credito_ND int NOT NULL DEFAULT 0,
    Cierre_No_Contados_ND int NOT NULL DEFAULT 0,
    Cierre_Z_id int NOT NULL DEFAULT 0,
    Cierre_Articulos float NOT NULL DEFAULT 0,
    Cierre_Costo float NOT NULL DEFAULT 0,
    Cierre_Exento float NOT NULL DEFAULT 0,
    Cierre_Exento_Bruto float NOT NULL DEFAULT 0,
    Cierre_Gravado float NOT NULL DEFAULT 0,
    Cierre_Gravado_Bruto float NOT NULL DEFAULT 0,
    Cierre_Subtotal float NOT NULL DEFAULT 0,
    Cierre_Descuento float NOT NULL DEFAULT 0,
    Cierre_Impuesto float NOT NULL DEFAULT 0,
    Cierre_Gasto float NOT NULL DEFAULT 0,
    Cierre_Servicio float NOT NULL DEFAULT 0,
    Cierre_Total_Sin_Redondeo float NOT NULL DEFAULT 0,
    Cierre_Total float NOT NULL DEFAULT 0,
    Cierre_Retiro float NOT NULL DEFAULT 0,
    Descuento_Id int NULL,
    Descuento_Fecha_Final datetime NULL,
    Marca_Comercial_Id int NULL,
    Promocion_Cupon_Id int NULL,
    Promocion_Fecha_Final datetime NULL,
    Promocion_Activa bit NULL,
    Promocion_Id int NULL,
    Articulo_Id varchar(255) NULL,
    ListaP_Hasta datetime NULL,
    ListaP_Activa bit NULL,
    Modulo_Id int NULL,
    Rol_Id int NULL,
    Vendedor_Id int NULL,
    Programa_Id int NULL,
    Cierre_Recibo_CxC float NULL DEFAULT 0,
    TipoDoc_id int NULL,
    SubDoc_id int NULL,
    Factura_Articulos float NULL,
    Factura_Exento float NULL,
    Factura_Impuesto float NULL,
    Factura_Servicio_Exento varchar(200) NULL,
    Factura_Servicio_Gravado varchar(200) NULL,
    Factura_Total float NULL,
    ListaP_Id int NULL,
    PRIMARY KEY (Emp_id, Suc_id, Caja_id, Cierre_id)
)
GO

-- TOperacionCaja.12.vb:113
CREATE TABLE Caja_Cierre_Articulos (
    Emp_id smallint NULL,
    Suc_id smallint NULL,
    Caja_id smallint NULL,
    Cierre_id int NULL,
    Articulo_id varchar(255) NULL,
    Cantidad float NULL,
    Precio_Venta float NULL,
    Cantidad_Cierre float NULL
)
GO

-- TCajaCierreAutorizadorCierre.vb:100
CREATE TABLE Caja_Cierre_Autorizador_Cierre (
    Emp_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Cierre_id int NULL,
    Autorizador_Id int NULL,
    Operacion_id int NULL,
    Cierre_Terminal varchar(255) NULL,
    Cierre_Estado varchar(255) NULL,
    Cierre_Codigo_Respuesta varchar(255) NULL,
    Cierre_Descripcion_Respuesta varchar(255) NULL,
    Cierre_Autorizacion varchar(255) NULL,
    Cierre_Ventas_Cantidad float NULL,
    Cierre_Ventas_Total float NULL,
    Cierre_Devolucion_Cantidad float NULL,
    Cierre_Devolucion_Total float NULL,
    Cierre_Impuesto_Total float NULL,
    Cierre_Fec_Actualizacion datetime NULL
)
GO

-- TOperacionCaja.12.vb:268
CREATE TABLE Caja_Cierre_Bitacora (
    Emp_id smallint NULL,
    Suc_id smallint NULL,
    Caja_id smallint NULL,
    Cierre_id int NULL,
    Operacion_id int NULL,
    Cierre_Bitacora_Fecha datetime NULL
)
GO

-- TOperacionCaja.11.vb:265
CREATE TABLE Caja_Cierre_Detalle (
    Tipo_Forma_Pago varchar(255) NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Usuario_ID int NULL,
    Cierre_ID int NULL
)
GO

-- TOperacionCaja.12.vb:329
CREATE TABLE Caja_Cierre_Faltante (
    Emp_id smallint NULL,
    Suc_id smallint NULL,
    Caja_id smallint NULL,
    Operacion_Id int NULL,
    Cierre_id int NULL,
    Usuario_Id int NULL,
    Caja_Faltante float NULL,
    Caja_Faltante_Permitido float NULL,
    Caja_Faltante_Aplicar float NULL,
    Caja_Faltante_Aplicado bit NULL,
    Asiento_Id int NULL,
    Caja_Faltante_Fecha datetime NULL,
    Retiro_id int NULL,
    Retiro_Fecha datetime NULL,
    Retiro_Usuario_Autoriza int NULL,
    Retiro_Efectivo float NULL,
    Retiro_FondoCaja float NULL,
    Retiro_Cheque float NULL,
    Retiro_Tarjeta float NULL,
    Retiro_Monedero float NULL,
    Retiro_Cupon float NULL,
    Retiro_NotaCredito float NULL,
    Retiro_Estado varchar(200) NULL,
    Deposito_id int NULL,
    Retiro_MonedaExt float NULL,
    Retiro_Tipo varchar(200) NULL,
    TipoGasto_Id int NULL
)
GO

-- TRetiroCaja.vb:194 (first seen in 025)
CREATE TABLE Caja_Cierre_Retiro (
    Deposito_id int NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Cierre_id int NULL,
    Retiro_id int NULL,
    Operacion_id int NULL,
    Usuario_id int NULL,
    Retiro_Fecha datetime NULL,
    Retiro_Usuario_Autoriza int NULL,
    Retiro_Efectivo float NULL,
    Retiro_MonedaExt float NULL,
    Retiro_Cheque float NULL,
    Retiro_Tarjeta float NULL,
    Retiro_Monedero float NULL,
    Retiro_Cupon float NULL,
    Retiro_NotaCredito float NULL,
    Retiro_FondoCaja float NULL,
    Retiro_Tipo varchar(255) NULL,
    TipoGasto_id int NULL,
    Retiro_Estado varchar(255) NULL
)
GO

-- TRetiroCaja.vb:1097
CREATE TABLE Caja_Cierre_Retiro_cheques (
    Emp_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Cierre_id int NULL,
    Retiro_id int NULL,
    Cheque_id int NULL,
    Cheque_Monto float NULL,
    Usuario_Nombre varchar(200) NULL,
    Usuario_Id int NULL,
    Moneda_Monto float NULL,
    Retiro_Estado varchar(200) NULL,
    Moneda_Cambio varchar(200) NULL,
    Moneda_id int NULL,
    Deposito_id int NULL,
    Deposito_NumeroControl varchar(200) NULL,
    Encargado_Id int NULL,
    Tarjeta_id int NULL,
    Tarjeta_Monto float NULL,
    Autorizador_Id int NULL,
    Tarjeta_Impuesto float NULL
)
GO

-- TRetiroCaja.vb:1141
CREATE TABLE Caja_Cierre_Retiro_Denom (
    Emp_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Cierre_id int NULL,
    Retiro_id int NULL,
    Denominacion_id float NULL,
    Denominacion_CantXGrupo float NULL,
    Denominacion_Grupos float NULL,
    Denominacion_TotalGrupo float NULL,
    Denominacion_Sueltos float NULL,
    Denominacion_TotalSueltos float NULL,
    Denominacion_Cantidad float NULL,
    Denominacion_Monto float NULL
)
GO

-- TRetiroCaja.vb:1008 (first seen in 025)
CREATE TABLE Caja_Cierre_Retiro_Monedas (
    Retiro_Estado varchar(255) NULL,
    Deposito_id int NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Cierre_id int NULL,
    Retiro_id int NULL,
    Moneda_id int NULL,
    Moneda_Monto float NULL,
    Moneda_Cambio float NULL
)
GO

-- TRetiroCaja.vb:1054 (first seen in 025)
CREATE TABLE Caja_Cierre_Retiro_Tarjetas (
    Retiro_Estado varchar(255) NULL,
    Deposito_id int NULL,
    Emp_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Cierre_id int NULL,
    Retiro_id int NULL,
    Tarjeta_id int NULL,
    Tarjeta_Monto float NULL,
    Autorizador_Id int NULL,
    Tarjeta_Impuesto float NULL
)
GO

-- TRetiroCaja.vb:407
CREATE TABLE Caja_Cierre_Retiro_Tarjetas_Auto (
    Emp_Id smallint NULL,
    Tarjeta_id int NULL,
    Autorizador_id int NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Cierre_Id int NULL,
    Retiro_Id int NULL,
    Tarjeta_Monto float NULL,
    Tarjeta_Impuesto float NULL
)
GO

-- TOperacionCaja.6.vb:181
CREATE TABLE Caja_Cierre_Z (
    Emp_Id smallint NOT NULL,
    Suc_Id smallint NOT NULL,
    Caja_Id smallint NOT NULL,
    Cierre_id int NOT NULL,
    Cierre_Anio int NULL,
    Cierre_Mes int NULL,
    Cierre_Dia int NULL,
    Cierre_Fecha datetime NULL,
    Usuario_Id int NULL,
    Cierre_Tiquete_Inicial int NULL,
    Cierre_Tiquete_Final int NULL,
    Cierre_Articulos float NULL,
    Cierre_Exento float NULL,
    Cierre_Gravado float NULL,
    Cierre_Descuento float NULL,
    Cierre_Impuesto float NULL,
    Cierre_Redondeo float NULL,
    Cierre_Creditos float NULL,
    Cierre_Devoluciones float NULL,
    Cierre_Notas_Credito float NULL,
    Cierre_No_Creditos int NULL,
    Cierre_No_Devoluciones int NULL,
    Cierre_No_Notas_Credito int NULL,
    Cierre_Retencion float NULL,
    Cierre_Retencion_Contado float NULL,
    Cierre_Retencion_Credito float NULL,
    Cierre_Percepcion float NULL,
    Cierre_Percepcion_Contado float NULL,
    Cierre_Percepcion_Credito float NULL,
    Cierre_No_Contados_TC int NULL,
    Cierre_No_Contados_FC int NULL,
    Cierre_No_Contados_CF int NULL,
    Cierre_No_Contados_ND int NULL,
    Cierre_No_Contados_NC int NULL,
    Cierre_Exento_FC float NULL,
    Cierre_Gravado_FC float NULL,
    Cierre_Descuento_FC float NULL,
    Cierre_Impuesto_FC float NULL,
    Cierre_Redondeo_FC float NULL,
    Cierre_Creditos_FC float NULL,
    Cierre_Devoluciones_FC float NULL,
    Cierre_Notas_Credito_FC float NULL,
    Cierre_No_Creditos_FC int NULL,
    Cierre_No_Devoluciones_FC int NULL,
    Cierre_No_Notas_Credito_FC int NULL,
    Cierre_Monto_Retencion_FC float NULL,
    Cierre_Monto_Percepcion_FC float NULL,
    Cierre_Exento_CF float NULL,
    Cierre_Gravado_CF float NULL,
    Cierre_Descuento_CF float NULL,
    Cierre_Impuesto_CF float NULL,
    Cierre_Redondeo_CF float NULL,
    Cierre_Creditos_CF float NULL,
    Cierre_Devoluciones_CF float NULL,
    Cierre_Notas_Credito_CF float NULL,
    Cierre_No_Creditos_CF int NULL,
    Cierre_No_Devoluciones_CF int NULL,
    Cierre_No_Notas_Credito_CF int NULL,
    Cierre_Monto_Retencion_CF float NULL,
    Cierre_Monto_Percepcion_CF float NULL,
    Cierre_Exento_NC float NULL,
    Cierre_Gravado_NC float NULL,
    Cierre_Descuento_NC float NULL,
    Cierre_Impuesto_NC float NULL,
    Cierre_Redondeo_NC float NULL,
    Cierre_Creditos_NC float NULL,
    Cierre_Devoluciones_NC float NULL,
    Cierre_Notas_Credito_NC float NULL,
    Cierre_No_Creditos_NC int NULL,
    Cierre_No_Devoluciones_NC int NULL,
    Cierre_No_Notas_Credito_NC int NULL,
    Cierre_Monto_Retencion_NC float NULL,
    Cierre_Monto_Percepcion_NC float NULL,
    Cierre_Exento_ND float NULL,
    Cierre_Gravado_ND float NULL,
    Cierre_Descuento_ND float NULL,
    Cierre_Impuesto_ND float NULL,
    Cierre_Redondeo_ND float NULL,
    Cierre_Creditos_ND float NULL,
    Cierre_Devoluciones_ND float NULL,
    Cierre_Notas_Credito_ND float NULL,
    Cierre_No_Creditos_ND int NULL,
    Cierre_No_Devoluciones_ND int NULL,
    Cierre_No_Notas_Credito_ND int NULL,
    Cierre_Monto_Retencion_ND float NULL,
    Cierre_Monto_Percepcion_ND float NULL,
    Cierre_Z_Mensual_id int NULL,
    PRIMARY KEY (Emp_id, Suc_id, Caja_id, Cierre_id)
)
GO

-- TOperacionCaja.7.vb:241
CREATE TABLE Caja_Cierre_Z_Mensual (
    Caja_id smallint NOT NULL,
    Usuario_id int NULL,
    Cierre_id int NOT NULL,
    Cierre_Fecha datetime NULL,
    Emp_id smallint NOT NULL,
    Suc_id smallint NOT NULL,
    Cierre_Anio int NULL,
    Cierre_Mes int NULL,
    Cierre_Tiquete_Inicial int NULL,
    Cierre_Tiquete_Final int NULL,
    Cierre_Articulos float NULL,
    Cierre_Exento float NULL,
    Cierre_Gravado float NULL,
    Cierre_Descuento float NULL,
    Cierre_Impuesto float NULL,
    Cierre_Redondeo float NULL,
    Cierre_Creditos float NULL,
    Cierre_Devoluciones float NULL,
    Cierre_Notas_Credito float NULL,
    Cierre_No_Creditos int NULL,
    Cierre_No_Devoluciones int NULL,
    Cierre_No_Notas_Credito int NULL,
    Cierre_Retencion float NULL,
    Cierre_Retencion_Contado float NULL,
    Cierre_Retencion_Credito float NULL,
    Cierre_Percepcion float NULL,
    Cierre_Percepcion_Contado float NULL,
    Cierre_Percepcion_Credito float NULL,
    Cierre_No_Contados_TC int NULL,
    Cierre_No_Contados_FC int NULL,
    Cierre_No_Contados_CF int NULL,
    Cierre_No_Contados_ND int NULL,
    Cierre_No_Contados_NC int NULL,
    Cierre_Exento_FC float NULL,
    Cierre_Gravado_FC float NULL,
    Cierre_Descuento_FC float NULL,
    Cierre_Impuesto_FC float NULL,
    Cierre_Redondeo_FC float NULL,
    Cierre_Creditos_FC float NULL,
    Cierre_Devoluciones_FC float NULL,
    Cierre_Notas_Credito_FC float NULL,
    Cierre_No_Creditos_FC int NULL,
    Cierre_No_Devoluciones_FC int NULL,
    Cierre_No_Notas_Credito_FC int NULL,
    Cierre_Monto_Retencion_FC float NULL,
    Cierre_Monto_Percepcion_FC float NULL,
    Cierre_Exento_CF float NULL,
    Cierre_Gravado_CF float NULL,
    Cierre_Descuento_CF float NULL,
    Cierre_Impuesto_CF float NULL,
    Cierre_Redondeo_CF float NULL,
    Cierre_Creditos_CF float NULL,
    Cierre_Devoluciones_CF float NULL,
    Cierre_Notas_Credito_CF float NULL,
    Cierre_No_Creditos_CF int NULL,
    Cierre_No_Devoluciones_CF int NULL,
    Cierre_No_Notas_Credito_CF int NULL,
    Cierre_Monto_Retencion_CF float NULL,
    Cierre_Monto_Percepcion_CF float NULL,
    Cierre_Exento_NC float NULL,
    Cierre_Gravado_NC float NULL,
    Cierre_Descuento_NC float NULL,
    Cierre_Impuesto_NC float NULL,
    Cierre_Redondeo_NC float NULL,
    Cierre_Creditos_NC float NULL,
    Cierre_Devoluciones_NC float NULL,
    Cierre_Notas_Credito_NC float NULL,
    Cierre_No_Creditos_NC int NULL,
    Cierre_No_Devoluciones_NC int NULL,
    Cierre_No_Notas_Credito_NC int NULL,
    Cierre_Monto_Retencion_NC float NULL,
    Cierre_Monto_Percepcion_NC float NULL,
    Cierre_Exento_ND float NULL,
    Cierre_Gravado_ND float NULL,
    Cierre_Descuento_ND float NULL,
    Cierre_Impuesto_ND float NULL,
    Cierre_Redondeo_ND float NULL,
    Cierre_Creditos_ND float NULL,
    Cierre_Devoluciones_ND float NULL,
    Cierre_Notas_Credito_ND float NULL,
    Cierre_No_Creditos_ND int NULL,
    Cierre_No_Devoluciones_ND int NULL,
    Cierre_No_Notas_Credito_ND int NULL,
    Cierre_Monto_Retencion_ND float NULL,
    Cierre_Monto_Percepcion_ND float NULL,
    PRIMARY KEY (Emp_id, Suc_id, Caja_id, Cierre_id)
)
GO

-- TOperacionCaja.9.vb:245
CREATE TABLE Caja_Cierre_Z_Mensual_Banco (
    Banco_id int NULL,
    Cierre_Monto float NULL,
    Cierre_No_Documentos int NULL,
    Emp_id smallint NULL,
    Suc_id smallint NULL,
    Caja_id smallint NULL,
    Cierre_id int NULL
)
GO

-- TOperacionCaja.9.vb:175
CREATE TABLE Caja_Cierre_Z_Mensual_Tarjeta (
    Tarjeta_id int NULL,
    Cierre_Monto float NULL,
    Cierre_No_Documentos int NULL,
    Emp_id smallint NULL,
    Suc_id smallint NULL,
    Caja_id smallint NULL,
    Cierre_id int NULL
)
GO

-- TFacturaLinea.16.vb:25
CREATE TABLE Cliente_Frecuente (
    CF_Fec_Actualizacion datetime NULL,
    CF_Nombre varchar(255) NULL,
    CF_Monto_Minimo float NULL,
    CF_Punto_Valor float NULL,
    CF_Rebajar bit NULL,
    CF_id int NULL,
    CF_Punto_Costo float NULL,
    CF_Punto_Minimo varchar(255) NULL,
    Emp_id smallint NULL,
    CF_Fecha_inicial datetime NULL,
    CF_Fecha_final datetime NULL
)
GO

-- TFacturaLinea.16.vb:63
CREATE TABLE Cliente_Frecuente_Articulos (
    CF_Fec_Actualizacion datetime NULL,
    CF_Tipo varchar(255) NULL,
    Emp_id smallint NULL,
    CF_id int NULL,
    Articulo_id varchar(255) NULL
)
GO

-- TFacturaLinea.16.vb:66
CREATE TABLE Cliente_Frecuente_Sucursal (
    CF_Fec_Actualizacion datetime NULL,
    Emp_id smallint NULL,
    CF_id int NULL,
    Suc_id smallint NULL
)
GO

-- TFacturaLinea.16.vb:35
CREATE TABLE Cliente_Frecuente_Tarjeta (
    Cliente_Id bigint NULL,
    CF_Tarjeta_Estado varchar(255) NULL,
    CF_Tarjeta_Nombre varchar(255) NULL,
    CF_Tarjeta_Cedula varchar(255) NULL,
    CF_Tarjeta_Apdo varchar(255) NULL,
    CF_Tarjeta_Direccion varchar(255) NULL,
    CF_Tarjeta_Email varchar(255) NULL,
    CF_Tarjeta_Celular varchar(255) NULL,
    CF_Tarjeta_Fax varchar(255) NULL,
    CF_Tarjeta_Telefono varchar(255) NULL,
    CF_Tarjeta_Fec_Actualizacion datetime NULL,
    CF_Tarjeta_Punto_Gl_Canjeado bigint NULL,
    CF_Tarjeta_Punto_Gl_Ganado bigint NULL,
    CF_Tarjeta_Punto_Lc_Canjeado bigint NULL,
    CF_Tarjeta_Punto_Lc_Ganado bigint NULL,
    Emp_Id smallint NULL,
    CF_id int NULL,
    CF_Tarjeta_Id varchar(255) NULL
)
GO

-- TFacturaLinea.4.vb:178
CREATE TABLE Comision_Detalle (
    Comision_Fec_Actualizacion datetime NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Articulo_Id varchar(255) NULL,
    Comision_Monto float NULL,
    Comision_Id int NULL
)
GO


-- TFactura3.vb:227
CREATE TABLE Convenio_Afiliado (
    Afiliado_Activo int NULL,
    Convenio_Id int NULL,
    Afiliado_Nombre varchar(200) NULL,
    Afiliado_Identificacion varchar(255) NULL,
    Parentesco_Id int NULL,
    Afiliado_Monto_Maximo float NULL,
    Afiliado_Numero_Carne varchar(200) NULL,
    Usuario_Id int NULL,
    Convenio_Afiliado_Fec_Actualizacion datetime NULL,
    Afiliado_Saldo float NULL,
    Convenio_Afiliado_Id int IDENTITY(1,1) NOT NULL
)
GO

-- TRetiroCaja.vb:1141
CREATE TABLE Denominacion (
    Denominacion_Fec_Actualizacion datetime NULL,
    Denominacion_Id float NULL,
    Denominacion_Valor float NULL
)
GO












-- TFacturaLinea.12.vb:167
CREATE TABLE Descuento_Venta_Marca_Comercial (
    Descuento_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Marca_Comercial_Id int NULL,
    Emp_Id smallint NULL,
    Descuento_Id int NULL
)
GO




-- TFacturaLinea.11.vb:118
CREATE TABLE Descuento_Venta_Tarjetas (
    Descuento_Fec_Actualizacion datetime NULL,
    Tarjeta_Porc_Desc float NULL,
    Emp_id smallint NULL,
    Descuento_ID int NULL,
    Tarjeta_Id int NULL,
    Articulo_ID varchar(255) NULL,
    Categoria_Id int NULL,
    Depto_Id int NULL,
    Descuento_Porcentaje float NULL,
    Prov_Id int NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL
)
GO




-- TEnvioCorreo.vb:566
CREATE TABLE EsquemaEmail_Parametro (
    Email_Parametro_Nombre varchar(255) NULL,
    Email_Parametro_Detalle varchar(255) NULL,
    Email_Parametro_Valor float NULL,
    Email_Parametro_ID int NULL
)
GO

-- TEnvioCorreo.vb:498
CREATE TABLE EsquemaEmailDetalle (
    Email_Html varchar(255) NULL,
    Email_Tipo int NULL
)
GO

-- TDevolucion.10.vb:149
CREATE TABLE Exp_Cola_Respaldo_Orden (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Usuario_Id int NULL,
    Cola_Fec_Inclusion datetime NULL
)
GO


-- TFactura.51.vb:254
CREATE TABLE Exp_Orden_Detalle_Aseguradora (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Aseguradora_Id int NULL,
    Aseguradora_Nombre varchar(255) NULL,
    Aseguradora_Imprime_Ticket bit NULL,
    Aseguradora_Poliza_Id int NULL,
    Poliza_Nombre varchar(255) NULL,
    Poliza_Numero int NULL,
    Poliza_Porc_Copago float NULL,
    Aseguradora_Poliza_Afiliado_Id int NULL,
    Afiliado_Nombre varchar(255) NULL,
    Afiliado_Numero_Certificado int NULL,
    Parentesco_Id int NULL,
    Parentesco_Nombre varchar(255) NULL,
    Poliza_Monto_Copago float NULL,
    Poliza_Monto_Cliente float NULL,
    FP_Efectivo float NULL,
    FP_Tarjeta float NULL,
    FP_Cheque float NULL,
    FP_Monedero float NULL,
    FP_NotaCredito float NULL,
    FP_Cupon float NULL,
    ListadoMediReclamo varchar(255) NULL,
    CodDiagnostico varchar(255) NULL,
    Aseguradora_Formula_Copago varchar(255) NULL
)
GO

-- TFactura.51.vb:327
CREATE TABLE Exp_Orden_Detalle_Aseguradora_FP (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Tipo_Id int NULL,
    Pago_Id int NULL,
    Pago_Fecha datetime NULL,
    Pago_Numero int NULL,
    Pago_Descripcion varchar(255) NULL,
    Pago_Aprobacion varchar(255) NULL,
    Banco_Id int NULL,
    MonederoTarj_Id varchar(255) NULL,
    Moneda_Id int NULL,
    Tarjeta_id int NULL,
    Pago_Total float NULL,
    Pago_Total_Moneda float NULL,
    Pago_Total_Tipo_Cambio float NULL,
    Pago_Suc_Ref int NULL,
    Pago_Caj_Ref int NULL,
    Pago_Fac_Ref int NULL,
    Pago_Fecha_Vencimiento datetime NULL,
    Pago_Cupon_Automatico varchar(255) NULL
)
GO

-- TFactura.52.vb:14
CREATE TABLE Exp_Orden_Detalle_Convenio (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Convenio_Id int NULL,
    Convenio_Nombre varchar(255) NULL,
    Convenio_Imprime_Ticket bit NULL,
    Convenio_Porc_Copago float NULL,
    Convenio_Afiliado_Id int NULL,
    Afiliado_Nombre varchar(255) NULL,
    Afiliado_Numero_Carne int NULL,
    Parentesco_Id int NULL,
    Parentesco_Nombre varchar(255) NULL,
    Convenio_OC_Numero int NULL,
    Convenio_OC_Monto float NULL,
    Convenio_Monto_Copago float NULL,
    Convenio_Monto_Cliente float NULL,
    FP_Efectivo float NULL,
    FP_Tarjeta float NULL,
    FP_Cheque float NULL,
    FP_Monedero float NULL,
    FP_NotaCredito float NULL,
    FP_Cupon float NULL,
    Convenio_Cantidad_Cuotas float NULL,
    Convenio_Afiliado_Id_Titular varchar(255) NULL,
    Afiliado_Identificacion varchar(255) NULL
)
GO

-- TFactura.52.vb:70
CREATE TABLE Exp_Orden_Detalle_Convenio_FP (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Tipo_Id int NULL,
    Pago_Id int NULL,
    Pago_Fecha datetime NULL,
    Pago_Numero int NULL,
    Pago_Descripcion varchar(255) NULL,
    Pago_Aprobacion varchar(255) NULL,
    Banco_Id int NULL,
    MonederoTarj_Id varchar(255) NULL,
    Moneda_Id int NULL,
    Tarjeta_id int NULL,
    Pago_Total float NULL,
    Pago_Total_Moneda float NULL,
    Pago_Total_Tipo_Cambio float NULL,
    Pago_Suc_Ref int NULL,
    Pago_Caj_Ref int NULL,
    Pago_Fac_Ref int NULL,
    Pago_Fecha_Vencimiento datetime NULL,
    Pago_Cupon_Automatico varchar(255) NULL
)
GO

-- TFactura.51.vb:200
CREATE TABLE Exp_Orden_Detalle_Cupon (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Suc_Id smallint NULL,
    Articulo_Id varchar(255) NULL,
    Promocion_Cupon_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Cupon_Tipo varchar(255) NULL,
    Promocion_Cupon_Descuento float NULL,
    Promocion_Cupon_Porcentaje float NULL,
    Promocion_Cupon_Monto float NULL,
    Promocion_Cupon_Piezas_Base varchar(255) NULL,
    Promocion_Cupon_Piezas_Nocobradas varchar(255) NULL,
    Detalle_Cupon_Monto float NULL
)
GO

-- TFactura.51.vb:101
CREATE TABLE Exp_Orden_Detalle_Descuento (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Suc_Id smallint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Descuento_Id int NULL,
    Descuento_Monto float NULL,
    Descuento_Nombre float NULL,
    Descuento_Porcentaje float NULL,
    Tipo_Id int NULL,
    Descuento_Origen float NULL
)
GO

-- TFactura.52.vb:119
CREATE TABLE Exp_Orden_Detalle_Laboratorio_Descuento (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Laboratorio_Descuento_Venta_Id int NULL,
    Laboratorio_Monto float NULL,
    Cliente_Id int NULL
)
GO

-- TFactura.51.vb:386
CREATE TABLE Exp_Orden_Detalle_Observacion (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Observ_Id int NULL,
    GrupoObs_Id int NULL,
    FacObs_Valor float NULL,
    FacObs_Fec_Actualizacion datetime NULL,
    Observ_Custom_Id int NULL,
    FacObs_Nombre varchar(255) NULL
)
GO

-- TFactura.51.vb:150
CREATE TABLE Exp_Orden_Detalle_Promocion (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Suc_Id smallint NULL,
    Articulo_Id varchar(255) NULL,
    Promocion_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Precio float NULL,
    Promocion_Tipo varchar(255) NULL
)
GO

-- TFactura.50.vb:142
CREATE TABLE Exp_Orden_Pago (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Tipo_Id int NULL,
    Pago_Id int NULL,
    Suc_Id smallint NULL,
    Pago_Fecha datetime NULL,
    Pago_Numero int NULL,
    Pago_Descripcion varchar(255) NULL,
    Pago_Aprovacion varchar(255) NULL,
    Banco_Id int NULL,
    MonederoTarj_Id varchar(255) NULL,
    Moneda_Id int NULL,
    Tarjeta_id int NULL,
    Pago_Total float NULL,
    Pago_Total_Moneda float NULL,
    Pago_Total_Tipo_Cambio float NULL,
    Pago_Suc_Ref int NULL,
    Pago_Caj_Ref int NULL,
    Pago_Fac_Ref int NULL,
    Pago_Fecha_Vencimiento datetime NULL,
    Pago_Cupon_Automatico varchar(255) NULL
)
GO

-- TFactura.50.vb:191
CREATE TABLE Exp_Orden_Servicio (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Servicio_id int NULL,
    Servicio_Monto float NULL,
    Servicio_Impuesto float NULL,
    Servicio_Total float NULL
)
GO

-- TFactura.4.vb:225
CREATE TABLE Exp_Orden_Servicio_Par (
    Servicio_Monto float NULL,
    Servicio_Impuesto decimal(18,4) NULL,
    Servicio_Total float NULL,
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_id int NULL,
    Servicio_Id int NULL
)
GO

-- TFactura.16.vb:49
CREATE TABLE Exp_Regalia_Express (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Regalia_Id int NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Cierre_Id int NULL,
    Suborden_Mov_Bodega int NULL,
    Suborden_Mov_Id int NULL,
    Suborden_Total float NULL,
    Estatus_Id varchar(200) NULL,
    Suborden_Fec_Activar datetime NULL,
    Suborden_Fec_Despacho datetime NULL,
    Suborden_Fec_Imprime datetime NULL
)
GO

-- TFactura.50.vb:260
CREATE TABLE Exp_Suborden_Detalle (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Suc_Id smallint NULL,
    Articulo_Id varchar(255) NULL,
    Detalle_Pedido varchar(255) NULL,
    Detalle_Facturar decimal(18,4) NULL,
    Detalle_Precio_Unit float NULL,
    Detalle_Precio_Original float NULL,
    PV_Alerta_Id int NULL,
    Detalle_Interfaz_Autorizacion varchar(255) NULL,
    Suborden_Mov_Bodega int NULL,
    Suborden_Mov_Id int NULL,
    Estatus_Id varchar(200) NULL,
    Suborden_Total int NULL,
    Suborden_Fec_Activar datetime NULL,
    Suborden_Fec_Despacho datetime NULL,
    Suborden_Fec_Imprime datetime NULL,
    Estatus_Picking varchar(200) NULL,
    Usuario_Id_Picking int NULL,
    Suborden_Fec_Picking datetime NULL
)
GO

-- TFactura.51.vb:35
CREATE TABLE Exp_Suborden_Detalle_Impuesto (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Suc_Id smallint NULL,
    Articulo_Id varchar(255) NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Cantidad float NULL,
    Impuesto_Precio float NULL,
    Impuesto_Porc_Original float NULL,
    Impuesto_Porc_Exoneracion float NULL
)
GO

-- TFactura.11.vb:217
CREATE TABLE Exp_SubOrden_Detalle_Par (
    Detalle_Facturar decimal(18,4) NULL,
    Detalle_Precio_Unit decimal(18,4) NULL,
    Detalle_Precio_Original decimal(18,4) NULL,
    Detalle_Cantidad_Picking float NULL,
    Estatus_Picking varchar(255) NULL,
    Usuario_Id_Picking varchar(255) NULL,
    Detalle_Fec_Picking datetime NULL,
    Detalle_Pedido_Sucursal int NULL,
    Suc_Id smallint NULL,
    Detalle_Pedido varchar(255) NULL,
    Emp_id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Articulo_Id varchar(255) NULL
)
GO

-- TDevolucion.10.vb:198 (first seen in 025)
CREATE TABLE Exp_Suborden_Encabezado (
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Suc_Id smallint NULL,
    Suborden_Total float NULL,
    Estatus_Id int NULL,
    Suborden_Fec_Activar datetime NULL,
    Suborden_Fec_Despacho datetime NULL,
    Suborden_Mov_Bodega varchar(255) NULL,
    Suborden_Mov_Id int NULL,
    Suborden_Fec_Imprime bit NULL
)
GO

-- TFactura.11.vb:235 (first seen in 025)
CREATE TABLE Exp_Suborden_Encabezado_Par (
    Suborden_Total int NULL,
    Suborden_Fec_Activar datetime NULL,
    Suborden_Fec_Despacho datetime NULL,
    Suborden_Mov_Bodega int NULL,
    Suborden_Mov_Id int NULL,
    Suborden_Fec_Imprime datetime NULL,
    Estatus_Picking varchar(255) NULL,
    Usuario_Id_Picking varchar(255) NULL,
    Suborden_Fec_Picking datetime NULL,
    Estatus_Id varchar(255) NULL,
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Suc_Id smallint NULL
)
GO

-- TFactura.11.vb:220; TUbicacion.Record_Load reads Latitud, Longitud, Nivel4_Id and Ubicacion_Telefono
-- without a null check and its Insert writes none of them, so they default to 0.
CREATE TABLE Exp_Ubicacion (
    CC_Id int NULL,
    Color_Id int NULL,
    Zona_Id int NULL,
    Ubicacion_Ecommerce bit NULL,
    Ubicacion_Ultimo_CI varchar(255) NULL,
    Ubicacion_Ultimo_RFC varchar(255) NULL,
    Ubicacion_Fec_Actualizacion datetime NULL,
    Latitud float NULL DEFAULT 0,
    Longitud float NULL DEFAULT 0,
    Ubicacion_eMail varchar(255) NULL,
    Ubicacion_Ultima_Orden datetime NULL,
    Emp_Id int NULL,
    Ubicacion_Id varchar(50) NULL,
    Ubicacion_Nombre varchar(255) NULL,
    Ubicacion_Senas varchar(255) NULL,
    Ubicacion_Localidad varchar(255) NULL,
    Ubicacion_Num_Localidad varchar(255) NULL,
    Nivel1_Id int NULL,
    Nivel2_Id int NULL,
    Nivel3_Id int NULL,
    Nivel4_Id int NULL DEFAULT 0,
    Socio_Id bigint NULL,
    Ubicacion_Compania varchar(255) NULL,
    Ubicacion_Barrio varchar(255) NULL,
    Ubicacion_Lado varchar(255) NULL,
    Ubicacion_Observaciones varchar(255) NULL,
    Ubicacion_Codigo_Postal varchar(255) NULL,
    Ubicacion_Principal bit NULL,
    Ubicacion_Telefono varchar(255) NULL DEFAULT '0',
    Ubicacion_Direccion_Id int IDENTITY(1,1) NOT NULL
)
GO

-- TFactura.28.vb:84
CREATE TABLE Factura_Detalle_Bono (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Detalle_Cant_Facturado int NULL,
    Bonificacion_Id int NULL,
    Articulo_Bono varchar(255) NULL,
    Detalle_Cant_Bono int NULL
)
GO

-- TFactura.31.vb:285 (first seen in 029)
CREATE TABLE Factura_Detalle_Cupon (
    Emp_Id int NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Promocion_Cupon_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Cupon_Tipo int NULL,
    Promocion_Cupon_Descuento float NULL,
    Promocion_Cupon_Porcentaje float NULL,
    Promocion_Cupon_Monto float NULL,
    Promocion_Cupon_Piezas_Base varchar(255) NULL,
    Promocion_Cupon_Piezas_Nocobradas varchar(255) NULL,
    Detalle_Cupon_Monto float NULL
)
GO

-- TFactura.27.vb:45
CREATE TABLE Factura_Detalle_Descuento (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Descuento_Id int NULL,
    Descuento_Nombre float NULL,
    Descuento_Monto float NULL,
    Descuento_Porcentaje float NULL,
    Descuento_Origen float NULL
)
GO

-- TFactura.30.vb:200
CREATE TABLE Factura_Detalle_Descuento_Nota (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Descuento_Id int NULL,
    Descuento_Nombre float NULL,
    Descuento_Monto float NULL,
    Descuento_Porcentaje float NULL,
    Descuento_Origen float NULL
)
GO

-- TFactura.31.vb:239
CREATE TABLE Factura_Detalle_Laboratorio_Descuento (
    Emp_Id smallint NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Laboratorio_Descuento_Venta_Id int NULL,
    Laboratorio_Monto float NULL,
    Cliente_Id int NULL
)
GO

-- TFactura.27.vb:131
CREATE TABLE Factura_Detalle_Observacion (
    GrupoObs_Id int NULL,
    Observ_Custom_Id int NULL,
    FacObs_Nombre varchar(255) NULL,
    GrupoObs_Tipo varchar(255) NULL,
    Emp_Id smallint NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Observ_Id int NULL,
    FacObs_Valor float NULL,
    FacObs_Fec_Actualizacion datetime NULL
)
GO

-- TFactura.27.vb:168
CREATE TABLE Factura_Detalle_Promocion (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Promocion_Tipo varchar(255) NULL,
    Promocion_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Precio float NULL,
    Promocion_Cantidad float NULL
)
GO

-- TFactura.15.vb:209
CREATE TABLE Factura_Detalle_Promocion_Patrocinador_Cupon (
    Emp_Id smallint NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Promocion_Patrocinador_Cupon_Numero int NULL,
    Promocion_Patrocinador_Cupon_Estado varchar(255) NULL,
    Detalle_Id int NULL,
    Promocion_Patrocinador_Cupon_Id int NULL,
    Promocion_Patrocinador_Cupon_Tipo varchar(255) NULL,
    Promocion_Patrocinador_Cupon_Monto float NULL,
    Usuario_Id_Creacion int NULL,
    Promocion_Patrocinador_Cupon_Fecha_Creacion datetime NULL,
    Suc_Id_Redencion int NULL,
    Usuario_Id_Actualizacion int NULL,
    Promocion_Patrocinador_Cupon_Fecha_Actualizacion datetime NULL
)
GO

-- TFactura.27.vb:101
CREATE TABLE Factura_Detalle_Serie (
    Factura_Fecha datetime NULL,
    Emp_id smallint NULL,
    Tipodoc_id smallint NULL,
    Suc_id smallint NULL,
    Caja_id smallint NULL,
    Factura_id int NULL,
    Articulo_id varchar(255) NULL,
    Detalle_Id int NULL,
    Detalle_Serie varchar(255) NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Devuelto bit NULL,
    Detalle_Fecha_Dev datetime NULL,
    Detalle_DiasGarantia int NULL
)
GO

-- TFactura.39.vb:157
CREATE TABLE Factura_Detalle_ServExterno (
    Articulo_id varchar(255) NULL,
    Articulo_Nombre varchar(255) NULL,
    pApMaterno varchar(255) NULL,
    pSKU varchar(255) NULL,
    pTipoMensaje int NULL,
    pTipoServicio varchar(255) NULL,
    Proveedor int NULL,
    rCodigoRespuesta varchar(255) NULL,
    Emp_Id smallint NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Autorizador_Id int NULL,
    FechaTransaccion datetime NULL,
    pMonto float NULL,
    NumAutorizacion varchar(255) NULL,
    Servicio_Id int NULL,
    pReferencia varchar(255) NULL,
    Servicio_Agencia varchar(255) NULL,
    Servicio_Nombre varchar(255) NULL,
    Mensaje varchar(255) NULL,
    Servicio_Recibo_Numero int NULL,
    Servicio_Recibo_Periodo varchar(255) NULL,
    Servicio_Recibo_Vencimiento datetime NULL,
    Servicio_Recibo_Cliente varchar(255) NULL,
    Servicio_Recibo_Conceptos_Informativos varchar(255) NULL,
    Servicio_Recibo_Conceptos_Pagos varchar(255) NULL,
    Servicio_Recibo_Moneda varchar(255) NULL,
    Factura_Moneda_Tipo_Cambio float NULL,
    Servicio_Llave_Consulta int NULL,
    Factura_Servicio_Externo int NULL,
    Comision float NULL,
    Servicio_Empresa varchar(255) NULL,
    Servicio_Recibo_Consecutivo int NULL,
    Servicio_Recibo_Estado varchar(255) NULL
)
GO

-- TFactura.30.vb:100
CREATE TABLE Factura_Detalle_Servicio_Impuesto (
    Impuesto_Porc_Original float NULL,
    Impuesto_Porc_Exoneracion float NULL,
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Servicio_id int NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Monto float NULL
)
GO

-- TFactura.12.vb:13
CREATE TABLE Factura_Documento_Entregado (
    Cantidad float NULL,
    Emp_Id smallint NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Usuario_Id int NULL,
    Fecha_Entrega datetime NULL
)
GO

-- TFactura.23.vb:200
CREATE TABLE Factura_Encuesta (
    Emp_id int NULL,
    TipoDoc_id smallint NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Factura_id bigint NULL,
    Pregunta_id int NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Pregunta varchar(255) NULL,
    Detalle_Respuesta varchar(255) NULL
)
GO

-- TApartadoEncabezado.2.vb:298
CREATE TABLE Factura_Observacion_Columna (
    Observ_Columna_Fec_Actualizacion datetime NULL,
    Observ_Columna_Id int NULL,
    Observ_Columna_Nombre varchar(255) NULL,
    Observ_Id int NULL
)
GO

-- TApartadoEncabezado.2.vb:242
CREATE TABLE Factura_Observacion_Custom (
    Observ_Activo bit NULL,
    Observ_Custom_Fec_Actualizacion datetime NULL,
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Observ_Id int NULL,
    FacObs_Valor float NULL,
    GrupoObs_Tipo varchar(255) NULL,
    Observ_Custom_Nombre varchar(255) NULL,
    Observ_Custom_Id int NULL
)
GO

-- TDevolucion.9.vb:106
CREATE TABLE Fas_Cola_Documento (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Caja_Id int NULL,
    Doc_Clasificacion varchar(255) NULL,
    Doc_Tipo varchar(255) NULL,
    Doc_Id bigint NULL,
    Subdoc_Id int NULL,
    Doc_Enviado bit NULL,
    Doc_Fecha datetime NULL
)
GO


-- TFacturaLinea.2.vb:55
CREATE TABLE Impuesto_Exento_Cliente (
    Impuesto_Fec_Actualizacion datetime NULL,
    Emp_id smallint NULL,
    Impuesto_id int NULL,
    Cliente_id int NULL,
    Consecutivo int NULL
)
GO

-- TFacturaLinea.2.vb:60
CREATE TABLE Impuesto_Exento_Tipo_Cliente (
    Impuesto_Fec_Actualizacion datetime NULL,
    Emp_id smallint NULL,
    Impuesto_id int NULL,
    Tipo_id int NULL,
    Consecutivo int NULL
)
GO


-- TInterfaz_Webtoken.vb:31
CREATE TABLE Interfaz_Webtoken (
    Emp_Id int NULL,
    Cadena_Id int NULL,
    Webtoken_Tipo varchar(255) NULL,
    Webtoken_Token varchar(255) NULL,
    Webtoken_Fec_Generacion datetime NULL,
    Webtoken_Fec_Actualizacion datetime NULL,
    Consecutivo bigint NULL
)
GO

-- TFacturaLinea.7.vb:45
CREATE TABLE Inv_Posicion_Y (
    Posicion_Y_Fec_Actualizacion datetime NULL,
    Impresor_Id int NULL,
    Posicion_Y_Nombre varchar(255) NULL,
    Emp_ID smallint NULL,
    Suc_Id smallint NULL,
    Bodega_Id int NULL,
    Posicion_X_Id int NULL,
    Posicion_Y_Id int NULL
)
GO

-- TFacturaLinea.7.vb:48
CREATE TABLE Inv_Posicion_Z (
    Posicion_Z_Ocupada bit NULL,
    Posicion_Z_Cubicaje float NULL,
    Posicion_Z_Cubicaje_Ocupado float NULL,
    Unidad_Id_Volumen int NULL,
    Posicion_Z_Largo float NULL,
    Posicion_Z_Ancho float NULL,
    Posicion_Z_Alto float NULL,
    Unidad_Id_Longitud int NULL,
    Posicion_Z_Fec_Actualizacion datetime NULL,
    Impresor_Id int NULL,
    Posicion_Z_Nombre varchar(255) NULL,
    Emp_ID smallint NULL,
    Suc_Id smallint NULL,
    Bodega_Id int NULL,
    Posicion_X_Id int NULL,
    Posicion_Y_Id int NULL,
    Posicion_Z_Id int NULL
)
GO

-- TFacturaLinea.12.vb:22
CREATE TABLE Laboratorio_Descuento_Venta (
    Casa_Id int NULL,
    Laboratorio_Fec_Actualizacion datetime NULL,
    Laboratorio_Global bit NULL,
    Laboratorio_Monto float NULL,
    Laboratorio_Descuento_Venta_Id int IDENTITY(1,1) NOT NULL,
    Laboratorio_Nombre varchar(255) NULL,
    Emp_id smallint NULL,
    Laboratorio_Fecha_Inicio datetime NULL,
    Laboratorio_Fecha_Final datetime NULL,
    Laboratorio_Hora_Inicio datetime NULL,
    Laboratorio_Hora_Final datetime NULL,
    Laboratorio_AcumulaMonedero bit NULL,
    Laboratorio_RequiereRequisitos bit NULL,
    Laboratorio_Activo bit NULL,
    Laboratorio_Dia1 bit NULL,
    Laboratorio_Dia2 bit NULL,
    Laboratorio_Dia3 bit NULL,
    Laboratorio_Dia4 bit NULL,
    Laboratorio_Dia5 bit NULL,
    Laboratorio_Dia6 bit NULL,
    Laboratorio_Dia7 bit NULL
)
GO

-- TFacturaLinea.12.vb:23
CREATE TABLE Laboratorio_Descuento_Venta_Articulo (
    Laboratorio_Fec_Actualizacion datetime NULL,
    Laboratorio_Descuento_Venta_Articulo_Id int IDENTITY(1,1) NOT NULL,
    Laboratorio_Porcentaje float NULL,
    Laboratorio_Descuento_Venta_Id int NULL,
    Articulo_id varchar(255) NULL
)
GO

-- TFacturaLinea.12.vb:33
CREATE TABLE Laboratorio_Descuento_Venta_Cadena (
    Cadena_Id int NULL,
    Laboratorio_Fec_Actualizacion datetime NULL,
    Aseguradora_Id int NULL,
    Laboratorio_Descuento_Venta_Cadena_Id int IDENTITY(1,1) NOT NULL,
    Laboratorio_Descuento_Venta_Id int NULL,
    Cliente_Id int NULL
)
GO

-- TSincronizacion.vb:1358 (first seen in 029)
CREATE TABLE Marca_Comercial (
    Marca_Nombre varchar(255) NULL,
    Marca_Razon_Social varchar(255) NULL,
    Marca_Identificacion varchar(255) NULL,
    Marca_Direccion varchar(255) NULL,
    Marca_Telefono varchar(255) NULL,
    Marca_Email varchar(255) NULL,
    Marca_Fec_Actualizacion datetime NULL,
    Marca_Permiso_DGI varchar(255) NULL,
    Marca_Logo_Path varchar(255) NULL,
    Marca_Logo_Pie_Path varchar(255) NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Articulo_Activo_Venta bit NULL,
    Marca_Comercial_Id int IDENTITY(1,1) NOT NULL,
    Promocion_Cupon_Id int NULL
)
GO


-- TFacturaLinea.15.vb:168
CREATE TABLE Monedero_Plan_Articulo_Excluido (
    Monedero_Plan_Art_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    Emp_Id smallint NULL,
    Monedero_id int NULL,
    Articulo_Id varchar(255) NULL
)
GO

-- TFacturaLinea.15.vb:161
CREATE TABLE Monedero_Plan_Articulos (
    Monedero_Fec_Actualizacion datetime NULL,
    Monedero_Plan_Articulos datetime NULL,
    Emp_id smallint NULL,
    Monedero_id int NULL,
    Articulo_id varchar(255) NULL,
    Monedero_Porcentaje float NULL,
    Consecutivo int NOT NULL DEFAULT 0
)
GO

-- TFacturaLinea.15.vb:40
CREATE TABLE Monedero_Plan_Categorias (
    Monedero_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    Emp_id smallint NULL,
    Monedero_Id int NULL,
    Monedero_Porcentaje float NULL,
    Categoria_id int NULL,
    SubCategoria_Id int NULL,
    SubCategoria2_Id int NULL,
    SubCategoria3_Id int NULL,
    SubCategoria4_Id int NULL
)
GO

-- TFacturaLinea.15.vb:154
CREATE TABLE Monedero_Plan_Sucursal (
    Monedero_Fec_Actualizacion datetime NULL,
    Emp_id smallint NULL,
    Monedero_id int NULL,
    Suc_id smallint NULL
)
GO

-- TFacturaLinea.14.vb:105
CREATE TABLE Promocion_Cupon (
    Promocion_Fec_Actualizacion datetime NULL,
    Cliente_Id int NULL,
    Promocion_Cupon_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Cupon_Tipo varchar(255) NULL,
    Promocion_Aplica_Cliente bit NULL,
    Promocion_Aplica_Tipo_Cliente bit NULL,
    Emp_Id smallint NULL,
    Promocion_Fecha_Inicio datetime NULL,
    Promocion_Fecha_Final datetime NULL,
    Promocion_Hora_Inicio datetime NULL,
    Promocion_Hora_Final datetime NULL,
    Promocion_Dia1 bit NULL,
    Promocion_Dia2 bit NULL,
    Promocion_Dia3 bit NULL,
    Promocion_Dia4 bit NULL,
    Promocion_Dia5 bit NULL,
    Promocion_Dia6 bit NULL,
    Promocion_Dia7 bit NULL
)
GO

-- TFacturaLinea.14.vb:135
CREATE TABLE Promocion_Cupon_Articulo (
    Promocion_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    Articulo_Id varchar(255) NULL,
    Promocion_Cupon_Descuento float NULL,
    Promocion_Cupon_Porcentaje float NULL,
    Promocion_Cupon_Monto float NULL,
    Promocion_Cupon_Piezas_Base varchar(255) NULL,
    Promocion_Cupon_Piezas_Nocobradas varchar(255) NULL,
    Emp_Id smallint NULL,
    Promocion_Cupon_Id int NULL
)
GO

-- TFacturaLinea.12.vb:215
CREATE TABLE Promocion_Cupon_Cliente (
    Promocion_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    Cliente_Nombre varchar(255) NULL,
    Cliente_Id int NULL,
    Emp_Id smallint NULL,
    Promocion_Cupon_Id int NULL,
    Aduana_id int NULL
)
GO

-- TFacturaLinea.14.vb:132
CREATE TABLE Promocion_Cupon_Sucursal (
    Promocion_Fec_Actualizacion datetime NULL,
    Emp_Id smallint NULL,
    Promocion_Cupon_Id int NULL,
    Suc_Id smallint NULL
)
GO

-- TFacturaLinea.12.vb:234
CREATE TABLE Promocion_Cupon_Tipo_Cliente (
    Tipo_Cliente_Id int NULL,
    Emp_Id smallint NULL,
    Promocion_Cupon_Id int NULL,
    Consecutivo int NULL
)
GO

-- TFacturaLinea.14.vb:10
CREATE TABLE Promocion_Diaria (
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Promocion_Dia1 bit NULL,
    Promocion_Dia2 bit NULL,
    Promocion_Dia3 bit NULL,
    Promocion_Dia4 bit NULL,
    Promocion_Dia5 bit NULL,
    Promocion_Dia6 bit NULL,
    Promocion_Dia7 bit NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Promocion_id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Precio float NULL,
    Emp_id smallint NULL,
    Promocion_Fecha_Inicio datetime NULL,
    Promocion_Fecha_Final datetime NULL,
    Promocion_Hora_Inicio datetime NULL,
    Promocion_Hora_Final datetime NULL,
    Promocion_Dia varchar(255) NULL
)
GO

-- TFacturaLinea.14.vb:27
CREATE TABLE Promocion_Diaria_Sucursal (
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Emp_id smallint NULL,
    Suc_id smallint NULL,
    Promocion_id int NULL
)
GO

-- TFacturaLinea.13.vb:23
CREATE TABLE Promocion_Patrocinador (
    Promocion_Fec_Actualizacion datetime NULL,
    Promocion_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Cantidad_Cupones float NULL,
    Promocion_Min_Monto_Compra float NULL,
    Promocion_Min_Patrocinadores varchar(255) NULL,
    Promocion_Limite_Cupones float NULL,
    Emp_Id smallint NULL,
    Promocion_Fecha_Inicio datetime NULL,
    Promocion_Fecha_Final datetime NULL,
    Promocion_Faltante_Patrocinadores varchar(255) NULL,
    Promocion_Hora_Inicio datetime NULL,
    Promocion_Hora_Final datetime NULL,
    Promocion_Dia1 bit NULL,
    Promocion_Dia2 bit NULL,
    Promocion_Dia3 bit NULL,
    Promocion_Dia4 bit NULL,
    Promocion_Dia5 bit NULL,
    Promocion_Dia6 bit NULL,
    Promocion_Dia7 bit NULL
)
GO

-- TFacturaLinea.13.vb:56
CREATE TABLE Promocion_Patrocinador_Articulo (
    Promocion_Fec_Actualizacion datetime NULL,
    Emp_Id smallint NULL,
    Promocion_Id int NULL,
    Articulo_Id varchar(255) NULL
)
GO

-- TFacturaLinea.13.vb:52
CREATE TABLE Promocion_Patrocinador_Sucursal (
    Promocion_Fec_Actualizacion datetime NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Promocion_Id int NULL
)
GO

-- TFacturaLinea.13.vb:109
CREATE TABLE Promocion_Reglamento (
    Promocion_Orden int NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Promocion_Id int NULL,
    Emp_id smallint NULL
)
GO

-- TFacturaLinea.13.vb:171
CREATE TABLE Promocion_Volumen (
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Promocion_Dia1 bit NULL,
    Promocion_Dia2 bit NULL,
    Promocion_Dia3 bit NULL,
    Promocion_Dia4 bit NULL,
    Promocion_Dia5 bit NULL,
    Promocion_Dia6 bit NULL,
    Promocion_Dia7 bit NULL,
    Emp_id smallint NULL,
    Promocion_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Precio float NULL,
    Promocion_Aplica_Cliente bit NULL,
    Promocion_Aplica_Express bit NULL,
    Promocion_Aplica_Tipo_Cliente bit NULL,
    Promocion_Aplica_Monedero bit NULL,
    Promocion_Activa bit NULL,
    Promocion_Fecha_Inicio datetime NULL,
    Promocion_Fecha_Final datetime NULL,
    Promocion_Hora_Inicio datetime NULL,
    Promocion_Hora_Final datetime NULL,
    Promocion_Dia varchar(255) NULL
)
GO

-- TFacturaLinea.13.vb:184
CREATE TABLE Promocion_Volumen_Articulo (
    Promocion_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Emp_id smallint NULL,
    Promocion_ID int NULL,
    Articulo_id varchar(255) NULL
)
GO

-- TFacturaLinea.13.vb:292
CREATE TABLE Promocion_Volumen_Cliente (
    Promocion_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Emp_id smallint NULL,
    Promocion_Id int NULL,
    Cliente_Id int NULL
)
GO

-- TFacturaLinea.13.vb:177
CREATE TABLE Promocion_Volumen_Rango (
    Rango_Id int NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Emp_id smallint NULL,
    Promocion_ID int NULL,
    Rango_Cantidad float NULL,
    Rango_Cantidad_Final float NULL,
    Rango_Porcentaje float NULL
)
GO

-- TFacturaLinea.13.vb:171
CREATE TABLE Promocion_Volumen_Sucursal (
    Promocion_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Promocion_Id int NULL
)
GO

-- TFacturaLinea.13.vb:317
CREATE TABLE Promocion_Volumen_Tipo_Cliente (
    Promocion_Activo bit NULL,
    Promocion_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    Emp_id smallint NULL,
    Promocion_Id int NULL,
    Tipo_Cliente_Id int NULL
)
GO

-- TFacturaLinea.16.vb:227
CREATE TABLE PV_Alerta_Articulo (
    PV_Alerta_Articulo_Fec_Actualizacion datetime NULL,
    PV_Alerta_Articulo_Id int IDENTITY(1,1) NOT NULL,
    Emp_Id int NULL,
    PV_Alerta_Fec_Actualizacion datetime NULL,
    PV_Alerta_Id int NULL,
    Articulo_Id varchar(255) NULL
)
GO

-- TFacturaLinea.16.vb:225
CREATE TABLE PV_Alerta_Sucursal (
    PV_Alerta_Sucursal_Fec_Actualizacion datetime NULL,
    PV_Alerta_Sucursal_Id int IDENTITY(1,1) NOT NULL,
    PV_Alerta_Fec_Actualizacion datetime NULL,
    PV_Alerta_Id int NULL,
    Sucursal_Id int NULL
)
GO

-- TMonitorValores.vb:124
CREATE TABLE PV_Analiza_AcumuladoVsDeposito_Sucursal_Caja (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Usuario_id int NULL,
    Deposito_Efectivo float NULL,
    Deposito_Cheque float NULL,
    Deposito_MonedaExt float NULL,
    Valores float NULL,
    Fecha_Consulta datetime NULL,
    Cierre_Fecha_Apertura datetime NULL,
    Caja_id smallint NULL,
    Cierre_Id int NULL,
    Operacion_id int NULL,
    Cierre_Fecha_Cierre datetime NULL,
    Cierre_Estado varchar(255) NULL
)
GO

-- TBonificacion.vb:306
CREATE TABLE PV_Bonificacion_Cliente (
    Cliente_id int NULL,
    Emp_id int NULL,
    Bonificacion_id int NULL,
    BC_Fec_Actualizacion datetime NULL
)
GO

-- TBonificacion.vb:435
CREATE TABLE PV_Bonificacion_Detalle (
    Emp_Id int NULL,
    Bonificacion_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Detalle_Cantidad_Bonificada float NULL,
    BD_Fec_Actualizacion datetime NULL
)
GO





-- TBarra_Opcion.vb:288
CREATE TABLE PV_Preventa_Barra_Opcion (
    Nombre varchar(255) NULL,
    FX varchar(255) NULL,
    Barra varchar(255) NULL,
    Texto varchar(255) NULL,
    ImageIndex varchar(255) NULL,
    ToolTip varchar(255) NULL,
    PBO_Fec_Actualizacion datetime NULL,
    Enabled bit NULL,
    BO_Padre varchar(255) NULL
)
GO

-- TPreventa.13.vb:143
CREATE TABLE PV_Preventa_Detalle_Aseguradora (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Preventa_Id bigint NULL,
    Aseguradora_Id int NULL,
    Aseguradora_Nombre varchar(255) NULL,
    Aseguradora_Imprime_Ticket bit NULL,
    Aseguradora_Poliza_Id int NULL,
    Poliza_Porc_Copago float NULL,
    Aseguradora_Poliza_Afiliado_Id int NULL,
    Parentesco_Id int NULL,
    Poliza_Monto_Copago float NULL,
    Poliza_Monto_Cliente float NULL,
    Aseguradora_Monto_Descuento float NULL,
    Deducible float NULL,
    Copago_Cliente float NULL,
    Monto_Cliente float NULL,
    Poliza_Nombre varchar(255) NULL,
    Poliza_Numero int NULL,
    Afiliado_Nombre varchar(255) NULL,
    Afiliado_Numero_Certificado int NULL,
    Parentesco_Nombre varchar(255) NULL,
    Numero_Reclamo_Interfaz int NULL,
    Codigo_Solicitud varchar(255) NULL,
    Poliza_Tipo_Copago varchar(255) NULL
)
GO

-- TPreventa.13.vb:100
CREATE TABLE PV_Preventa_Detalle_Convenio (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Preventa_Id bigint NULL,
    Convenio_Id int NULL,
    Convenio_Nombre varchar(255) NULL,
    Convenio_Imprime_Ticket bit NULL,
    Convenio_Porc_Copago float NULL,
    Convenio_Afiliado_Id int NULL,
    Afiliado_Nombre varchar(255) NULL,
    Afiliado_Numero_Carne int NULL,
    Parentesco_Id int NULL,
    Parentesco_Nombre varchar(255) NULL,
    Convenio_OC_Numero int NULL,
    Convenio_OC_Monto float NULL,
    Convenio_Monto_Cliente float NULL,
    Convenio_Cantidad_Cuotas float NULL,
    Convenio_Afiliado_Id_Titular varchar(255) NULL,
    Afiliado_Identificacion varchar(255) NULL,
    Convenio_Monto_Copago float NULL
)
GO

-- TPreventa.11.vb:305
CREATE TABLE PV_Preventa_Detalle_Cupon (
    Emp_Id int NULL,
    TipoDoc_id smallint NULL,
    Suc_Id int NULL,
    Preventa_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Promocion_Cupon_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Cupon_Tipo varchar(255) NULL,
    Promocion_Cupon_Descuento float NULL,
    Promocion_Cupon_Porcentaje float NULL,
    Promocion_Cupon_Monto float NULL,
    Promocion_Cupon_Piezas_Base varchar(255) NULL,
    Promocion_Cupon_Piezas_Nocobradas varchar(255) NULL,
    Detalle_Cupon_Monto float NULL
)
GO

-- TPreventa.11.vb:216
CREATE TABLE PV_Preventa_Detalle_Descuento (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Preventa_Id bigint NULL,
    TipoDoc_id smallint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Descuento_Id int NULL,
    Descuento_Nombre float NULL,
    Descuento_Monto float NULL,
    Descuento_Porcentaje float NULL,
    Descuento_Origen float NULL
)
GO

-- TPreventa.11.vb:260
CREATE TABLE PV_Preventa_Detalle_Descuento_Nota (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Preventa_Id bigint NULL,
    TipoDoc_id smallint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Descuento_Id int NULL,
    Descuento_Nombre float NULL,
    Descuento_Monto float NULL,
    Descuento_Porcentaje float NULL,
    Descuento_Origen float NULL
)
GO

-- TPreventa.10.vb:144
CREATE TABLE PV_Preventa_Detalle_Impuestos (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Preventa_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(50) NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Cant float NULL,
    Impuesto_Precio float NULL,
    Impuesto_Porc_Original float NULL,
    Impuesto_Porc_Exoneracion float NULL,
    TipoDoc_id int NULL
)
GO

-- TPreventa.13.vb:266
CREATE TABLE PV_Preventa_Detalle_Laboratorio_Descuento (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Preventa_Id bigint NULL,
    Laboratorio_Descuento_Venta_Id int NULL,
    Laboratorio_Monto float NULL,
    Cliente_Id int NULL
)
GO

-- TPreventa.7.vb:32
CREATE TABLE PV_Preventa_Detalle_Observacion (
    Emp_Id smallint NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id smallint NULL,
    Preventa_Id bigint NULL,
    GrupoObs_Id int NULL,
    Observ_Id int NULL,
    Observ_Custom_Id int NULL,
    FacObs_Valor float NULL,
    FacObs_Nombre varchar(255) NULL,
    FacObs_Resultado varchar(255) NULL,
    FacObs_Fec_Actualizacion datetime NULL
)
GO

-- TPreventa.11.vb:169
CREATE TABLE PV_Preventa_Detalle_Pendiente_Entrega (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Preventa_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_id varchar(255) NULL,
    Detalle_Cantidad decimal(18,4) NULL,
    Detalle_Entregado int NULL,
    Detalle_Domicilio decimal(18,4) NULL
)
GO

-- TPreventa.7.vb:194
CREATE TABLE PV_Preventa_Detalle_Promocion (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Preventa_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Promocion_Tipo varchar(255) NULL,
    Promocion_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Precio float NULL
)
GO

-- TPreventa.10.vb:217
CREATE TABLE PV_Preventa_Detalle_Serie (
    Emp_id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_id smallint NULL,
    Preventa_Id bigint NULL,
    Articulo_id varchar(255) NULL,
    Detalle_ID int NULL,
    Detalle_Serie varchar(255) NULL,
    Detalle_Fecha datetime NULL,
    Detalle_DiasGarantia int NULL,
    Detalle_Devuelto float NULL,
    Detalle_Fecha_Dev datetime NULL,
    Impuesto_Id int NULL,
    Servicio_Id varchar(200) NULL,
    SI_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    Impuesto_Nombre varchar(200) NULL
)
GO

-- TPreventa.10.vb:273
CREATE TABLE PV_Preventa_Detalle_Servicio (
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_Id int NULL,
    Preventa_Id bigint NULL,
    Servicio_id int NULL,
    Detalle_Monto float NULL,
    Detalle_Impuesto float NULL,
    Detalle_Total float NULL,
    Caja_Id int NULL,
    Recibo_Id int NULL,
    Pago_Id int NULL,
    Pago_Numero varchar(200) NULL,
    Pago_Fecha datetime NULL,
    Pago_Descripcion varchar(200) NULL,
    Banco_Id int NULL,
    Pago_Total float NULL,
    Pago_Total_Moneda money NULL,
    Pago_Total_Tipo_Cambio money NULL,
    Moneda_Id int NULL,
    Tipo_Id int NULL,
    Pago_Aprovacion varchar(200) NULL,
    MonederoTarj_Id varchar(200) NULL,
    Tarjeta_id int NULL,
    Pago_Suc_Ref int NULL,
    Pago_Caj_Ref int NULL,
    Pago_Fac_Ref int NULL,
    Cierre_Id int NULL,
    Autorizador_Id int NULL
)
GO

-- TPreventa.11.vb:78
CREATE TABLE PV_Preventa_Detalle_Servicio_Impuesto (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Preventa_Id bigint NULL,
    Detalle_Id int NULL,
    Servicio_Id int NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Monto float NULL
)
GO

-- TPreventa.12.vb:258
CREATE TABLE PV_Preventa_Encuesta (
    Emp_Id int NULL,
    TipoDoc_id smallint NULL,
    Suc_Id int NULL,
    Preventa_id bigint NULL,
    Pregunta_id int NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Pregunta varchar(255) NULL,
    Detalle_Respuesta varchar(255) NULL
)
GO

-- TPreventa.10.vb:183
CREATE TABLE PV_Preventa_Gasto (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Preventa_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Gasto_Id int NULL,
    Gasto_Valor float NULL,
    Gasto_Monto float NULL,
    Gasto_Total float NULL,
    TipoDoc_id smallint NULL,
    Gasto_Impuesto float NULL
)
GO

-- TDevolucion.2.vb:172 (first seen in 025)
CREATE TABLE PV_Servicio_Impuesto (
    SI_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    Impuesto_Nombre varchar(255) NULL,
    Emp_Id smallint NULL,
    Servicio_Id int NULL,
    Impuesto_Id int NULL
)
GO

-- TFacturaLinea.16.vb:202
CREATE TABLE PV_Tipo_Alerta (
    PV_Tipo_Alerta_Activa bit NULL,
    PV_Tipo_Alerta_Fec_Actualizacion datetime NULL,
    PV_Tipo_Alerta_Id int IDENTITY(1,1) NOT NULL,
    Emp_Id smallint NULL,
    PV_Tipo_Alerta_Prioridad varchar(255) NULL,
    PV_Tipo_Alerta_Nombre varchar(255) NULL
)
GO

-- TRecibo.vb:501 (first seen in 025)
CREATE TABLE Recibo_Forma_Pago (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Recibo_Id int NULL,
    Tipo_Id int NULL,
    Pago_Id int NULL,
    Pago_Fecha datetime NULL,
    Pago_Numero varchar(50) NULL,
    Pago_Descripcion varchar(255) NULL,
    Pago_Aprovacion varchar(255) NULL,
    Moneda_Id int NULL,
    Banco_Id int NULL,
    MonederoTarj_Id varchar(255) NULL,
    Tarjeta_id int NULL,
    Pago_Total float NULL,
    Pago_Total_Moneda float NULL,
    Pago_Total_Tipo_Cambio float NULL,
    Pago_Suc_Ref int NULL,
    Pago_Caj_Ref int NULL,
    Pago_Fac_Ref int NULL,
    Cierre_Id int NULL,
    Autorizador_Id int NULL
)
GO

-- TFactura.35.vb:218
CREATE TABLE Regalia_Detalle (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Regalia_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Bodega_Id int NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Cantidad decimal(18,4) NULL,
    Detalle_Articulo_Nombre varchar(255) NULL,
    Detalle_Costo_Unitario float NULL,
    Detalle_Precio_Unitario float NULL,
    Detalle_Interfaz_Autorizacion varchar(255) NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Total float NULL,
    Tarjeta_Nombre varchar(200) NULL,
    Tarjeta_Id int NULL,
    Tarjeta_Activa bit NULL,
    Tarjeta_Fec_Actualizacion datetime NULL,
    Codigo_Interfaz varchar(200) NULL,
    Tarjeta_Porcentaje float NULL,
    Articulo_Nombre varchar(200) NULL,
    Prov_Id int NULL,
    Prov_Nombre varchar(200) NULL,
    Categoria_Id int NULL,
    Categoria_Nombre varchar(200) NULL,
    Depto_Id int NULL,
    Depto_Nombre varchar(200) NULL
)
GO

-- TFactura.35.vb:148
CREATE TABLE Regalia_Encabezado (
    Mov_Id int NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Regalia_Id int NULL,
    Preventa_Id bigint NULL,
    Bodega_Id int NULL,
    Cliente_Id int NULL,
    Operacion_id int NULL,
    Cierre_id int NULL,
    Usuario_Id int NULL,
    Vendedor_Id int NULL,
    Regalia_Fecha datetime NULL,
    Regalia_Articulos float NULL,
    Regalia_Cliente varchar(255) NULL,
    Regalia_Costo float NULL,
    Regalia_Total float NULL,
    Regalia_Nota_Pie varchar(255) NULL,
    Regalia_Nota_Encabezado varchar(255) NULL,
    Identificacion_Id varchar(50) NULL,
    Identificacion_Nombre varchar(255) NULL,
    Regalia_Origen varchar(255) NULL
)
GO

-- TServicioExternoConciliacion.vb:100
CREATE TABLE Servicio_Externo_Conciliacion_Autorizador (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id int NULL,
    Autorizador_Id int NULL,
    Servicio_Id int NULL,
    Tipo_Documento int NULL,
    Conciliacion_Estado int NULL,
    Conciliacion_FechaHora datetime NULL,
    Conciliacion_Llave varchar(255) NULL,
    Conciliacion_Periodo int NULL,
    Conciliacion_Recaudador int NULL,
    Conciliacion_Referencia varchar(255) NULL,
    Conciliacion_Servicio int NULL,
    Conciliacion_Total float NULL,
    Conciliacion_Comision float NULL,
    Conciliacion_Recibo varchar(255) NULL,
    Conciliacion_Trans_Proveedor varchar(255) NULL,
    Conciliacion_Factura_Autorizador varchar(255) NULL,
    Factura_Servicio_Externo int NULL,
    Consecutivo bigint NULL,
    Recibo_Servicio_Externo int NULL
)
GO

-- TServicioExternoConciliacion.vb:467
CREATE TABLE Servicio_Externo_Conciliacion_Local (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Autorizador_Id int NULL,
    Servicio_Id int NULL,
    Tipo_Documento int NULL,
    Conciliacion_FechaHora datetime NULL,
    Conciliacion_Llave varchar(255) NULL,
    Conciliacion_Total float NULL,
    Conciliacion_Comision float NULL,
    Conciliacion_Mensaje varchar(255) NULL,
    Factura_Servicio_Externo int NULL
)
GO

-- TOperacionCaja.9.vb:179 (first seen in 025)
CREATE TABLE Tarjeta (
    Tarjeta_Activa bit NULL,
    Tarjeta_Fec_Actualizacion datetime NULL,
    Codigo_Interfaz varchar(255) NULL,
    Tarjeta_Porcentaje float NULL,
    Emp_id smallint NULL,
    Tarjeta_id int NULL,
    Tarjeta_Nombre varchar(255) NULL
)
GO

-- WELVAVEX.Facturacion.2.vb:112
CREATE TABLE Ticket_Cola_Despacho (
    Consecutivo bigint NULL,
    Factura_Id int NULL,
    Caja_Id smallint NULL,
    Factura_Cliente varchar(255) NULL,
    Factura_Fecha datetime NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL
)
GO

-- WELVAVEX.Facturacion.2.vb:42
CREATE TABLE Ticket_Cola_Despacho_Control (
    Fecha_Ultima_Actualizacion datetime NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL
)
GO

-- TFactura.22.vb:80
CREATE TABLE Ticket_Detalle_Alerta (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Alerta_Id int NULL,
    Tipo_Alerta_Id int NULL,
    Detalle_Alerta_Nombre varchar(255) NULL,
    Detalle_Alerta_Descripcion varchar(255) NULL,
    Detalle_Alerta_Color varchar(255) NULL,
    Detalle_Alerta_Mensaje varchar(255) NULL,
    Detalle_Tipo_Alerta_Nombre varchar(255) NULL,
    Detalle_Tipo_Alerta_Prioridad varchar(255) NULL
)
GO

-- TFactura.25.vb:42
CREATE TABLE Ticket_Detalle_Aseguradora (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Aseguradora_Id int NULL,
    Aseguradora_Nombre varchar(255) NULL,
    Aseguradora_Imprime_Ticket bit NULL,
    Aseguradora_Poliza_Id int NULL,
    Poliza_Nombre varchar(255) NULL,
    Poliza_Numero int NULL,
    Poliza_Porc_Copago float NULL,
    Aseguradora_Poliza_Afiliado_Id int NULL,
    Afiliado_Nombre varchar(255) NULL,
    Afiliado_Numero_Certificado int NULL,
    Parentesco_Id int NULL,
    Parentesco_Nombre varchar(255) NULL,
    Poliza_Monto_Copago float NULL,
    Poliza_Monto_Cliente float NULL,
    FP_Efectivo float NULL,
    FP_Tarjeta float NULL,
    FP_Cheque float NULL,
    FP_Monedero float NULL,
    FP_NotaCredito float NULL,
    FP_Cupon float NULL,
    Aseguradora_Monto_Descuento float NULL,
    Deducible float NULL,
    Copago_Cliente float NULL,
    Monto_Cliente float NULL,
    Numero_Reclamo_Interfaz int NULL,
    Codigo_Solicitud varchar(255) NULL,
    Aseguradora_Imprime_Copago bit NULL,
    Aseguradora_Descuento_Nota float NULL,
    Poliza_Tipo_Copago varchar(255) NULL
)
GO

-- TFactura.25.vb:101
CREATE TABLE Ticket_Detalle_Aseguradora_FP (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Tipo_Id int NULL,
    Pago_Id int NULL,
    Pago_Fecha datetime NULL,
    Pago_Numero int NULL,
    Pago_Descripcion varchar(255) NULL,
    Pago_Aprobacion varchar(255) NULL,
    Moneda_Id int NULL,
    Banco_Id int NULL,
    MonederoTarj_Id varchar(255) NULL,
    Tarjeta_id int NULL,
    Pago_Total float NULL,
    Pago_Total_Moneda float NULL,
    Pago_Total_Tipo_Cambio float NULL,
    Pago_Suc_Ref int NULL,
    Pago_Caj_Ref int NULL,
    Pago_Fac_Ref int NULL,
    Pago_Cupon_Automatico varchar(255) NULL,
    Cierre_Id int NULL,
    Pago_Fecha_Vencimiento datetime NULL,
    Autorizador_Id int NULL,
    Tarjeta_Impuesto float NULL
)
GO

-- TFactura.23.vb:346
CREATE TABLE Ticket_Detalle_Bono (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Detalle_Cant_Facturado int NULL,
    Bonificacion_Id int NULL,
    Articulo_Bono varchar(255) NULL,
    Detalle_Cant_Bono int NULL
)
GO

-- TFactura3.vb:54
CREATE TABLE Ticket_Detalle_Convenio (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Convenio_Id int NULL,
    Convenio_Nombre varchar(255) NULL,
    Convenio_Imprime_Ticket bit NULL,
    Convenio_Porc_Copago float NULL,
    Convenio_Afiliado_Id int NULL,
    Afiliado_Nombre varchar(255) NULL,
    Afiliado_Numero_Carne int NULL,
    Parentesco_Id int NULL,
    Parentesco_Nombre varchar(255) NULL,
    Convenio_OC_Numero int NULL,
    Convenio_OC_Monto float NULL,
    Convenio_Monto_Copago float NULL,
    Convenio_Monto_Cliente float NULL,
    FP_Efectivo float NULL,
    FP_Tarjeta float NULL,
    FP_Cheque float NULL,
    FP_Monedero float NULL,
    FP_NotaCredito float NULL,
    FP_Cupon float NULL,
    Convenio_Cantidad_Cuotas float NULL,
    Convenio_Afiliado_Id_Titular varchar(255) NULL,
    Afiliado_Identificacion varchar(255) NULL
)
GO

-- TFactura3.vb:100
CREATE TABLE Ticket_Detalle_Convenio_FP (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Tipo_Id int NULL,
    Pago_Id int NULL,
    Pago_Fecha datetime NULL,
    Pago_Numero int NULL,
    Pago_Descripcion varchar(255) NULL,
    Pago_Aprobacion varchar(255) NULL,
    Moneda_Id int NULL,
    Banco_Id int NULL,
    MonederoTarj_Id varchar(255) NULL,
    Tarjeta_id int NULL,
    Pago_Total float NULL,
    Pago_Total_Moneda float NULL,
    Pago_Total_Tipo_Cambio float NULL,
    Pago_Suc_Ref int NULL,
    Pago_Caj_Ref int NULL,
    Pago_Fac_Ref int NULL,
    Pago_Cupon_Automatico varchar(255) NULL,
    Cierre_Id int NULL,
    Pago_Fecha_Vencimiento datetime NULL,
    Autorizador_Id int NULL,
    Tarjeta_Impuesto float NULL
)
GO

-- TFactura.22.vb:202
CREATE TABLE Ticket_Detalle_Cupon (
    Emp_Id int NULL,
    TipoDoc_id smallint NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Promocion_Cupon_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Cupon_Tipo varchar(255) NULL,
    Promocion_Cupon_Descuento float NULL,
    Promocion_Cupon_Porcentaje float NULL,
    Promocion_Cupon_Monto float NULL,
    Promocion_Cupon_Piezas_Base varchar(255) NULL,
    Promocion_Cupon_Piezas_Nocobradas varchar(255) NULL,
    Detalle_Cupon_Monto float NULL
)
GO

-- TApartado.vb:1256
CREATE TABLE Ticket_Detalle_Descuento (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Descuento_Id int NULL,
    Descuento_Nombre float NULL,
    Descuento_Monto float NULL,
    Descuento_Porcentaje float NULL,
    Descuento_Origen float NULL
)
GO

-- TFactura.22.vb:35
CREATE TABLE Ticket_Detalle_Descuento_Nota (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Descuento_Id int NULL,
    Descuento_Nombre float NULL,
    Descuento_Monto float NULL,
    Descuento_Porcentaje float NULL,
    Descuento_Origen float NULL
)
GO

-- TDevolucion.9.vb:153
CREATE TABLE Ticket_Detalle_Laboratorio_Descuento (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Laboratorio_Descuento_Venta_Id int NULL,
    Laboratorio_Monto float NULL,
    Cliente_Id int NULL,
    Servicio_id int NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Monto float NULL,
    Impuesto_Porc_Original float NULL,
    Impuesto_Porc_Exoneracion float NULL
)
GO

-- TDevolucion.10.vb:23
CREATE TABLE Ticket_Detalle_Observacion (
    Emp_Id smallint NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    GrupoObs_Id int NULL,
    Observ_Id int NULL,
    Observ_Custom_Id int NULL,
    FacObs_Valor float NULL,
    FacObs_Nombre varchar(255) NULL,
    FacObs_Fec_Actualizacion datetime NULL,
    GrupoObs_Tipo varchar(255) NULL
)
GO

-- TApartado.vb:1352
CREATE TABLE Ticket_Detalle_Promocion (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Promocion_Tipo varchar(255) NULL,
    Promocion_Id int NULL,
    Promocion_Nombre varchar(255) NULL,
    Promocion_Precio float NULL,
    Promocion_Cantidad float NULL,
    Unidad_Id int NULL,
    Unidad_Nombre varchar(200) NULL,
    Unidad_Tipo varchar(200) NULL,
    Unidad_Default bit NULL,
    Unidad_Simbolo varchar(200) NULL,
    Unidad_Fec_Actualizacion datetime NULL
)
GO

-- TApartado.vb:1306
CREATE TABLE Ticket_Detalle_Serie (
    Factura_Fecha datetime NULL,
    Emp_id smallint NULL,
    Tipodoc_id smallint NULL,
    Suc_id smallint NULL,
    Caja_id smallint NULL,
    Factura_id int NULL,
    Articulo_id varchar(255) NULL,
    Detalle_Id int NULL,
    Detalle_Serie varchar(255) NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Devuelto bit NULL,
    Detalle_Fecha_Dev datetime NULL,
    Detalle_DiasGarantia int NULL
)
GO

-- TFactura.24.vb:150
CREATE TABLE Ticket_Detalle_ServExterno (
    rCodigoRespuesta varchar(255) NULL,
    Emp_Id smallint NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Autorizador_Id int NULL,
    FechaTransaccion datetime NULL,
    pMonto float NULL,
    NumAutorizacion varchar(255) NULL,
    Servicio_Id int NULL,
    pReferencia varchar(255) NULL,
    Servicio_Agencia varchar(255) NULL,
    Servicio_Nombre varchar(255) NULL,
    Mensaje varchar(255) NULL,
    Servicio_Recibo_Numero int NULL,
    Servicio_Recibo_Periodo varchar(255) NULL,
    Servicio_Recibo_Vencimiento datetime NULL,
    Servicio_Recibo_Cliente varchar(255) NULL,
    Servicio_Recibo_Conceptos_Informativos varchar(255) NULL,
    Servicio_Recibo_Conceptos_Pagos varchar(255) NULL,
    Servicio_Recibo_Moneda varchar(255) NULL,
    Factura_Moneda_Tipo_Cambio float NULL,
    Servicio_Llave_Consulta int NULL,
    Factura_Servicio_Externo int NULL,
    Comision float NULL,
    Servicio_Empresa varchar(255) NULL,
    Servicio_Recibo_Consecutivo int NULL,
    Servicio_Recibo_Estado varchar(255) NULL,
    Articulo_Id varchar(255) NULL,
    Articulo_Nombre varchar(255) NULL,
    pApMaterno varchar(255) NULL,
    pSKU varchar(255) NULL,
    pTipoMensaje int NULL,
    pTipoServicio varchar(255) NULL,
    Proveedor int NULL
)
GO

-- TDevolucion.8.vb:37 (first seen in 025)
CREATE TABLE Ticket_Detalle_Servicio_Impuesto (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Servicio_Id int NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Monto float NULL
)
GO

-- TFactura.22.vb:290
CREATE TABLE Ticket_Patrocinador (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Promocion_Id int NULL,
    Promocion_Cant_Cupones int NULL,
    Promocion_Cant_Patrocinadores int NULL,
    Promocion_Limite_Cupones float NULL,
    Promocion_Fec_Actualizacion datetime NULL
)
GO

-- TRetiroCaja.vb:363
CREATE TABLE Tipo_Gasto_X_Sucursal (
    TGS_Fec_Actualizacion datetime NULL,
    TGS_MontoMaximo float NULL,
    Emp_Id smallint NULL,
    TipoGasto_Id int NULL,
    Suc_Id smallint NULL
)
GO

-- TRetiroCaja.vb:347
CREATE TABLE Tipo_Gasto_X_Sucursal_Acumulado (
    TGS_MontoMaximo float NULL,
    TGS_MontoAcumulado float NULL,
    Emp_Id int NULL,
    TipoGasto_Id int NULL,
    Suc_Id int NULL,
    Periodo varchar(6) NULL,
    TGS_Fec_Actualizacion datetime NULL
)
GO


-- TPreventa.10.vb:24 (first seen in 025)
CREATE TABLE Unidad (
    Unidad_Nombre varchar(255) NULL,
    Unidad_Tipo int NULL,
    Unidad_Default bit NULL,
    Unidad_Fec_Actualizacion datetime NULL,
    Unidad_Simbolo varchar(255) NULL,
    Emp_Id smallint NULL,
    Unidad_Id int NULL
)
GO

-- TSincronizacion.vb:1792
CREATE TABLE Video_Programa_x_Sucursal (
    Video_Fec_Actualizacion datetime NULL,
    Emp_Id smallint NULL,
    Programa_Id int NULL,
    Suc_Id smallint NULL
)
GO

-- TEnvioCorreo.vb:529
CREATE TABLE EsquemaEmail_ParametroSQL (
    Email_Parametro_ID varchar(100) NULL,
    Email_Parametro_Query varchar(max) NULL
)
GO

-- Till closing (TOperacionCaja.CerrarCaja): totals the till's documents and withdrawals of the closing into its
-- Caja_Cierre row (the X report, TOperacionCaja.ListKey) and marks it closed; Cierre_Z_id 0 = not yet in a Z closing
-- (a closing closed again keeps its Z).
-- Sales are the cash and credit invoices (TipoDoc 1 and 4) of Ticket_Encabezado, returns its TipoDoc 3 documents.
CREATE PROCEDURE dbo.PV_Cerrar_Caja @Emp_id int, @Suc_id int, @Caja_id int, @Operacion_id int, @Cierre_id int,
    @Deposito varchar(50), @Fecha_Cierre datetime
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Articulos float, @Exento float, @Gravado float, @Descuento float, @Impuesto float, @Redondeo float
    DECLARE @Subtotal float, @Total float, @Efectivo float, @Tarjeta float, @Cheque float, @Cupon float
    DECLARE @Monedero float, @NotaCredito float, @Puntos float, @CoPago float, @Creditos float
    DECLARE @Inicial int, @Final int, @No_Contados int, @No_Creditos int, @Devoluciones float, @No_Devoluciones int, @Costo float
    SELECT @Articulos = ISNULL(SUM(Factura_Articulos), 0), @Costo = ISNULL(SUM(Factura_Costo), 0), @Exento = ISNULL(SUM(Factura_Exento), 0),
           @Gravado = ISNULL(SUM(Factura_Gravado), 0), @Descuento = ISNULL(SUM(Factura_Descuento), 0),
           @Impuesto = ISNULL(SUM(Factura_Impuesto), 0), @Redondeo = ISNULL(SUM(Factura_Redondeo), 0),
           @Subtotal = ISNULL(SUM(Factura_Subtotal), 0), @Total = ISNULL(SUM(Factura_Total), 0),
           @Efectivo = ISNULL(SUM(Factura_FP_Efectivo), 0), @Tarjeta = ISNULL(SUM(Factura_FP_Tarjeta), 0),
           @Cheque = ISNULL(SUM(Factura_FP_Cheque), 0), @Cupon = ISNULL(SUM(Factura_FP_Cupon), 0),
           @Monedero = ISNULL(SUM(Factura_FP_Monedero), 0), @NotaCredito = ISNULL(SUM(Factura_FP_NotaCredito), 0),
           @Puntos = ISNULL(SUM(Factura_FP_Puntos), 0), @CoPago = ISNULL(SUM(Factura_FP_CoPago), 0),
           @Creditos = ISNULL(SUM(CASE WHEN TipoDoc_id = 4 THEN Factura_Total ELSE 0 END), 0),
           @No_Creditos = ISNULL(SUM(CASE WHEN TipoDoc_id = 4 THEN 1 ELSE 0 END), 0),
           @No_Contados = ISNULL(SUM(CASE WHEN TipoDoc_id = 1 THEN 1 ELSE 0 END), 0),
           @Inicial = ISNULL(MIN(Factura_Id), 0), @Final = ISNULL(MAX(Factura_Id), 0)
      FROM Ticket_Encabezado
     WHERE Emp_Id = @Emp_id AND Suc_Id = @Suc_id AND Caja_Id = @Caja_id AND Cierre_id = @Cierre_id
       AND TipoDoc_id IN (1, 4) AND ISNULL(Factura_Estado, '') <> 'AN'
    SELECT @Devoluciones = ISNULL(SUM(Factura_Total), 0), @No_Devoluciones = COUNT(*)
      FROM Ticket_Encabezado
     WHERE Emp_Id = @Emp_id AND Suc_Id = @Suc_id AND Caja_Id = @Caja_id AND Cierre_id = @Cierre_id AND TipoDoc_id = 3
    UPDATE Caja_Cierre
       SET Cierre_Estado = 'CLOSE', Cierre_Fecha_Cierre = @Fecha_Cierre, Cierre_Deposito = @Deposito,
           Operacion_id = @Operacion_id, Cierre_Z_id = ISNULL(Cierre_Z_id, 0),
           Cierre_Articulos = @Articulos, Cierre_Costo = @Costo, Cierre_Exento = @Exento, Cierre_Gravado = @Gravado, Cierre_Subtotal = @Subtotal,
           Cierre_Descuento = @Descuento, Cierre_Impuesto = @Impuesto, Cierre_Redondeo = @Redondeo,
           Cierre_Total_Sin_Redondeo = @Total - @Redondeo, Cierre_Total = @Total,
           Cierre_FP_Efectivo = @Efectivo, Cierre_FP_Tarjeta = @Tarjeta, Cierre_FP_Cheque = @Cheque,
           Cierre_FP_Cupon = @Cupon, Cierre_FP_Monedero = @Monedero, Cierre_FP_NotaCredito = @NotaCredito,
           Cierre_FP_Puntos = @Puntos, Cierre_FP_CoPago = @CoPago,
           Cierre_Devoluciones = @Devoluciones, Cierre_Devoluciones_Efectivo = @Devoluciones, Cierre_Devoluciones_Credito = 0,
           Cierre_Inicial_TC = @Inicial, Cierre_Final_TC = @Final, Cierre_Articulos_TC = @Articulos,
           Cierre_Exento_TC = @Exento, Cierre_Gravado_TC = @Gravado, Cierre_Descuento_TC = @Descuento,
           Cierre_Impuesto_TC = @Impuesto, Cierre_Redondeo_TC = @Redondeo, Cierre_Creditos_TC = @Creditos,
           Cierre_Devoluciones_TC = @Devoluciones, Cierre_Notas_Credito_TC = 0, Cierre_No_Creditos_TC = @No_Creditos,
           Cierre_No_Devoluciones_TC = @No_Devoluciones, Cierre_No_Notas_Credito_TC = 0, Cierre_No_Contados_TC = @No_Contados,
           Cierre_Ret_Efectivo = (SELECT ISNULL(SUM(Retiro_Efectivo), 0) FROM Caja_Cierre_Retiro R WHERE R.Emp_id = @Emp_id AND R.Suc_id = @Suc_id AND R.Caja_id = @Caja_id AND R.Cierre_id = @Cierre_id),
           Cierre_Ret_Tarjeta = (SELECT ISNULL(SUM(Retiro_Tarjeta), 0) FROM Caja_Cierre_Retiro R WHERE R.Emp_id = @Emp_id AND R.Suc_id = @Suc_id AND R.Caja_id = @Caja_id AND R.Cierre_id = @Cierre_id),
           Cierre_Ret_Cheque = (SELECT ISNULL(SUM(Retiro_Cheque), 0) FROM Caja_Cierre_Retiro R WHERE R.Emp_id = @Emp_id AND R.Suc_id = @Suc_id AND R.Caja_id = @Caja_id AND R.Cierre_id = @Cierre_id),
           Cierre_Ret_Cupon = (SELECT ISNULL(SUM(Retiro_Cupon), 0) FROM Caja_Cierre_Retiro R WHERE R.Emp_id = @Emp_id AND R.Suc_id = @Suc_id AND R.Caja_id = @Caja_id AND R.Cierre_id = @Cierre_id),
           Cierre_Ret_Monedero = (SELECT ISNULL(SUM(Retiro_Monedero), 0) FROM Caja_Cierre_Retiro R WHERE R.Emp_id = @Emp_id AND R.Suc_id = @Suc_id AND R.Caja_id = @Caja_id AND R.Cierre_id = @Cierre_id),
           Cierre_Ret_NotaCredito = (SELECT ISNULL(SUM(Retiro_NotaCredito), 0) FROM Caja_Cierre_Retiro R WHERE R.Emp_id = @Emp_id AND R.Suc_id = @Suc_id AND R.Caja_id = @Caja_id AND R.Cierre_id = @Cierre_id)
     WHERE Emp_id = @Emp_id AND Suc_id = @Suc_id AND Caja_id = @Caja_id AND Cierre_id = @Cierre_id
END
GO
-- Daily Z closing (TOperacionCaja.CerrarCaja_CierreZ): the till's closed closings not yet in a Z (Cierre_Z_id 0) are
-- summed into the next Caja_Cierre_Z row (ListKey_CierreZ reads it) and take its number.
CREATE PROCEDURE dbo.PV_Cerrar_Caja_Cierre_Z @Emp_id int, @Suc_id int, @Caja_id int, @Fecha_Cierre datetime, @Usuario_id int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Z int
    IF NOT EXISTS (SELECT 1 FROM Caja_Cierre WHERE Emp_id = @Emp_id AND Suc_id = @Suc_id AND Caja_id = @Caja_id
                      AND Cierre_Estado = 'CLOSE' AND ISNULL(Cierre_Z_id, 0) = 0)
        THROW 50000, 'No hay cierres de caja pendientes de cierre Z', 1;
    ELSE
    BEGIN
        SELECT @Z = ISNULL(MAX(Cierre_id), 0) + 1 FROM Caja_Cierre_Z WHERE Emp_Id = @Emp_id AND Suc_Id = @Suc_id AND Caja_Id = @Caja_id
        INSERT INTO Caja_Cierre_Z (Emp_Id, Suc_Id, Caja_Id, Cierre_id, Cierre_Anio, Cierre_Mes, Cierre_Dia, Cierre_Fecha, Usuario_Id,
               Cierre_Tiquete_Inicial, Cierre_Tiquete_Final, Cierre_Articulos, Cierre_Exento, Cierre_Gravado, Cierre_Descuento,
               Cierre_Impuesto, Cierre_Redondeo, Cierre_Creditos, Cierre_Devoluciones, Cierre_Notas_Credito, Cierre_No_Creditos,
               Cierre_No_Devoluciones, Cierre_No_Notas_Credito, Cierre_Retencion, Cierre_Retencion_Contado, Cierre_Retencion_Credito,
               Cierre_Percepcion, Cierre_Percepcion_Contado, Cierre_Percepcion_Credito, Cierre_No_Contados_TC, Cierre_Z_Mensual_id)
        SELECT @Emp_id, @Suc_id, @Caja_id, @Z, YEAR(@Fecha_Cierre), MONTH(@Fecha_Cierre), DAY(@Fecha_Cierre), @Fecha_Cierre, @Usuario_id,
               MIN(Cierre_Inicial_TC), MAX(Cierre_Final_TC), SUM(ISNULL(Cierre_Articulos, 0)), SUM(ISNULL(Cierre_Exento, 0)),
               SUM(ISNULL(Cierre_Gravado, 0)), SUM(ISNULL(Cierre_Descuento, 0)), SUM(ISNULL(Cierre_Impuesto, 0)),
               SUM(ISNULL(Cierre_Redondeo, 0)), SUM(ISNULL(Cierre_Creditos_TC, 0)), SUM(ISNULL(Cierre_Devoluciones, 0)),
               SUM(ISNULL(Cierre_Notas_Credito_TC, 0)), SUM(ISNULL(Cierre_No_Creditos_TC, 0)), SUM(ISNULL(Cierre_No_Devoluciones_TC, 0)),
               SUM(ISNULL(Cierre_No_Notas_Credito_TC, 0)), 0, 0, 0, 0, 0, 0, SUM(ISNULL(Cierre_No_Contados_TC, 0)), 0
          FROM Caja_Cierre
         WHERE Emp_id = @Emp_id AND Suc_id = @Suc_id AND Caja_id = @Caja_id AND Cierre_Estado = 'CLOSE' AND ISNULL(Cierre_Z_id, 0) = 0
        UPDATE Caja_Cierre SET Cierre_Z_id = @Z
         WHERE Emp_id = @Emp_id AND Suc_id = @Suc_id AND Caja_id = @Caja_id AND Cierre_Estado = 'CLOSE' AND ISNULL(Cierre_Z_id, 0) = 0
        UPDATE Caja SET Caja_Fec_Ult_Cierre_Z = @Fecha_Cierre WHERE Emp_Id = @Emp_id AND Suc_Id = @Suc_id AND Caja_Id = @Caja_id
    END
END
GO
-- Monthly Z closing (TOperacionCaja.CerrarCaja_CierreZMensual): the till's Z closings of the year and month not yet in a
-- monthly one are summed into the next Caja_Cierre_Z_Mensual row, with the month's card and bank payments beside it.
CREATE PROCEDURE dbo.PV_Cerrar_Caja_Cierre_Z_Mensual @Emp_id int, @Suc_id int, @Caja_id int, @Anio int, @Mes int, @Usuario_id int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @M int
    SELECT @M = ISNULL(MAX(Cierre_id), 0) + 1 FROM Caja_Cierre_Z_Mensual WHERE Emp_id = @Emp_id AND Suc_id = @Suc_id AND Caja_id = @Caja_id
    INSERT INTO Caja_Cierre_Z_Mensual (Emp_id, Suc_id, Caja_id, Cierre_id, Cierre_Anio, Cierre_Mes, Cierre_Fecha, Usuario_id,
           Cierre_Tiquete_Inicial, Cierre_Tiquete_Final, Cierre_Articulos, Cierre_Exento, Cierre_Gravado, Cierre_Descuento,
           Cierre_Impuesto, Cierre_Redondeo, Cierre_Creditos, Cierre_Devoluciones, Cierre_Notas_Credito, Cierre_No_Creditos,
           Cierre_No_Devoluciones, Cierre_No_Notas_Credito, Cierre_No_Contados_TC)
    SELECT @Emp_id, @Suc_id, @Caja_id, @M, @Anio, @Mes, GETDATE(), @Usuario_id,
           MIN(Cierre_Tiquete_Inicial), MAX(Cierre_Tiquete_Final), SUM(ISNULL(Cierre_Articulos, 0)), SUM(ISNULL(Cierre_Exento, 0)),
           SUM(ISNULL(Cierre_Gravado, 0)), SUM(ISNULL(Cierre_Descuento, 0)), SUM(ISNULL(Cierre_Impuesto, 0)),
           SUM(ISNULL(Cierre_Redondeo, 0)), SUM(ISNULL(Cierre_Creditos, 0)), SUM(ISNULL(Cierre_Devoluciones, 0)),
           SUM(ISNULL(Cierre_Notas_Credito, 0)), SUM(ISNULL(Cierre_No_Creditos, 0)), SUM(ISNULL(Cierre_No_Devoluciones, 0)),
           SUM(ISNULL(Cierre_No_Notas_Credito, 0)), SUM(ISNULL(Cierre_No_Contados_TC, 0))
      FROM Caja_Cierre_Z
     WHERE Emp_Id = @Emp_id AND Suc_Id = @Suc_id AND Caja_Id = @Caja_id AND Cierre_Anio = @Anio AND Cierre_Mes = @Mes
       AND ISNULL(Cierre_Z_Mensual_id, 0) = 0
    INSERT INTO Caja_Cierre_Z_Mensual_Tarjeta (Emp_id, Suc_id, Caja_id, Cierre_id, Tarjeta_id, Cierre_Monto, Cierre_No_Documentos)
    SELECT @Emp_id, @Suc_id, @Caja_id, @M, P.Tarjeta_id, SUM(P.Pago_Total), COUNT(*)
      FROM Ticket_Forma_Pago P INNER JOIN Ticket_Encabezado T ON T.Emp_Id = P.Emp_Id AND T.TipoDoc_id = P.TipoDoc_id
           AND T.Suc_Id = P.Suc_Id AND T.Caja_Id = P.Caja_Id AND T.Factura_Id = P.Ticket_Id
     WHERE P.Emp_Id = @Emp_id AND P.Suc_Id = @Suc_id AND P.Caja_Id = @Caja_id AND P.Tipo_Id = 2
       AND YEAR(T.Factura_Fecha) = @Anio AND MONTH(T.Factura_Fecha) = @Mes
     GROUP BY P.Tarjeta_id
    INSERT INTO Caja_Cierre_Z_Mensual_Banco (Emp_id, Suc_id, Caja_id, Cierre_id, Banco_id, Cierre_Monto, Cierre_No_Documentos)
    SELECT @Emp_id, @Suc_id, @Caja_id, @M, P.Banco_Id, SUM(P.Pago_Total), COUNT(*)
      FROM Ticket_Forma_Pago P INNER JOIN Ticket_Encabezado T ON T.Emp_Id = P.Emp_Id AND T.TipoDoc_id = P.TipoDoc_id
           AND T.Suc_Id = P.Suc_Id AND T.Caja_Id = P.Caja_Id AND T.Factura_Id = P.Ticket_Id
     WHERE P.Emp_Id = @Emp_id AND P.Suc_Id = @Suc_id AND P.Caja_Id = @Caja_id AND P.Tipo_Id = 4
       AND YEAR(T.Factura_Fecha) = @Anio AND MONTH(T.Factura_Fecha) = @Mes
     GROUP BY P.Banco_Id
    UPDATE Caja_Cierre_Z SET Cierre_Z_Mensual_id = @M
     WHERE Emp_Id = @Emp_id AND Suc_Id = @Suc_id AND Caja_Id = @Caja_id AND Cierre_Anio = @Anio AND Cierre_Mes = @Mes
       AND ISNULL(Cierre_Z_Mensual_id, 0) = 0
    UPDATE Caja SET Caja_Fec_Ult_Cierre_Z_Mensual = GETDATE() WHERE Emp_Id = @Emp_id AND Suc_Id = @Suc_id AND Caja_Id = @Caja_id
END
GO
-- Receivables interface (TInterface_CXC.Insertar_Factura_CXC): the credit invoice becomes an open document of the
-- customer in CxC_Facturas, numbered "Suc-Caja-Factura" as the interface's entry lines are.
CREATE PROCEDURE dbo.PV_Interface_Facturas_CxC @Emp_Id int, @TipoDoc_Id int, @Suc_Id int, @Caja_Id int, @Factura_Id bigint
AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO CxC_Facturas (Empresa, Cliente, Numero, Estado, Tipo, id_tipodoc, Fecha, Vencimiento, Moneda, Contado, Monto, Saldo,
           subtotal, SubExento, descuento, ImpVentas, Concepto, Vendedor, Sucursal, CreacionLocal, Pendiente, FechaTransaccion, Fecha_Actualizacion)
    SELECT T.Emp_Id, T.Cliente_Id, CAST(T.Suc_Id AS varchar(10)) + '-' + CAST(T.Caja_Id AS varchar(10)) + '-' + CAST(T.Factura_Id AS varchar(20)),
           1, T.TipoDoc_id, T.TipoDoc_id, T.Factura_Fecha, DATEADD(day, ISNULL(T.Factura_Cliente_Plazo, 0), T.Factura_Fecha), 1,
           CASE WHEN T.TipoDoc_id = 4 THEN 0 ELSE 1 END, T.Factura_Total, T.Factura_Total, T.Factura_Subtotal, T.Factura_Exento,
           T.Factura_Descuento, T.Factura_Impuesto, 'Factura ' + CAST(T.Factura_Id AS varchar(20)), T.Vendedor_Id, T.Suc_Id, 1, 0, GETDATE(), GETDATE()
      FROM Ticket_Encabezado T
     WHERE T.Emp_Id = @Emp_Id AND T.TipoDoc_id = @TipoDoc_Id AND T.Suc_Id = @Suc_Id AND T.Caja_Id = @Caja_Id AND T.Factura_Id = @Factura_Id
END
GO
-- Receivables interface of a return (TInterface_CXC.Insertar_Devolucion_CXC): the return becomes a credit note of the
-- customer in cxc_Notas and lowers the balance of the invoice it returns.
CREATE PROCEDURE dbo.PV_Interface_Notas_CxC @Emp_Id int, @TipoDoc_Id int, @Suc_Id int, @Caja_Id int, @Devolucion_Id bigint, @Usuario_Id int
AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO cxc_Notas (Empresa, Cliente, Numero, Estado, Tipo, id_tipodoc, Fecha, Vencimiento, Usuario, Monto, Saldo, Subtotal,
           Descuento, ImpVentas, Concepto, Moneda, Sucursal, CreacionLocal, pendiente, FechaTransaccion, Fecha_Actualizacion)
    SELECT T.Emp_Id, T.Cliente_Id, CAST(T.Suc_Id AS varchar(10)) + '-' + CAST(T.Caja_Id AS varchar(10)) + '-' + CAST(T.Factura_Id AS varchar(20)),
           1, T.TipoDoc_id, T.TipoDoc_id, T.Factura_Fecha, T.Factura_Fecha, CAST(@Usuario_Id AS varchar(20)), T.Factura_Total, T.Factura_Total,
           T.Factura_Subtotal, T.Factura_Descuento, T.Factura_Impuesto, 'Devolucion ' + CAST(T.Factura_Id AS varchar(20)), 1, T.Suc_Id, 1, 0,
           GETDATE(), GETDATE()
      FROM Ticket_Encabezado T
     WHERE T.Emp_Id = @Emp_Id AND T.TipoDoc_id = @TipoDoc_Id AND T.Suc_Id = @Suc_Id AND T.Caja_Id = @Caja_Id AND T.Factura_Id = @Devolucion_Id
    UPDATE CxC_Facturas
       SET Saldo = Saldo - ISNULL((SELECT SUM(T.Factura_Total) FROM Ticket_Encabezado T WHERE T.Emp_Id = @Emp_Id AND T.TipoDoc_id = @TipoDoc_Id
                                    AND T.Suc_Id = @Suc_Id AND T.Caja_Id = @Caja_Id AND T.Factura_Id = @Devolucion_Id), 0),
           Fecha_Actualizacion = GETDATE()
     WHERE Empresa = @Emp_Id
       AND Numero IN (SELECT CAST(D.Suc_Factura AS varchar(10)) + '-' + CAST(D.Caja_Factura AS varchar(10)) + '-' + CAST(D.Factura_Id AS varchar(20))
                        FROM Factura_Devolucion D
                       WHERE D.Emp_Id = @Emp_Id AND D.TipoDoc_Id = @TipoDoc_Id AND D.Suc_Id = @Suc_Id AND D.Caja_Id = @Caja_Id
                         AND D.Devolucion_Id = @Devolucion_Id)
END
GO
-- SAP interface (TFactura.Insertar_Factura_CXC_SAP): the invoice is staged in SAP_Factura_Encabezado, not yet posted
-- (Numero_Factura_SAP 0), for the SAP-side agent WCFSAP serves.
CREATE PROCEDURE dbo.PV_Interface_Facturas_SAP @Emp_Id int, @TipoDoc_Id int, @Suc_Id int, @Caja_Id int, @Factura_Id bigint
AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO SAP_Factura_Encabezado (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id, Documento, Cliente_id, Factura_Fecha,
           Factura_Vencimiento, Moneda_id, Vendedor_Id, Numero_Factura_SAP)
    SELECT T.Emp_Id, T.TipoDoc_id, T.Suc_Id, T.Caja_Id, T.Factura_Id,
           CAST(T.Suc_Id AS varchar(10)) + '-' + CAST(T.Caja_Id AS varchar(10)) + '-' + CAST(T.Factura_Id AS varchar(20)),
           T.Cliente_Id, T.Factura_Fecha, DATEADD(day, ISNULL(T.Factura_Cliente_Plazo, 0), T.Factura_Fecha), 1, T.Vendedor_Id, 0
      FROM Ticket_Encabezado T
     WHERE T.Emp_Id = @Emp_Id AND T.TipoDoc_id = @TipoDoc_Id AND T.Suc_Id = @Suc_Id AND T.Caja_Id = @Caja_Id AND T.Factura_Id = @Factura_Id
END
GO
-- SAP interface of a return (TDevolucion.Insertar_Devolucion_CXC_SAP, given the returned invoice): each return of the
-- invoice is staged as a credit note in SAP_NotasCxC_Encabezado, with the invoice it returns in SAP_NotasCxC_Devolucion.
CREATE PROCEDURE dbo.PV_Interface_Notas_SAP @Emp_Id int, @TipoDoc_Id int, @Suc_Id int, @Caja_Id int, @Factura_Id bigint, @Usuario_Id int
AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO SAP_NotasCxC_Encabezado (Emp_Id, TipoDoc_id, Suc_Id, Caja_id, Factura_id, Documento, Cliente_id, Factura_Fecha,
           Factura_Vencimiento, Moneda_id, Vendedor_Id, Numero_Factura_SAP, Comentario)
    SELECT T.Emp_Id, T.TipoDoc_id, T.Suc_Id, T.Caja_Id, T.Factura_Id,
           CAST(T.Suc_Id AS varchar(10)) + '-' + CAST(T.Caja_Id AS varchar(10)) + '-' + CAST(T.Factura_Id AS varchar(20)),
           T.Cliente_Id, T.Factura_Fecha, T.Factura_Fecha, 1, T.Vendedor_Id, 0, 'Devolucion de la factura ' + CAST(@Factura_Id AS varchar(20))
      FROM Ticket_Encabezado T INNER JOIN Factura_Devolucion D ON D.Emp_Id = T.Emp_Id AND D.TipoDoc_Id = T.TipoDoc_id
           AND D.Suc_Id = T.Suc_Id AND D.Caja_Id = T.Caja_Id AND D.Devolucion_Id = T.Factura_Id
     WHERE D.Emp_Id = @Emp_Id AND D.Suc_Factura = @Suc_Id AND D.Caja_Factura = @Caja_Id AND D.Factura_Id = @Factura_Id
    INSERT INTO SAP_NotasCxC_Devolucion (Emp_Id, TipoDoc_id, Suc_id, FactTipoDoc_id, FactSuc_id, FactCaja_id, FactFactura_id, FactDocumento)
    SELECT D.Emp_Id, D.TipoDoc_Id, D.Suc_Id, D.TipoDoc_Factura, D.Suc_Factura, D.Caja_Factura, D.Factura_Id,
           CAST(D.Suc_Factura AS varchar(10)) + '-' + CAST(D.Caja_Factura AS varchar(10)) + '-' + CAST(D.Factura_Id AS varchar(20))
      FROM Factura_Devolucion D
     WHERE D.Emp_Id = @Emp_Id AND D.Suc_Factura = @Suc_Id AND D.Caja_Factura = @Caja_Id AND D.Factura_Id = @Factura_Id
END
GO
-- Redo an invoice (TFactura.ReHacer): the ticket, its lines, taxes and payments take the new number, under the current
-- operation, till closing and user.
CREATE PROCEDURE dbo.Pv_Factura_Rehacer @Emp_Id int, @TipoDoc_Id int, @Suc_Id int, @Caja_Id int, @Factura_Id bigint,
    @Factura_Id_Nueva bigint, @Operacion_Id int, @Cierre_Id int, @Usuario_Id int
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Ticket_Encabezado SET Factura_Id = @Factura_Id_Nueva, Operacion_id = @Operacion_Id, Cierre_id = @Cierre_Id, Usuario_Id = @Usuario_Id
     WHERE Emp_Id = @Emp_Id AND TipoDoc_id = @TipoDoc_Id AND Suc_Id = @Suc_Id AND Caja_Id = @Caja_Id AND Factura_Id = @Factura_Id
    UPDATE Ticket_Detalle SET Factura_Id = @Factura_Id_Nueva
     WHERE Emp_Id = @Emp_Id AND TipoDoc_id = @TipoDoc_Id AND Suc_Id = @Suc_Id AND Caja_Id = @Caja_Id AND Factura_Id = @Factura_Id
    UPDATE Ticket_Detalle_Impuestos SET Factura_Id = @Factura_Id_Nueva
     WHERE Emp_Id = @Emp_Id AND TipoDoc_id = @TipoDoc_Id AND Suc_Id = @Suc_Id AND Caja_Id = @Caja_Id AND Factura_Id = @Factura_Id
    UPDATE Ticket_Forma_Pago SET Ticket_Id = @Factura_Id_Nueva
     WHERE Emp_Id = @Emp_Id AND TipoDoc_id = @TipoDoc_Id AND Suc_Id = @Suc_Id AND Caja_Id = @Caja_Id AND Ticket_Id = @Factura_Id
END
GO
-- Pre-invoice article searches of the web/mobile sales agent (TFacturaLinea): the branch's articles for sale with the
-- price of the customer's price level (Cliente_Precio 1-6 picks AxS_Precio1-6).
CREATE PROCEDURE dbo.INV_Prefactura_BuscarArticulos @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Cliente_Id int, @Articulo varchar(100),
    @Categoria_Id int
AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Articulo_Id, A.Articulo_Nombre, A.Articulo_Codigo_Principal, A.Categoria_Id, S.AxS_Porc_Impuesto Impuesto_Porc,
           CASE ISNULL(C.Cliente_Precio, 1) WHEN 2 THEN S.AxS_Precio2 WHEN 3 THEN S.AxS_Precio3 WHEN 4 THEN S.AxS_Precio4
                WHEN 5 THEN S.AxS_Precio5 WHEN 6 THEN S.AxS_Precio6 ELSE S.AxS_Precio1 END Precio
      FROM Articulo_Info A INNER JOIN Articulo_x_Sucursal S ON S.Emp_Id = A.Emp_Id AND S.Articulo_Id = A.Articulo_Id AND S.Suc_Id = @Suc_Id
           LEFT JOIN Cliente C ON C.Emp_Id = A.Emp_Id AND C.Cliente_Id = @Cliente_Id
     WHERE A.Emp_Id = @Emp_Id AND ISNULL(S.AxS_Activo_Venta, 1) = 1
       AND (@Categoria_Id = 0 OR A.Categoria_Id = @Categoria_Id)
       AND (A.Articulo_Id = @Articulo OR A.Articulo_Codigo_Principal = @Articulo OR A.Articulo_Nombre LIKE '%' + @Articulo + '%')
     ORDER BY A.Articulo_Nombre
END
GO
-- The articles suggested with an article (Articulo_Sugerido), priced as above.
CREATE PROCEDURE dbo.INV_Prefactura_BuscarArticulos_Sugeridos @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Cliente_Id int, @Articulo varchar(100)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Articulo_Id, A.Articulo_Nombre, A.Articulo_Codigo_Principal, A.Categoria_Id, S.AxS_Porc_Impuesto Impuesto_Porc,
           CASE ISNULL(C.Cliente_Precio, 1) WHEN 2 THEN S.AxS_Precio2 WHEN 3 THEN S.AxS_Precio3 WHEN 4 THEN S.AxS_Precio4
                WHEN 5 THEN S.AxS_Precio5 WHEN 6 THEN S.AxS_Precio6 ELSE S.AxS_Precio1 END Precio
      FROM Articulo_Sugerido G INNER JOIN Articulo_Info A ON A.Emp_Id = G.Emp_Id AND A.Articulo_Id = G.Sustituto_Id
           INNER JOIN Articulo_x_Sucursal S ON S.Emp_Id = A.Emp_Id AND S.Articulo_Id = A.Articulo_Id AND S.Suc_Id = @Suc_Id
           LEFT JOIN Cliente C ON C.Emp_Id = A.Emp_Id AND C.Cliente_Id = @Cliente_Id
     WHERE G.Emp_Id = @Emp_Id AND G.Articulo_Id = @Articulo AND ISNULL(S.AxS_Activo_Venta, 1) = 1
     ORDER BY A.Articulo_Nombre
END
GO
-- The one article (by id or main code) the mobile pre-sale loads, priced as above.
CREATE PROCEDURE dbo.INV_Prefactura_CargarArticulo @Emp_Id int, @Suc_Id int, @Bodega_Id int, @Cliente_Id int, @Articulo varchar(100),
    @Categoria_Id int
AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Articulo_Id, A.Articulo_Nombre, A.Articulo_Codigo_Principal, A.Categoria_Id, S.AxS_Porc_Impuesto Impuesto_Porc,
           CASE ISNULL(C.Cliente_Precio, 1) WHEN 2 THEN S.AxS_Precio2 WHEN 3 THEN S.AxS_Precio3 WHEN 4 THEN S.AxS_Precio4
                WHEN 5 THEN S.AxS_Precio5 WHEN 6 THEN S.AxS_Precio6 ELSE S.AxS_Precio1 END Precio
      FROM Articulo_Info A INNER JOIN Articulo_x_Sucursal S ON S.Emp_Id = A.Emp_Id AND S.Articulo_Id = A.Articulo_Id AND S.Suc_Id = @Suc_Id
           LEFT JOIN Cliente C ON C.Emp_Id = A.Emp_Id AND C.Cliente_Id = @Cliente_Id
     WHERE A.Emp_Id = @Emp_Id AND (A.Articulo_Id = @Articulo OR A.Articulo_Codigo_Principal = @Articulo)
       AND (@Categoria_Id = 0 OR A.Categoria_Id = @Categoria_Id)
END
GO
-- The articles the user keeps for the customer's web pre-invoice (Pv_Prefactura_Web), priced as above.
CREATE PROCEDURE dbo.INV_Prefactura_web_articulos_temporales @Emp_Id int, @Suc_Id int, @Cliente_Id int, @Usuario_Id int, @Bodega_Id int
AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Articulo_Id, A.Articulo_Nombre, A.Articulo_Codigo_Principal, A.Categoria_Id, S.AxS_Porc_Impuesto Impuesto_Porc,
           CASE ISNULL(C.Cliente_Precio, 1) WHEN 2 THEN S.AxS_Precio2 WHEN 3 THEN S.AxS_Precio3 WHEN 4 THEN S.AxS_Precio4
                WHEN 5 THEN S.AxS_Precio5 WHEN 6 THEN S.AxS_Precio6 ELSE S.AxS_Precio1 END Precio, W.Fecha_Actualizacion
      FROM Pv_Prefactura_Web W INNER JOIN Articulo_Info A ON A.Emp_Id = W.Emp_Id AND A.Articulo_Id = W.Articulo_Id
           LEFT JOIN Articulo_x_Sucursal S ON S.Emp_Id = A.Emp_Id AND S.Articulo_Id = A.Articulo_Id AND S.Suc_Id = W.Suc_Id
           LEFT JOIN Cliente C ON C.Emp_Id = W.Emp_Id AND C.Cliente_Id = W.Cliente_Id
     WHERE W.Emp_Id = @Emp_Id AND W.Suc_Id = @Suc_Id AND W.Cliente_Id = @Cliente_Id AND W.Usuario_Id = @Usuario_Id
     ORDER BY W.Fecha_Actualizacion
END
GO
