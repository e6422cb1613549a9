-- Part 020 (Facturacion): the tables its jobs TEnvioCorreo.ProcesaColaCorreo and
-- TEnvioWhatsApp.ProcesaColaWhatsApp read and write, and the general settings they load
-- (TParametrosGeneral.Load).

CREATE TABLE Parametro_Generales (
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
    Articulo_Id varchar(255) NULL,
    Detalle_Cantidad decimal(18,4) NULL,
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Consecutivo bigint NULL,
    Bodega_Id int NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Saldo float NULL,
    Detalle_Costo_Unitario float NULL,
    Detalle_Costo_Unitario_Dolar float NULL,
    Detalle_Tipo_Cambio float NULL,
    Detalle_Precio_Unitario float NULL,
    Detalle_Descuento_Monto float NULL,
    Detalle_Descuento_Porc float NULL,
    Detalle_Impuesto_Monto float NULL,
    Detalle_Impuesto_Porc float NULL,
    Detalle_Puntaje float NULL,
    Detalle_Total float NULL,
    Detalle_AcumMonedero float NULL,
    Detalle_PorcMonedero float NULL,
    Detalle_Regalo bit NULL,
    Detalle_Tiene_Serie bit NULL,
    Detalle_Gasto_Monto float NULL,
    Detalle_Articulo_Nombre varchar(255) NULL,
    Detalle_Unidad_Simbolo varchar(255) NULL,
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
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Cant float NULL,
    Impuesto_Precio float NULL,
    TipoDoc_id smallint NULL,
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
    Aseguradora_Id int NULL,
    Emp_Id smallint NULL
)
GO

-- TFacturaLinea.17.vb:38
CREATE TABLE Aseguradora_Articulo (
    Aseguradora_Id int NULL,
    Aseguradora_Articulo_Descuento float NULL,
    Articulo_Id varchar(255) NULL
)
GO

-- TCXCRecibo.11.vb:67 (first seen in 025)
CREATE TABLE Caja_Cierre (
    Emp_id smallint NULL,
    Suc_id smallint NULL,
    Caja_id smallint NULL,
    Cierre_id int NULL,
    Cierre_Estado varchar(255) NULL,
    Usuario_Id int NULL,
    Operacion_id int NULL,
    Cierre_Fecha_Apertura datetime NULL,
    Cierre_Fecha_Cierre datetime NULL,
    Cierre_Monto_Apertura_Efect float NULL,
    Cierre_Monto_Apertura_Art float NULL,
    Cierre_Retiro_Monto_Apertura float NULL,
    Cierre_En_Local varchar(255) NULL,
    Cierre_FP_Efectivo float NULL,
    Cierre_FP_Tarjeta float NULL,
    Cierre_FP_Cheque float NULL,
    Cierre_FP_Cupon float NULL,
    Cierre_FP_Monedero float NULL,
    Cierre_FP_NotaCredito float NULL,
    Cierre_FP_Puntos float NULL,
    Cierre_FP_CoPago float NULL,
    Cierre_Ret_Efectivo float NULL,
    Cierre_Ret_Tarjeta float NULL,
    Cierre_Ret_Cheque float NULL,
    Cierre_Ret_Cupon float NULL,
    Cierre_Ret_Monedero float NULL,
    Cierre_Ret_NotaCredito float NULL,
    Cierre_Devoluciones float NULL,
    Cierre_Devoluciones_Credito float NULL,
    Cierre_Devoluciones_Efectivo float NULL,
    Cierre_Deposito varchar(255) NULL,
    Cierre_Redondeo float NULL,
    Cierre_Inicial_TC int NULL,
    Cierre_Final_TC int NULL,
    Cierre_Articulos_TC int NULL,
    Cierre_Exento_TC float NULL,
    Cierre_Gravado_TC float NULL,
    Cierre_Descuento_TC float NULL,
    Cierre_Impuesto_TC float NULL,
    Cierre_Redondeo_TC float NULL,
    Cierre_Creditos_TC float NULL,
    Cierre_Devoluciones_TC float NULL,
    Cierre_Notas_Credito_TC float NULL,
    Cierre_No_Creditos_TC int NULL,
    Cierre_No_Devoluciones_TC int NULL,
    Cierre_No_Notas_Credito_TC int NULL,
    Cierre_No_Contados_TC int NULL,
    Cierre_Articulos_FC int NULL,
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
    Cierre_No_Contados_FC int NULL,
    Cierre_Articulos_CF int NULL,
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
    Cierre_No_Contados_CF int NULL,
    Cierre_Articulos_NC int NULL,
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
    Cierre_No_Contados_NC int NULL,
    Cierre_Articulos_ND int NULL,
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
    Cierre_No_Contados_ND int NULL,
    Cierre_Z_id int NULL,
    Cierre_Articulos float NULL,
    Cierre_Costo float NULL,
    Cierre_Exento float NULL,
    Cierre_Exento_Bruto float NULL,
    Cierre_Gravado float NULL,
    Cierre_Gravado_Bruto float NULL,
    Cierre_Subtotal float NULL,
    Cierre_Descuento float NULL,
    Cierre_Impuesto float NULL,
    Cierre_Gasto float NULL,
    Cierre_Servicio float NULL,
    Cierre_Total_Sin_Redondeo float NULL,
    Cierre_Total float NULL,
    Cierre_Retiro float NULL,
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
    Cierre_Recibo_CxC float NULL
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
    Usuario_ID varchar(255) NULL,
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
    Usuario_Id varchar(255) NULL,
    Caja_Faltante float NULL,
    Caja_Faltante_Permitido float NULL,
    Caja_Faltante_Aplicar float NULL,
    Caja_Faltante_Aplicado bit NULL,
    Asiento_Id int NULL,
    Caja_Faltante_Fecha datetime NULL
)
GO

-- TRetiroCaja.vb:194 (first seen in 025)
CREATE TABLE Caja_Cierre_Retiro (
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
    Cheque_Monto float NULL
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
    Emp_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Cierre_id int NULL,
    Retiro_id int NULL,
    Moneda_id int NULL,
    Moneda_Monto float NULL,
    Moneda_Cambio varchar(255) NULL
)
GO

-- TRetiroCaja.vb:1054 (first seen in 025)
CREATE TABLE Caja_Cierre_Retiro_Tarjetas (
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
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Cierre_id int NULL,
    Cierre_Anio int NULL,
    Cierre_Mes int NULL,
    Cierre_Dia int NULL,
    Cierre_Fecha datetime NULL,
    Usuario_Id varchar(255) NULL,
    Cierre_Tiquete_Inicial varchar(255) NULL,
    Cierre_Tiquete_Final varchar(255) NULL,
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
    Cierre_Z_Mensual_id int NULL
)
GO

-- TOperacionCaja.7.vb:241
CREATE TABLE Caja_Cierre_Z_Mensual (
    Caja_id smallint NULL,
    Usuario_id varchar(255) NULL,
    Cierre_id int NULL,
    Cierre_Fecha datetime NULL,
    Emp_id smallint NULL,
    Suc_id smallint NULL,
    Cierre_Anio int NULL,
    Cierre_Mes int NULL,
    Cierre_Tiquete_Inicial varchar(255) NULL,
    Cierre_Tiquete_Final varchar(255) NULL,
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
    Cierre_Monto_Percepcion_ND float NULL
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
    CF_id int NULL,
    CF_Punto_Costo float NULL,
    CF_Punto_Minimo varchar(255) NULL,
    Emp_id smallint NULL,
    CF_Fecha_inicial datetime NULL,
    CF_Fecha_final datetime NULL,
    CF_Nombre varchar(200) NULL
)
GO

-- TFacturaLinea.16.vb:63
CREATE TABLE Cliente_Frecuente_Articulos (
    CF_Tipo varchar(255) NULL,
    Emp_id smallint NULL,
    CF_id int NULL,
    Articulo_id varchar(255) NULL
)
GO

-- TFacturaLinea.16.vb:66
CREATE TABLE Cliente_Frecuente_Sucursal (
    Emp_id smallint NULL,
    CF_id int NULL,
    Suc_id smallint NULL
)
GO

-- TFacturaLinea.16.vb:35
CREATE TABLE Cliente_Frecuente_Tarjeta (
    Emp_Id smallint NULL,
    CF_id int NULL,
    CF_Tarjeta_Id varchar(255) NULL,
    CF_Tarjeta_Nombre varchar(200) NULL
)
GO

-- TFacturaLinea.4.vb:178
CREATE TABLE Comision_Detalle (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Articulo_Id varchar(255) NULL,
    Comision_Monto float NULL,
    Comision_Id int NULL
)
GO

-- TPreventa.3.vb:18
CREATE TABLE Contador_Sucursal (
    Valor int NULL,
    Nombre varchar(255) NULL,
    Suc_id smallint NULL,
    Emp_id smallint NULL
)
GO

-- TFactura3.vb:227
CREATE TABLE Convenio_Afiliado (
    Afiliado_Saldo float NULL,
    Convenio_Afiliado_Id int NULL,
    Afiliado_Activo int NULL,
    Afiliado_Nombre varchar(200) NULL,
    Afiliado_Numero_Carne varchar(200) NULL,
    Convenio_Id int NULL,
    Parentesco_Id int NULL
)
GO

-- TRetiroCaja.vb:1141
CREATE TABLE Denominacion (
    Denominacion_Id float NULL,
    Denominacion_Valor float NULL
)
GO

-- TFacturaLinea.11.vb:100 (first seen in 025)
CREATE TABLE Descuento_Venta (
    Descuento_Global bit NULL,
    Descuento_Id int NULL,
    Tipo_id int NULL,
    Descuento_Nombre float NULL,
    Descuento_Aplica_Cliente float NULL,
    Descuento_Precio_Default float NULL,
    Descuento_Precio float NULL,
    Descuento_Aplica_Tipo_Cliente float NULL,
    Descuento_Aplica_Marca_Comercial float NULL,
    Emp_id smallint NULL,
    Descuento_Aplica_Express float NULL,
    Descuento_Aplica_Automatico float NULL,
    Descuento_Aplica_Pago_Tarjeta float NULL,
    Descuento_Fecha_inicio datetime NULL,
    Descuento_Fecha_Final datetime NULL,
    Descuento_Hora_Inicio datetime NULL,
    Descuento_Hora_Final datetime NULL,
    Descuento_Dia float NULL,
    Descuento_Monto_Credito float NULL,
    Descuento_Monto float NULL,
    Articulo_Activo_Venta bit NULL
)
GO

-- TFacturaLinea.11.vb:114 (first seen in 025)
CREATE TABLE Descuento_Venta_Articulo (
    Emp_id smallint NULL,
    Descuento_ID int NULL,
    Articulo_id varchar(255) NULL
)
GO

-- TFacturaLinea.11.vb:127 (first seen in 013)
CREATE TABLE Descuento_Venta_Articulo_Excluido (
    Emp_Id smallint NULL,
    Descuento_Id int NULL,
    Articulo_Id varchar(255) NULL
)
GO

-- TFacturaLinea.11.vb:164 (first seen in 025)
CREATE TABLE Descuento_Venta_Categoria (
    Emp_id smallint NULL,
    Descuento_ID int NULL,
    Categoria_id int NULL,
    SubCategoria_Id int NULL,
    SubCategoria2_Id int NULL,
    SubCategoria3_Id int NULL,
    SubCategoria4_Id int NULL,
    Porcentaje_Credito float NULL,
    Porcentaje_Contado float NULL
)
GO

-- TFacturaLinea.12.vb:114 (first seen in 013)
CREATE TABLE Descuento_Venta_Cliente (
    Cliente_Id varchar(255) NULL,
    Emp_Id smallint NULL,
    Descuento_Id int NULL
)
GO

-- TFacturaLinea.11.vb:220 (first seen in 025)
CREATE TABLE Descuento_Venta_Departamento (
    Emp_id smallint NULL,
    Descuento_ID int NULL,
    Depto_id int NULL
)
GO

-- TFacturaLinea.12.vb:167
CREATE TABLE Descuento_Venta_Marca_Comercial (
    Marca_Comercial_Id int NULL,
    Emp_Id smallint NULL,
    Descuento_Id int NULL
)
GO

-- TFacturaLinea.11.vb:272 (first seen in 025)
CREATE TABLE Descuento_Venta_Proveedor (
    Emp_Id smallint NULL,
    Descuento_Id int NULL,
    Prov_id bigint NULL,
    Articulo_Activo_Venta bit NULL
)
GO

-- TFacturaLinea.11.vb:110 (first seen in 025)
CREATE TABLE Descuento_Venta_Sucursal (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Descuento_Id int NULL,
    Articulo_Activo_Venta bit NULL
)
GO

-- TFacturaLinea.11.vb:118
CREATE TABLE Descuento_Venta_Tarjetas (
    Tarjeta_Porc_Desc float NULL,
    Emp_id smallint NULL,
    Descuento_ID int NULL,
    Tarjeta_Id int NULL
)
GO

-- TFacturaLinea.12.vb:135 (first seen in 013)
CREATE TABLE Descuento_Venta_Tipo_Cliente (
    Tipo_Cliente_Id int NULL,
    Emp_Id smallint NULL,
    Descuento_Id int NULL
)
GO

-- TEnvioCorreo.vb:499 (first seen in 008)
CREATE TABLE EsquemaEmail (
    Email_Parametros varchar(255) NULL,
    Email_Tipo int NULL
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
    Usuario_Id varchar(255) NULL,
    Cola_Fec_Inclusion datetime NULL
)
GO

-- TLealtad.vb:408 (first seen in 015)
CREATE TABLE Exp_Factura_Express (
    Emp_Id smallint NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Cierre_Id int NULL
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
    Cliente_Id varchar(255) NULL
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
    Cierre_Id int NULL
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
    Detalle_Interfaz_Autorizacion varchar(255) NULL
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
    Estatus_Id varchar(255) NULL,
    Emp_Id smallint NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Suc_Id smallint NULL
)
GO

-- TFactura.11.vb:220
CREATE TABLE Exp_Ubicacion (
    Ubicacion_Ultima_Orden int NULL,
    Emp_Id int NULL,
    Ubicacion_Id int NULL,
    Ubicacion_Nombre varchar(255) NULL,
    Ubicacion_Senas varchar(255) NULL,
    Ubicacion_Localidad varchar(255) NULL,
    Ubicacion_Num_Localidad varchar(255) NULL,
    Nivel1_Id int NULL,
    Nivel2_Id int NULL,
    Nivel3_Id int NULL,
    Nivel4_Id int NULL,
    Socio_Id bigint NULL,
    Ubicacion_Compania varchar(255) NULL,
    Ubicacion_Barrio varchar(255) NULL,
    Ubicacion_Lado varchar(255) NULL,
    Ubicacion_Observaciones varchar(255) NULL,
    Ubicacion_Codigo_Postal varchar(255) NULL,
    Ubicacion_Principal bit NULL,
    Ubicacion_Telefono varchar(255) NULL,
    Ubicacion_Direccion_Id int NULL,
    CC_Id int NULL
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
    Emp_Id smallint NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id smallint NULL,
    Caja_Id smallint NULL,
    Factura_Id int NULL,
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
    Cliente_Id varchar(255) NULL
)
GO

-- TFactura.27.vb:131
CREATE TABLE Factura_Detalle_Observacion (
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
    Usuario_Id_Creacion varchar(255) NULL,
    Promocion_Patrocinador_Cupon_Fecha_Creacion datetime NULL,
    Suc_Id_Redencion int NULL,
    Usuario_Id_Actualizacion int NULL,
    Promocion_Patrocinador_Cupon_Fecha_Actualizacion datetime NULL
)
GO

-- TFactura.27.vb:101
CREATE TABLE Factura_Detalle_Serie (
    Emp_id smallint NULL,
    Tipodoc_id smallint NULL,
    Suc_id smallint NULL,
    Caja_id smallint NULL,
    Factura_id int NULL,
    Articulo_id varchar(255) NULL,
    Detalle_Id int NULL,
    Detalle_Serie varchar(255) NULL,
    Detalle_Fecha datetime NULL,
    Detalle_Devuelto float NULL,
    Detalle_Fecha_Dev datetime NULL,
    Detalle_DiasGarantia int NULL
)
GO

-- TFactura.39.vb:157
CREATE TABLE Factura_Detalle_ServExterno (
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
    Servicio_Llave_Consulta varchar(255) NULL,
    Factura_Servicio_Externo varchar(255) NULL,
    Comision float NULL,
    Servicio_Empresa varchar(255) NULL,
    Servicio_Recibo_Consecutivo int NULL,
    Servicio_Recibo_Estado varchar(255) NULL
)
GO

-- TFactura.30.vb:100
CREATE TABLE Factura_Detalle_Servicio_Impuesto (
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
    Usuario_Id varchar(255) NULL,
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
    Observ_Columna_Id int NULL,
    Observ_Columna_Nombre varchar(255) NULL,
    Observ_Id int NULL
)
GO

-- TApartadoEncabezado.2.vb:242
CREATE TABLE Factura_Observacion_Custom (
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

-- TFacturaLinea.14.vb:58 (first seen in 008)
CREATE TABLE Impuesto_Articulo (
    Emp_id smallint NULL,
    Articulo_id varchar(255) NULL,
    Impuesto_id int NULL
)
GO

-- TFacturaLinea.2.vb:55
CREATE TABLE Impuesto_Exento_Cliente (
    Emp_id smallint NULL,
    Impuesto_id int NULL,
    Cliente_id varchar(255) NULL
)
GO

-- TFacturaLinea.2.vb:60
CREATE TABLE Impuesto_Exento_Tipo_Cliente (
    Emp_id smallint NULL,
    Impuesto_id int NULL,
    Tipo_id int NULL
)
GO

-- TDevolucion.3.vb:134 (first seen in 008)
CREATE TABLE Impuesto_Sucursal (
    Emp_id smallint NULL,
    Impuesto_Id int NULL,
    Suc_Id smallint NULL,
    Impuesto_Aplica_Venta bit NULL,
    Impuesto_Porcentaje float NULL,
    TipoDoc_id smallint NULL,
    Caja_id smallint NULL,
    Factura_id int NULL,
    Articulo_Id varchar(255) NULL,
    Total float NULL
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
    Posicion_Y_Nombre int NULL,
    Emp_ID smallint NULL,
    Suc_Id smallint NULL,
    Bodega_Id int NULL,
    Posicion_X_Id int NULL,
    Posicion_Y_Id int NULL
)
GO

-- TFacturaLinea.7.vb:48
CREATE TABLE Inv_Posicion_Z (
    Posicion_Z_Nombre int NULL,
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
    Laboratorio_Global bit NULL,
    Laboratorio_Monto float NULL,
    Laboratorio_Descuento_Venta_Id int NULL,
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
    Laboratorio_Porcentaje float NULL,
    Laboratorio_Descuento_Venta_Id int NULL,
    Articulo_id varchar(255) NULL
)
GO

-- TFacturaLinea.12.vb:33
CREATE TABLE Laboratorio_Descuento_Venta_Cadena (
    Laboratorio_Descuento_Venta_Id int NULL,
    Cliente_Id varchar(255) NULL
)
GO

-- TSincronizacion.vb:1358 (first seen in 029)
CREATE TABLE Marca_Comercial (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Articulo_Activo_Venta bit NULL,
    Marca_Comercial_Id int NULL,
    Promocion_Cupon_Id int NULL,
    Marca_Nombre varchar(200) NULL,
    Marca_Razon_Social varchar(200) NULL,
    Marca_Identificacion varchar(200) NULL,
    Marca_Direccion varchar(200) NULL,
    Marca_Telefono varchar(200) NULL,
    Marca_Email varchar(200) NULL,
    Marca_Fec_Actualizacion datetime NULL,
    Marca_Permiso_DGI varchar(200) NULL,
    Marca_Logo_Path varchar(200) NULL,
    Marca_Logo_Pie_Path varchar(200) NULL
)
GO

-- TFactura.Monedero.vb:35 (first seen in 015)
CREATE TABLE Monedero_Bitacora_Acum (
    Bitacora_Id bigint NULL,
    Emp_Id int NULL,
    TipoDoc_Id smallint NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Bitacora_Fecha datetime NULL,
    Bitacora_Estado int NULL,
    Bitacora_Num_Intentos int NULL
)
GO

-- TFacturaLinea.15.vb:168
CREATE TABLE Monedero_Plan_Articulo_Excluido (
    Emp_Id smallint NULL,
    Monedero_id int NULL,
    Articulo_Id varchar(255) NULL
)
GO

-- TFacturaLinea.15.vb:161
CREATE TABLE Monedero_Plan_Articulos (
    Emp_id smallint NULL,
    Monedero_id int NULL,
    Articulo_id varchar(255) NULL,
    Monedero_Porcentaje varchar(255) NULL
)
GO

-- TFacturaLinea.15.vb:40
CREATE TABLE Monedero_Plan_Categorias (
    Emp_id smallint NULL,
    Monedero_Id int NULL,
    Monedero_Porcentaje varchar(255) NULL,
    Categoria_id int NULL,
    SubCategoria_Id int NULL,
    SubCategoria2_Id int NULL,
    SubCategoria3_Id int NULL,
    SubCategoria4_Id int NULL
)
GO

-- TFacturaLinea.15.vb:154
CREATE TABLE Monedero_Plan_Sucursal (
    Emp_id smallint NULL,
    Monedero_id int NULL,
    Suc_id smallint NULL
)
GO

-- TFacturaLinea.14.vb:105
CREATE TABLE Promocion_Cupon (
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
    Cliente_Id varchar(255) NULL,
    Emp_Id smallint NULL,
    Promocion_Cupon_Id int NULL
)
GO

-- TFacturaLinea.14.vb:132
CREATE TABLE Promocion_Cupon_Sucursal (
    Emp_Id smallint NULL,
    Promocion_Cupon_Id int NULL,
    Suc_Id smallint NULL
)
GO

-- TFacturaLinea.12.vb:234
CREATE TABLE Promocion_Cupon_Tipo_Cliente (
    Tipo_Cliente_Id int NULL,
    Emp_Id smallint NULL,
    Promocion_Cupon_Id int NULL
)
GO

-- TFacturaLinea.14.vb:10
CREATE TABLE Promocion_Diaria (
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
    Emp_id smallint NULL,
    Suc_id smallint NULL,
    Promocion_id int NULL
)
GO

-- TFacturaLinea.13.vb:23
CREATE TABLE Promocion_Patrocinador (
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
    Emp_Id smallint NULL,
    Promocion_Id int NULL,
    Articulo_Id varchar(255) NULL
)
GO

-- TFacturaLinea.13.vb:52
CREATE TABLE Promocion_Patrocinador_Sucursal (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Promocion_Id int NULL
)
GO

-- TFacturaLinea.13.vb:109
CREATE TABLE Promocion_Reglamento (
    Promocion_Id int NULL,
    Emp_id smallint NULL
)
GO

-- TFacturaLinea.13.vb:171
CREATE TABLE Promocion_Volumen (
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
    Emp_id smallint NULL,
    Promocion_ID int NULL,
    Articulo_id varchar(255) NULL
)
GO

-- TFacturaLinea.13.vb:292
CREATE TABLE Promocion_Volumen_Cliente (
    Emp_id smallint NULL,
    Promocion_Id int NULL,
    Cliente_Id varchar(255) NULL
)
GO

-- TFacturaLinea.13.vb:177
CREATE TABLE Promocion_Volumen_Rango (
    Emp_id smallint NULL,
    Promocion_ID int NULL,
    Rango_Cantidad float NULL,
    Rango_Cantidad_Final float NULL,
    Rango_Porcentaje float NULL
)
GO

-- TFacturaLinea.13.vb:171
CREATE TABLE Promocion_Volumen_Sucursal (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Promocion_Id int NULL
)
GO

-- TFacturaLinea.13.vb:317
CREATE TABLE Promocion_Volumen_Tipo_Cliente (
    Emp_id smallint NULL,
    Promocion_Id int NULL,
    Tipo_Cliente_Id int NULL
)
GO

-- TFacturaLinea.16.vb:227
CREATE TABLE PV_Alerta_Articulo (
    PV_Alerta_Id int NULL,
    Articulo_Id varchar(255) NULL
)
GO

-- TFacturaLinea.16.vb:225
CREATE TABLE PV_Alerta_Sucursal (
    PV_Alerta_Id int NULL,
    Sucursal_Id int NULL
)
GO

-- TMonitorValores.vb:124
CREATE TABLE PV_Analiza_AcumuladoVsDeposito_Sucursal_Caja (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Usuario_id varchar(255) NULL,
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

-- TFactura.29.vb:120 (first seen in 013)
CREATE TABLE PV_Lista_Precios_Clientes (
    Emp_Id smallint NULL,
    ListaP_Id int NULL,
    Cliente_Id varchar(255) NULL
)
GO

-- TFacturaLinea.2.vb:375 (first seen in 012)
CREATE TABLE Pv_Prefactura_Web (
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Usuario_Id varchar(255) NULL,
    Cliente_Id varchar(255) NULL,
    Fecha_Actualizacion datetime NULL,
    Articulo_Id varchar(255) NULL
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
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Preventa_Id bigint NULL,
    Detalle_Id int NULL,
    Articulo_Id varchar(255) NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Cant float NULL,
    Impuesto_Precio float NULL,
    Impuesto_Porc_Original float NULL,
    Impuesto_Porc_Exoneracion float NULL,
    TipoDoc_id smallint NULL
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
    Cliente_Id varchar(255) NULL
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
    Detalle_Domicilio bit NULL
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
    Detalle_Fecha_Dev datetime NULL
)
GO

-- TPreventa.10.vb:273
CREATE TABLE PV_Preventa_Detalle_Servicio (
    Emp_Id smallint NULL,
    TipoDoc_id smallint NULL,
    Suc_Id smallint NULL,
    Preventa_Id bigint NULL,
    Servicio_id int NULL,
    Detalle_Monto float NULL,
    Detalle_Impuesto float NULL,
    Detalle_Total float NULL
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
    Emp_Id smallint NULL,
    Servicio_Id int NULL,
    Impuesto_Id int NULL
)
GO

-- TFacturaLinea.16.vb:202
CREATE TABLE PV_Tipo_Alerta (
    PV_Tipo_Alerta_Id int NULL,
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
    Pago_Numero int NULL,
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
    Detalle_Total float NULL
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
    Cliente_Id varchar(255) NULL,
    Operacion_id int NULL,
    Cierre_id int NULL,
    Usuario_Id varchar(255) NULL,
    Vendedor_Id int NULL,
    Regalia_Fecha datetime NULL,
    Regalia_Articulos float NULL,
    Regalia_Cliente varchar(255) NULL,
    Regalia_Costo float NULL,
    Regalia_Total float NULL,
    Regalia_Nota_Pie varchar(255) NULL,
    Regalia_Nota_Encabezado varchar(255) NULL,
    Identificacion_Id int NULL,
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
    Factura_Servicio_Externo varchar(255) NULL
)
GO

-- TOperacionCaja.9.vb:179 (first seen in 025)
CREATE TABLE Tarjeta (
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
    Cliente_Id varchar(255) NULL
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
    Promocion_Cantidad float NULL
)
GO

-- TApartado.vb:1306
CREATE TABLE Ticket_Detalle_Serie (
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
    Servicio_Llave_Consulta varchar(255) NULL,
    Factura_Servicio_Externo varchar(255) NULL,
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
    TGS_MontoMaximo float NULL,
    Emp_Id smallint NULL,
    TipoGasto_Id int NULL,
    Suc_Id smallint NULL
)
GO

-- TRetiroCaja.vb:347
CREATE TABLE Tipo_Gasto_X_Sucursal_Acumulado (
    TGS_MontoMaximo float NULL,
    TGS_MontoAcumulado int NULL,
    Emp_Id int NULL,
    TipoGasto_Id int NULL,
    Suc_Id int NULL,
    Periodo datetime NULL,
    TGS_Fec_Actualizacion datetime NULL
)
GO

-- TDashboardData.4.vb:340 (first seen in 025)
CREATE TABLE Tipo_Mov_Inventario (
    Emp_Id smallint NULL,
    Tipo_Id int NULL,
    Tipo_Mov_Merma varchar(255) NULL
)
GO

-- TPreventa.10.vb:24 (first seen in 025)
CREATE TABLE Unidad (
    Unidad_Simbolo varchar(255) NULL,
    Emp_Id smallint NULL,
    Unidad_Id int NULL
)
GO

-- TSincronizacion.vb:1792
CREATE TABLE Video_Programa_x_Sucursal (
    Emp_Id smallint NULL,
    Programa_Id int NULL,
    Suc_Id smallint NULL
)
GO
