-- Receivables tables (016_WELVAVEXCuentasXCobrar): receipts (cxc_Recibos and the point-of-sale
-- CXC_Recibo with its payments and queue row), counters, notes, invoices, customers and agents.
-- SQL Server script; one statement per batch. Columns as the code reads and writes them.
CREATE TABLE cxc_Recibos (
    Empresa bigint NULL,
    Tipo bigint NULL,
    Numero varchar(255) NULL,
    Cliente bigint NULL,
    Cobrador bigint NULL,
    Sucursal bigint NULL,
    TipoPago bigint NULL,
    Fecha datetime NULL,
    Monto float NULL,
    Saldo float NULL,
    Dif_Cambiario float NULL,
    Concepto varchar(255) NULL,
    Estado bigint NULL,
    Moneda bigint NULL,
    Debito_dif bit NULL,
    CreacionLocal int NULL,
    State bigint NULL,
    Descuento float NULL,
    impresiones bigint NULL,
    Capital float NULL,
    fecha_aplicacion datetime NULL,
    id_tipodoc bigint NULL,
    FechaTransaccion datetime NULL,
    Caja_ID int NULL,
    Fecha_Actualizacion datetime NULL,
    Tramite bigint NULL DEFAULT 0,
    CuentaContable bigint NULL DEFAULT 0,
    FechaCierre datetime NULL DEFAULT '19000101',
    rec_adicional varchar(255) NULL DEFAULT '',
    Tramite_Cad bigint NULL DEFAULT 0,
    CierrePV bigint NULL DEFAULT 0,
    Enviado_BAAN bit NULL DEFAULT 0
)
GO
CREATE TABLE cxc_Contadores (
    Value int NULL,
    Nombre varchar(255) NULL,
    Empresa int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE CXC_Recibo (
    Cierre_Id bigint NULL,
    Emp_Id bigint NULL,
    Suc_Id bigint NULL,
    Caja_Id int NULL,
    Recibo_Id bigint NULL,
    Tipo_Id bigint NULL,
    Cliente_id bigint NULL,
    Cobrador_id bigint NULL,
    Moneda_id bigint NULL,
    Recibo_Fecha datetime NULL,
    Recibo_Monto float NULL,
    Recibo_Saldo float NULL,
    Recibo_Concepto varchar(255) NULL,
    Operacion_id bigint NULL,
    Recibo_Clase int NULL DEFAULT 0,
    Recibo_Estado varchar(255) NULL,
    Usuario_id int NULL,
    Recibo_FP_Efectivo float NULL DEFAULT 0,
    Recibo_FP_Tarjeta float NULL DEFAULT 0,
    Recibo_FP_Cheque float NULL DEFAULT 0,
    Recibo_FP_Monedero float NULL,
    Recibo_FP_NotaCredito float NULL,
    Recibo_FP_Cupon float NULL,
    Recibo_Redondeo float NULL,
    Asiento_Id int NULL,
    Recibo_Cambio_Efectivo float NULL,
    Recibo_Servicio_Externo int NULL,
    Suc_Id_Anula int NULL,
    Caja_Id_Anula int NULL,
    Cierre_Id_Anula int NULL,
    Recibo_Tipo_Cambio float NULL,
    Autorizador_Id int NULL,
    Recibo_Mora float NULL,
    Saldo_Anterior float NULL,
    Saldo_Mora_Anterior float NULL,
    Recibo_Fecha_Anula datetime NULL,
    Cadena_id bigint NULL,
    Usuario_Id_Anula int NULL,
    Numero_Recibo_SAP int NULL DEFAULT 0,
    Numero_Deposito_Cash_SAP int NULL,
    Numero_Deposito_Cheques_SAP int NULL,
    Numero_Deposito_Tarjetas_SAP int NULL,
    Numero_Asiento_SAP int NULL
)
GO
CREATE TABLE CXC_Recibo_Pago (
    Suc_Id bigint NULL,
    Caja_Id int NULL,
    Recibo_Id bigint NULL,
    Pago_id int NULL,
    Pago_Numero varchar(255) NULL,
    Pago_Fecha datetime NULL,
    Pago_Descripcion varchar(255) NULL,
    Banco_Id int NULL,
    Pago_Total float NULL,
    Pago_Total_Moneda decimal(19,4) NULL,
    Pago_Total_Tipo_Cambio decimal(19,4) NULL,
    Moneda_Id int NULL,
    Emp_Id bigint NULL,
    Tipo_Id int NULL,
    Pago_Anulado bit NULL,
    Pago_Aprovacion varchar(255) NULL,
    MonederoTarj_Id varchar(255) NULL,
    Tarjeta_id int NULL,
    Pago_Suc_Ref int NULL,
    Pago_Caj_Ref int NULL,
    Pago_Fac_Ref int NULL,
    Autorizador_Id int NULL,
    Recibo_Tipo_Id bigint NULL,
    Pago_Retirado bit NULL,
    Cierre_Id int NULL
)
GO
CREATE TABLE CXC_Recibo_Documentos (
    TipoDocDetalle varchar(255) NULL,
    NumDocDetalle varchar(255) NULL,
    Fecha varchar(255) NULL,
    Abono float NULL,
    Emp_Id bigint NULL,
    Suc_id bigint NULL,
    Caja_id int NULL,
    Tipo_id int NULL,
    Recibo_id bigint NULL,
    NumDocDetalleIdent varchar(255) NULL,
    Saldo_DocDetalle float NULL,
    Moneda_DocDetalle int NULL,
    Documento_SAP varchar(255) NULL
)
GO
CREATE TABLE Ticket_Cola_Acumulados (
    Emp_Id bigint NULL,
    Suc_Id bigint NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Factura_Tipo int NULL,
    Cierre_Id bigint NULL,
    Factura_Aplicada bit NULL,
    Factura_Fecha datetime NULL,
    TipoDoc_Factura int NULL,
    Suc_Factura int NULL,
    Caja_Factura int NULL,
    Documento_Id int NULL,
    MonederoTarj_Id varchar(255) NULL
)
GO
CREATE TABLE cxc_Notas (
    Saldo float NULL,
    Estado bigint NULL,
    Tipo bigint NULL,
    Numero varchar(255) NULL,
    Empresa bigint NULL,
    Cliente bigint NULL,
    Fecha datetime NULL,
    Vencimiento datetime NULL,
    Usuario varchar(255) NULL,
    Monto float NULL,
    Concepto varchar(255) NULL,
    Moneda bigint NULL,
    Sucursal int NULL,
    CreacionLocal bit NULL,
    CopiasPrint bigint NULL,
    State bigint NULL,
    Tramite int NULL DEFAULT -1,
    pendiente bit NULL,
    ImpVentas float NULL,
    Subtotal float NULL,
    Descuento float NULL,
    id_tipodoc bigint NULL,
    FechaTransaccion datetime NULL,
    TramiteCad bigint NULL,
    TipoReversion bigint NULL,
    Fecha_Actualizacion datetime NULL,
    EsMora int NULL,
    FechaCierre datetime NULL,
    FechaReversion datetime NULL
)
GO
CREATE TABLE cxc_DetalleNotasCuentas (
    Empresa bigint NULL,
    TipoDocumento bigint NULL,
    NumDocumento varchar(255) NULL,
    NumLinea int NULL,
    CuentaConta int NULL,
    Monto float NULL,
    Credito bit NULL,
    Descripcion varchar(255) NULL,
    Fecha_Actualizacion datetime NULL,
    Tipo varchar(255) NULL
)
GO
CREATE TABLE cxc_DetalleDocumentos (
    TipoDocPadre int NULL,
    NumDocPadre varchar(255) NULL,
    TipoDocDetalle bigint NULL,
    NumDocDetalle varchar(255) NULL,
    Abono float NULL,
    Fecha datetime NULL,
    Saldo_DocDetalle int NULL,
    id_empresa bigint NULL,
    Moneda_DocDetalle int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE cxc_Clientes (
    Empresa int NULL,
    ID int IDENTITY(1,1) NOT NULL,
    Numero varchar(255) NULL,
    Saldo_Acreedor float NULL,
    Fecha_UltPago datetime NULL,
    Fecha_UltMovi datetime NULL,
    Nombre varchar(255) NULL,
    Plazo int NULL,
    Cedula varchar(255) NULL,
    Fecha_Ingreso datetime NULL,
    Contacto varchar(255) NULL,
    Juridico bit NULL,
    Nacional bit NULL,
    Telefono1 varchar(255) NULL,
    Fax varchar(255) NULL,
    Direccion varchar(255) NULL,
    Pais varchar(255) NULL,
    DirEstado varchar(255) NULL,
    Ciudad varchar(255) NULL,
    Apartado varchar(255) NULL,
    Zona int NULL,
    Categoria int NULL,
    Vendedor int NULL,
    Cobrador int NULL,
    SoloEfectivo bit NULL,
    Dia_Tramite varchar(255) NULL,
    Dia_Cobro varchar(255) NULL,
    TipoPlazo int NULL,
    Interes_Mora decimal(19,4) NULL,
    Dias_Gracia int NULL,
    Limite_Credito float NULL,
    Porc_capital int NULL,
    Porc_Dsc int NULL,
    Cadena int NULL,
    Tipo_Precio int NULL,
    Descuento_Ventas float NULL,
    Exento int NULL,
    Moneda int NULL,
    TelCelular varchar(255) NULL,
    Email varchar(255) NULL,
    TelResidencia varchar(255) NULL,
    AplicaDiaPrimero bit NULL,
    Telefono varchar(255) NULL,
    Nombre_Corto varchar(255) NULL,
    Tipo_Cliente int NULL,
    InicioDiaPrimero int NULL,
    Vencidas bit NULL,
    Fecha_Actualizacion datetime NULL,
    Dias_ProntoPago int NULL DEFAULT 0,
    Cuenta_Mora bigint NULL DEFAULT 0
)
GO
CREATE TABLE CxC_Facturas (
    Mora_Calculada float NOT NULL DEFAULT 0,
    Mora_Pagada float NOT NULL DEFAULT 0,
    Saldo float NULL,
    Empresa bigint NULL,
    Cliente bigint NULL,
    Numero varchar(255) NULL,
    Estado int NULL,
    Tipo bigint NULL,
    Fecha datetime NULL,
    Vencimiento datetime NULL,
    Moneda bigint NULL,
    Contado bit NULL,
    Monto float NULL,
    subtotal float NULL,
    Cobro_capital bit NULL,
    Concepto varchar(255) NULL,
    Tramite bigint NULL DEFAULT -1,
    State bigint NULL,
    Pendiente bit NULL,
    Vendedor bigint NULL,
    Cobrador bigint NULL,
    Sucursal int NULL,
    CreacionLocal bit NULL,
    SubExento float NULL,
    descuento float NULL,
    ImpVentas float NULL,
    Capital bit NULL,
    comision float NULL,
    FechaTransaccion datetime NULL,
    Puede_Tramitar bit NULL,
    Fecha_Actualizacion datetime NULL,
    FechaCierre datetime NULL DEFAULT '19000101',
    DiaPrimero bit NULL DEFAULT 0,
    FechaDiaPrimero datetime NULL DEFAULT '19000101',
    plantilla bit NULL DEFAULT 0,
    id_tipodoc bigint NULL DEFAULT 0,
    Fecha_Tramitacion datetime NULL DEFAULT '19000101',
    TramiteCad bigint NULL DEFAULT 0
)
GO
CREATE TABLE cxc_DetalleFactCuentas (
    Empresa bigint NULL,
    TipoDocumento bigint NULL,
    NumDocumento varchar(255) NULL,
    NumLinea int NULL,
    CuentaConta int NULL,
    Monto decimal(19,4) NULL,
    Credito bit NULL,
    Descripcion varchar(255) NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE cxc_DetalleReciboCuentas (
    Empresa bigint NULL,
    TipoDocumento bigint NULL,
    NumDocumento varchar(255) NULL,
    NumLinea int NULL,
    CuentaConta int NULL,
    Monto decimal(19,4) NULL,
    Credito int NULL,
    Descripcion varchar(255) NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE cxc_ReciboFormaPago (
    Empresa bigint NULL,
    Tipo bigint NULL,
    Recibo varchar(255) NULL,
    indEfectivo int NULL,
    indCheque int NULL,
    indConta int NULL,
    indCxp int NULL,
    Efectivo int NULL,
    Cheque int NULL,
    Conta float NULL,
    Cxp int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE cxc_Cuotas (
    Empresa bigint NULL,
    Agente bigint NULL,
    Tipo int NULL,
    Mes int NULL,
    Ano int NULL,
    Pronostico int NULL,
    Monto float NULL,
    Comision int NULL
)
GO
CREATE TABLE cxc_tramites (
    numero varchar(255) NULL,
    Saldo float NULL,
    Estado varchar(255) NULL,
    Empresa int NULL,
    tramite bigint NULL,
    Aplicado varchar(255) NULL
)
GO
CREATE TABLE CxC_Parametros (
    TipoDocMora bigint NULL,
    Empresa int NULL
)
GO
CREATE TABLE cxc_Parametros_Pantalla (
    Empresa int NULL,
    Parametro_Nombre varchar(255) NULL,
    Parametro_Valor varchar(255) NULL
)
GO
CREATE TABLE cxc_auditoria (
    Empresa int NULL,
    TipoDocumento bigint NULL,
    NumDocumento varchar(255) NULL,
    Fecha datetime NULL,
    Usuario varchar(255) NULL,
    Comentario varchar(255) NULL
)
GO
CREATE TABLE cxc_Agentes (
    Nombre varchar(255) NULL,
    Empresa int NULL,
    ID int NULL,
    Tipo varchar(255) NULL,
    Codigo varchar(255) NULL,
    Nombre1 varchar(255) NULL,
    Apellido1 varchar(255) NULL,
    Apellido2 varchar(255) NULL,
    Comision_Venta bit NULL,
    Comision_Cobro bit NULL,
    Moneda bigint NULL,
    Comentario varchar(255) NULL,
    PasaFacturas bit NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE CxC_Recibo_ServExterno (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Recibo_Id int NULL,
    Tipo_Id int NULL,
    Autorizador_Id int NULL,
    Servicio_Id int NULL,
    Servicio_Recibo_Estado varchar(255) NULL,
    Recibo_Servicio_Externo varchar(255) NULL,
    pTipoMensaje int NULL,
    pReferencia varchar(255) NULL,
    pMonto float NULL,
    FechaTransaccion datetime NULL,
    Servicio_Empresa varchar(255) NULL,
    Servicio_Recibo_Moneda varchar(255) NULL,
    Servicio_Llave_Consulta varchar(255) NULL,
    Servicio_Recibo_Numero varchar(255) NULL,
    Servicio_Recibo_Consecutivo varchar(255) NULL,
    NumAutorizacion varchar(255) NULL,
    Recibo_Moneda_Tipo_Cambio float NULL,
    Servicio_Nombre varchar(255) NULL,
    Servicio_Agencia varchar(255) NULL,
    Mensaje varchar(255) NULL,
    Servicio_Recibo_Periodo varchar(255) NULL,
    Servicio_Recibo_Vencimiento datetime NULL,
    Servicio_Recibo_Cliente varchar(255) NULL,
    Servicio_Recibo_Conceptos_Informativos varchar(255) NULL,
    Servicio_Recibo_Conceptos_Pagos varchar(255) NULL,
    Articulo_Id varchar(255) NULL,
    Articulo_Nombre varchar(255) NULL,
    pApMaterno varchar(255) NULL,
    pSKU varchar(255) NULL,
    pTipoServicio varchar(255) NULL,
    rCodigoRespuesta varchar(255) NULL,
    Proveedor bigint NULL,
    Comision float NULL,
    Servicio_Codigo_Externo varchar(255) NULL
)
GO
CREATE TABLE Monedas (
    ID int NULL,
    Empresa int NULL,
    Nombre varchar(255) NULL,
    Nombre_Corto varchar(255) NULL,
    Descripcion varchar(255) NULL,
    Es_Base bit NULL,
    Fecha_Actualizacion datetime NULL,
    Codigo varchar(255) NULL
)
GO
-- Counters and functions
-- The next number of a chain's counter in cxc_Contadores (Empresa holds the chain), whose Value is the next
-- number to give, as TCXCCliente.Obtener_Siguiente_Id / Actualizar_Siguiente_Id keep it.
CREATE PROCEDURE dbo.CXC_SigContador_LDCOM @Cadena_Id int, @Nombre varchar(255) AS
BEGIN
    SET NOCOUNT ON;
    UPDATE cxc_Contadores SET Value = Value + 1, Fecha_Actualizacion = GETDATE() WHERE Empresa = @Cadena_Id AND Nombre = @Nombre
    IF @@ROWCOUNT = 0
        INSERT INTO cxc_Contadores (Empresa, Nombre, Value, Fecha_Actualizacion) VALUES (@Cadena_Id, @Nombre, 2, GETDATE())
    SELECT Value - 1 AS Valor FROM cxc_Contadores WHERE Empresa = @Cadena_Id AND Nombre = @Nombre
END

GO
-- Tables the code of this part (and its 015 facade methods) reads or writes.
-- TCXCRecibo.5.vb:114
CREATE TABLE Autorizador_Servicio (
    Autorizador_Nombre varchar(255) NULL,
    Autorizador_Nombre_Archivo varchar(255) NULL,
    Autorizador_FTP_URL varchar(255) NULL,
    Autorizador_FTP_Directorio varchar(255) NULL,
    Autorizador_FTP_Usuario varchar(255) NULL,
    Autorizador_FTP_Clave varchar(255) NULL,
    Autorizador_Fec_Actualizacion datetime NULL,
    Autorizador_CodigoInterno varchar(255) NULL,
    Autorizador_URL varchar(255) NULL,
    Autorizador_Usuario varchar(255) NULL,
    Autorizador_Clave varchar(255) NULL,
    Autorizador_Llave varchar(255) NULL,
    Usuario_Id int NULL,
    Autorizador_Estado varchar(255) NULL,
    Autorizador_Banco int NULL,
    Autorizador_Canal varchar(255) NULL,
    Autorizador_Conciliacion_Archivo bit NULL,
    Autorizador_Actualiza_Llaves int NULL,
    Autorizador_Requiere_Confirmacion int NULL,
    Autorizador_URL_Paquetes varchar(255) NULL,
    Autorizador_Codigo_Interfaz varchar(255) NULL,
    Autorizador_Permite_Consulta_saldo bit NULL,
    Autorizador_TimeOut int NULL,
    Autorizador_Intentos_TimeOut int NULL,
    Autorizador_Activa_Confirmacion_Recargas bit NULL,
    Autorizador_Parametrizacion_Cadena varchar(255) NULL,
    Emp_Id smallint NULL,
    Autorizador_Id int NULL,
    Autorizador_Terminal varchar(255) NULL,
    Autorizador_Requiere_WebService bit NULL,
    Autorizador_Agencia varchar(255) NULL
)
GO

-- TCXCRecibo.5.vb:24
CREATE TABLE Autorizador_Servicio_x_Cadena (
    AxC_Usuario varchar(255) NULL,
    AxC_Clave varchar(255) NULL,
    AxC_URL varchar(255) NULL,
    AxC_Banco int NULL,
    AxC_Agencia int NULL,
    AxC_Canal varchar(255) NULL,
    AxC_Activo bit NULL,
    AxC_Fec_Actualizacion datetime NULL,
    AXC_TimeOut int NULL,
    AXC_Intentos_TimeOut int NULL,
    AxC_URL_Paquetes varchar(255) NULL,
    AxC_Activa_Confirmacion_Recargas bit NULL,
    Emp_Id smallint NULL,
    Autorizador_Id int NULL,
    Cadena_Id int NULL,
    AxC_Terminal int NULL
)
GO

-- TCXCRecibo.10.vb:49
CREATE TABLE Autorizador_X_Tarjeta (
    AxT_Orden int NULL,
    AxT_Retension decimal(18,4) NULL,
    AxT_Comision decimal(18,4) NULL,
    AxT_RetencionIV varchar(255) NULL,
    AxT_IVAComision varchar(255) NULL,
    AxT_Fec_Actualizacion datetime NULL,
    Consecutivo int NULL,
    Emp_Id smallint NULL,
    Tarjeta_Id int NULL,
    Autorizador_id int NULL
)
GO

-- 8.CUENTAS_POR_COBRAR.vb:205 (first seen in 025)
CREATE TABLE Inv_Guia_Cliente_Encabezado (
    Cliente_Id bigint NULL,
    Cliente_Nombre varchar(200) NULL,
    Cliente_Direccion varchar(200) NULL,
    Cliente_Telefono varchar(200) NULL,
    Cliente_Ruta int NULL,
    Guia_Total_Cobro float NULL,
    Guia_Total_NoCobro float NULL,
    Guia_Fecha_Crea datetime NULL,
    Guia_Usuario_Crea int NULL,
    Guia_Fecha_Modifica datetime NULL,
    Guia_Usuario_Modifica int NULL,
    Guia_Fecha_Aplica datetime NULL,
    Guia_Usuario_Aplica int NULL,
    Guia_Fecha_Imprime datetime NULL,
    Guia_Usuario_Imprime int NULL,
    Guia_Fecha_Liquida datetime NULL,
    Guia_Usuario_Liquida int NULL,
    Guia_Total_Peso_Cobro float NULL,
    Guia_Total_Peso_NoCobro float NULL,
    Guia_Total_Volumen_Cobro float NULL,
    Guia_Total_Volumen_NoCobro float NULL,
    Guia_Estado varchar(255) NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Guia_Id int NULL,
    Detalle_Guia_Cliente bigint NULL,
    Detalle_Id int NULL,
    Detalle_Bulto_General float NULL,
    Detalle_Bulto_Fragil float NULL,
    Camion_Id int NULL,
    Chofer_Id int NULL,
    Guia_Fecha_Salida datetime NULL,
    Guia_Fecha_Ingreso datetime NULL,
    Guia_Observacion varchar(200) NULL,
    Guia_Fecha_DesAplica datetime NULL,
    Guia_Usuario_DesAplica int NULL
)
GO

-- 8.CUENTAS_POR_COBRAR.vb:222 (first seen in 025)
CREATE TABLE Inv_Guia_Transportista_Detalle (
    Detalle_Id int NULL,
    Detalle_Bulto_General varchar(255) NULL,
    Detalle_Bulto_Fragil varchar(255) NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Guia_Id int NULL,
    Detalle_Guia_Cliente varchar(255) NULL
)
GO

-- 8.CUENTAS_POR_COBRAR.vb:222 (first seen in 025)
CREATE TABLE Inv_Guia_Transportista_Encabezado (
    Camion_Id int NULL,
    Chofer_Id int NULL,
    Guia_Fecha_Salida datetime NULL,
    Guia_Fecha_Ingreso datetime NULL,
    Guia_Observacion varchar(255) NULL,
    Guia_Fecha_Crea datetime NULL,
    Guia_Usuario_Crea int NULL,
    Guia_Fecha_Modifica datetime NULL,
    Guia_Usuario_Modifica int NULL,
    Guia_Fecha_Aplica datetime NULL,
    Guia_Usuario_Aplica int NULL,
    Guia_Fecha_Imprime datetime NULL,
    Guia_Usuario_Imprime int NULL,
    Guia_Fecha_DesAplica datetime NULL,
    Guia_Usuario_DesAplica int NULL,
    Guia_Fecha_Liquida datetime NULL,
    Guia_Usuario_Liquida int NULL,
    Emp_Id smallint NULL,
    Suc_Id smallint NULL,
    Guia_Id int NULL,
    Guia_Estado varchar(255) NULL
)
GO

-- TCXCRecibo.4.vb:215
CREATE TABLE Servicio_Externo (
    Servicio_Pago_App varchar(255) NULL,
    Servicio_Proveedor_Servicio_Activo bit NULL,
    Servicio_Activo bit NULL,
    Servicio_Permite_Reversion bit NULL,
    Servicio_Permite_Cobro_Tardio bit NULL,
    Servicio_Tipo_Monto_Permitido int NULL,
    Servicio_Paga_Montos_Mayores bit NULL,
    Servicio_Paga_Montos_Menores bit NULL,
    Servicio_Monto_Minimo float NULL,
    Servicio_Monto_Maximo float NULL,
    Servicio_Pago_Efectivo bit NULL,
    Servicio_Pago_Tarjeta bit NULL,
    Servicio_Pago_Extranjera bit NULL,
    Servicio_Pago_Cheque bit NULL,
    Servicio_Monto float NULL,
    Servicio_Fec_Actualizacion datetime NULL,
    Servicio_Antiguedad_Cobro bit NULL,
    Servicio_Nombre_Proveedor varchar(255) NULL,
    Servicio_Venta_Paquetes bit NULL,
    Servicio_Formato_Busqueda varchar(255) NULL,
    Servicio_Etiqueta_Busqueda varchar(255) NULL,
    Imagen_Path varchar(255) NULL,
    Servicio_Activo_Quiosco bit NULL,
    Servicio_Empresa_Servicio_Nombre varchar(255) NULL,
    Servicio_Pie_Pagina varchar(255) NULL,
    Emp_Id smallint NULL,
    Autorizador_Id int NULL,
    Servicio_Id int NULL,
    Servicio_Moneda varchar(255) NULL,
    Servicio_Movimiento varchar(255) NULL,
    Servicio_Articulo_Id varchar(50) NULL,
    Servicio_Nombre varchar(255) NULL,
    Servicio_Codigo_Externo varchar(255) NULL,
    Servicio_Empresa_Servicio_Id int NULL,
    Servicio_Impresion_Especial bit NULL,
    Servicio_Tipo varchar(255) NULL
)
GO

-- TCXCRecibo.5.vb:177
CREATE TABLE Servicio_Externo_Llave_Consulta (
    Servicio_Fec_Actualizacion datetime NULL,
    Servicio_Llave_Nombre varchar(255) NULL,
    Emp_Id smallint NULL,
    Autorizador_Id int NULL,
    Servicio_Id int NULL,
    Servicio_Llave_Id int NULL
)
GO

-- TCXCRecibo.4.vb:216
CREATE TABLE Servicio_Externo_Tipo (
    Tipo_Fec_Actualizacion datetime NULL,
    Tipo_Activo_Quiosco bit NULL,
    Tipo_Nombre varchar(255) NULL,
    Emp_Id smallint NULL,
    Tipo_Id int NULL
)
GO

-- TCXCMoneda.vb:121
CREATE TABLE tipo_cambios (
    Tipo_Cambio float NULL,
    Fecha datetime NULL,
    Moneda bigint NULL
)
GO

-- After a receipt (TCXCRecibo.Cliente_FacturasVencidas): the customer is marked as having overdue documents
-- (cxc_Clientes.Vencidas) while an invoice of theirs with a balance is past its due date.
CREATE PROCEDURE dbo.CXC_CierreCtesVencidosXCliente @Empresa int, @Cliente bigint
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE cxc_Clientes
       SET Vencidas = CASE WHEN EXISTS (SELECT 1 FROM CxC_Facturas F WHERE F.Empresa = @Empresa AND F.Cliente = @Cliente
                                           AND ISNULL(F.Saldo, 0) > 0 AND F.Vencimiento < GETDATE()) THEN 1 ELSE 0 END,
           Fecha_Actualizacion = GETDATE()
     WHERE Empresa = @Empresa AND Numero = @Cliente
END
GO
-- Late-fee payment of a receipt line (TCXCRecibo.Ejecutar_MoraPago): the document's paid late fee grows by the fee
-- part of the payment, and the receipt (@TipoDocPadre, @NumDocPadre) is tied to the document by that amount.
CREATE PROCEDURE dbo.CXC_Mora_Pago @Empresa int, @TipoDoc int, @Numero varchar(255), @TipoDocPadre int, @NumDocPadre varchar(255),
    @Tipo varchar(10), @Mora float, @Abono_Capital float, @Abono_Mora float
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE CxC_Facturas SET Mora_Pagada = Mora_Pagada + @Abono_Mora, Fecha_Actualizacion = GETDATE()
     WHERE Empresa = @Empresa AND Tipo = @TipoDoc AND Numero = @Numero
    INSERT INTO cxc_DetalleDocumentos (TipoDocPadre, NumDocPadre, TipoDocDetalle, NumDocDetalle, Abono, Fecha, Saldo_DocDetalle, id_empresa,
           Fecha_Actualizacion)
    VALUES (@TipoDocPadre, @NumDocPadre, @TipoDoc, @Numero, @Abono_Mora, GETDATE(), 0, @Empresa, GETDATE())
END
GO
