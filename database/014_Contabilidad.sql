-- Tables of the accounting façade (part 014, TContabilidad) that its jobs use. Catalogo,
-- Catalogo_Centro_Costo and Tipo_Asientos are created by 024_InterfazConta.sql.
CREATE TABLE CB_EncabezadoAsiento (
    id int NOT NULL,
    Tipo int NULL,
    Numero int NULL,
    Descripcion varchar(500) NULL,
    Fecha datetime NULL,
    Estado int NULL,
    Debitos decimal(18,2) NULL,
    Creditos decimal(18,2) NULL,
    empresa int NOT NULL,
    Digitado datetime NULL,
    DigitadoX varchar(50) NULL,
    AprobadoX varchar(50) NULL,
    AplicadoX varchar(50) NULL,
    AnuladoX varchar(50) NULL,
    Modificado varchar(50) NULL,
    Reversado varchar(50) NULL,
    Utilizado bit NULL,
    Creacionlocal bit NULL,
    Fecha_Actualizacion datetime NULL,
    Tipo_Anulacion int NULL,
    Modulo int NULL,
    Asiento_ID int NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE CB_DetalleAsiento (
    Asiento int NOT NULL,
    Linea int NULL,
    Cuenta int NULL,
    Monto decimal(18,2) NULL,
    Haber decimal(18,2) NULL,
    Debe decimal(18,2) NULL,
    Credito bit NULL,
    Referencia varchar(500) NULL,
    Referencia2 varchar(500) NULL,
    Fecha datetime NULL,
    Documento varchar(100) NULL,
    Fecha_Actualizacion datetime NULL,
    Centro_Costo int NULL,
    TipoDoc int NULL
)
GO
CREATE TABLE CB_EncabezadoAsientoMayoriza (
    Id int NOT NULL,
    Fecha datetime NULL
)
GO
CREATE TABLE CB_Contadores (
    Empresa int NOT NULL,
    InicioPeriodo datetime NOT NULL,
    Nombre varchar(100) NOT NULL,
    value int NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE CB_CatalogoXCentroCosto (
    Empresa int NOT NULL,
    ID int NOT NULL,
    Centro_Costo int NOT NULL,
    Saldo_00 decimal(18,2) NULL,
    Saldo_01 decimal(18,2) NULL,
    Saldo_02 decimal(18,2) NULL,
    Saldo_03 decimal(18,2) NULL,
    Saldo_04 decimal(18,2) NULL,
    Saldo_05 decimal(18,2) NULL,
    Saldo_06 decimal(18,2) NULL,
    Saldo_07 decimal(18,2) NULL,
    Saldo_08 decimal(18,2) NULL,
    Saldo_09 decimal(18,2) NULL,
    Saldo_10 decimal(18,2) NULL,
    Saldo_11 decimal(18,2) NULL,
    Saldo_12 decimal(18,2) NULL,
    Estado varchar(10) NULL,
    EsHijo bit NULL,
    Fecha_Actualizacion datetime NULL
)
GO
-- Companies as TEmpresas (026) reads and writes them: ID, the working month (Periodo) and the
-- first month of the fiscal year (InicioPeriodo). Not the Empresa table of 001 (Emp_Id,
-- Emp_Nombre), which holds none of these columns. TEmpresas reads every number, flag and date
-- with DataRow.Field<T>, so those columns are never null.
CREATE TABLE Empresas (
    ID int NOT NULL PRIMARY KEY,
    Nombre varchar(255) NULL,
    Cedula_Juridica varchar(255) NULL,
    Telefono varchar(255) NULL,
    Fax varchar(255) NULL,
    Direccion varchar(255) NULL,
    EMail varchar(255) NULL,
    Comentario varchar(255) NULL,
    Periodo datetime NOT NULL DEFAULT '19000101',
    PerdGanan int NOT NULL DEFAULT 0,
    InicioPeriodo datetime NOT NULL DEFAULT '19000101',
    Logo varbinary(max) NULL,
    Porc_Iv float NOT NULL DEFAULT 0,
    Porc_Apartado float NOT NULL DEFAULT 0,
    Porc_Max_Desc float NOT NULL DEFAULT 0,
    Cuenta_IV int NOT NULL DEFAULT 0,
    Plazo_Apartado smallint NOT NULL DEFAULT 0,
    Orden_Compra int NOT NULL DEFAULT 0,
    Apartado_Fecha1 datetime NOT NULL DEFAULT '19000101',
    Apartado_Fecha2 datetime NOT NULL DEFAULT '19000101',
    Apartado_Fecha3 datetime NOT NULL DEFAULT '19000101',
    Apartado_Redondeo int NOT NULL DEFAULT 0,
    Suc_id smallint NOT NULL DEFAULT 0,
    Bod_id smallint NOT NULL DEFAULT 0,
    Nota_Credito int NOT NULL DEFAULT 0,
    Nota_Debito int NOT NULL DEFAULT 0,
    Interfaz_Compras_CxP varchar(255) NULL,
    Interfaz_Pv_CxC varchar(255) NULL,
    Activa_IN_Cxp varchar(255) NULL,
    Cuenta_X_Pagar_Proveedor varchar(255) NULL,
    Cuenta_x_Diferencial_Cambiario varchar(255) NULL,
    Tipo_Cambio float NOT NULL DEFAULT 0,
    Porc_mano_obra float NOT NULL DEFAULT 0,
    Factura_Pie varchar(255) NULL,
    Emp_TC_Venta float NOT NULL DEFAULT 0,
    Emp_TC_Compra float NOT NULL DEFAULT 0,
    Cuenta_Bancaria varchar(255) NULL,
    Monto_Minimo_Cheque float NOT NULL DEFAULT 0,
    Pie_Factura1 varchar(255) NULL,
    Pie_Factura2 varchar(255) NULL,
    Pie_Factura3 varchar(255) NULL,
    Pie_Factura4 varchar(255) NULL,
    Pie_Factura5 varchar(255) NULL,
    Movimiento_apartado smallint NOT NULL DEFAULT 0,
    Prefijo_Cliente varchar(255) NULL,
    Compra_Minima float NOT NULL DEFAULT 0,
    Acciones_x_Monto int NOT NULL DEFAULT 0,
    Leyenda varchar(255) NULL,
    Factura_Mayoreo int NOT NULL DEFAULT 0,
    UpdateCtl datetime NOT NULL DEFAULT '19000101',
    Fecha_Diferencial datetime NOT NULL DEFAULT '19000101',
    Consecutivo_Proforma int NOT NULL DEFAULT 0,
    Prefijo_Articulo varchar(255) NULL,
    Cuenta_x_Pagar varchar(255) NULL,
    Cuenta_Impuesto_Venta varchar(255) NULL,
    Valida_Clientes varchar(255) NULL,
    Url_Servicios_Publicos varchar(255) NULL,
    Cons_FactCredito_Mayoreo int NOT NULL DEFAULT 0,
    Cons_DevCredito_Mayoreo int NOT NULL DEFAULT 0,
    Cons_Contado_Mayoreo int NOT NULL DEFAULT 0,
    Cons_DevContado_Mayoreo int NOT NULL DEFAULT 0,
    Imprime_Formulario varchar(255) NULL,
    Sucursal_Origen smallint NOT NULL DEFAULT 0,
    Comentario_Factura_Proforma varchar(255) NULL,
    Comentario_Consignacion varchar(255) NULL,
    Comentario_Factura_Nacional varchar(255) NULL,
    Comentario_Factura_Exterior varchar(255) NULL,
    Redondeo_Factor int NOT NULL DEFAULT 0,
    Redondeo_Apartir_de float NOT NULL DEFAULT 0,
    Titulo_Etiqueta varchar(255) NULL,
    Servicio_Subsidiado varchar(255) NULL,
    Servicio_No_Subsidiado varchar(255) NULL,
    Nombre_Archivo varchar(255) NULL,
    Comentario_Orden_Compra varchar(255) NULL,
    Teclas_Cierre_Kiosko varchar(255) NULL,
    Tipo_FormularioFact varchar(255) NULL,
    Porc_Retencion float NOT NULL DEFAULT 0,
    Fec_Actualizacion datetime NOT NULL DEFAULT '19000101',
    Catalogo_Unificado varchar(255) NULL,
    Empresas_Conjuntas varchar(255) NULL,
    Actualizar_Registros bit NOT NULL DEFAULT 0,
    cant_copias int NOT NULL DEFAULT 0,
    Transmitido_Remoto bit NOT NULL DEFAULT 0,
    Empresa_Tipo_Formulario_Credito varchar(255) NULL,
    Empresa_Nomenclatura varchar(255) NULL,
    Tipo_FormularioFact_PV varchar(255) NULL,
    Lineas_Proforma smallint NOT NULL DEFAULT 0,
    Proforma_Vigencia smallint NOT NULL DEFAULT 0,
    Variacion_Facturas float NOT NULL DEFAULT 0,
    Emp_Art_Libre smallint NOT NULL DEFAULT 0,
    Emp_Art_Controlado smallint NOT NULL DEFAULT 0,
    Emp_IV_Nombre varchar(255) NULL,
    Autorizado varchar(255) NULL,
    Copias_Contado int NOT NULL DEFAULT 0,
    Copias_Credito int NOT NULL DEFAULT 0,
    cuenta_ajuste int NOT NULL DEFAULT 0,
    monto_ajuste float NOT NULL DEFAULT 0,
    Usa_Interfaz_Contable varchar(255) NULL,
    Costo_Ultima_Compra varchar(255) NULL,
    Fecha_Actualizacion datetime NOT NULL DEFAULT '19000101',
    Corporacion_id smallint NOT NULL DEFAULT 0,
    PerdGananCC int NOT NULL DEFAULT 0,
    UtilizaCentroCosto bit NOT NULL DEFAULT 0,
    Usuario_Modifica varchar(255) NULL,
    Usuario_Fecha_Actualiza datetime NOT NULL DEFAULT '19000101',
    Nombre_Comercial varchar(255) NULL,
    UbicacionImagen varchar(255) NULL
)
GO
CREATE TABLE Audit (
    AuditID bigint NULL,
    Type varchar(10) NULL,
    TableName varchar(100) NULL,
    PrimaryKeyField varchar(255) NULL,
    PrimaryKeyValue varchar(255) NULL,
    FieldName varchar(255) NULL,
    OldValue varchar(max) NULL,
    NewValue varchar(max) NULL,
    UpdateDate datetime NULL,
    Usuario_ID varchar(50) NULL,
    UsuarioBD varchar(50) NULL,
    Module varchar(100) NULL
)
GO
CREATE TABLE CB_MesesCerrados (
    Empresa int NOT NULL,
    Periodo datetime NOT NULL,
    Fecha_Cierre datetime NULL,
    Usuario varchar(50) NULL,
    Ultima_Modificacion datetime NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE CB_InterfazAuxiliares (
    Empresa int NOT NULL,
    ID int NOT NULL,
    Tipo int NULL,
    Fecha datetime NULL,
    Descripcion varchar(500) NULL,
    Terminado bit NULL,
    IdModulo int NULL
)
GO
CREATE TABLE CB_Presupuesto (
    Empresa int NOT NULL,
    Cuenta int NOT NULL,
    Saldo_01 decimal(18,2) NULL,
    Saldo_02 decimal(18,2) NULL,
    Saldo_03 decimal(18,2) NULL,
    Saldo_04 decimal(18,2) NULL,
    Saldo_05 decimal(18,2) NULL,
    Saldo_06 decimal(18,2) NULL,
    Saldo_07 decimal(18,2) NULL,
    Saldo_08 decimal(18,2) NULL,
    Saldo_09 decimal(18,2) NULL,
    Saldo_10 decimal(18,2) NULL,
    Saldo_11 decimal(18,2) NULL,
    Saldo_12 decimal(18,2) NULL,
    Fecha_Actualizacion datetime NULL,
    Cargado bit NULL,
    Centro_Costo int NOT NULL
)
GO
CREATE TABLE CB_EncaPlantillas (
    ID int NOT NULL,
    Empresa int NULL,
    Tipo int NULL,
    Nombre varchar(100) NULL,
    Descripcion varchar(500) NULL,
    Tipo_Asiento int NULL,
    Aprobado bit NULL,
    Comentario varchar(500) NULL,
    Recurrencia bit NULL,
    FechaIni datetime NULL,
    FechaFin datetime NULL,
    FechaAct datetime NULL,
    Fecha_Actualizacion datetime NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE CB_DetallePlantillas (
    Plantilla int NOT NULL,
    Linea int NULL,
    Cuenta int NULL,
    Fecha datetime NULL,
    Documento varchar(100) NULL,
    Descripcion varchar(500) NULL,
    Credito decimal(18,2) NULL,
    Debito decimal(18,2) NULL,
    Fecha_Actualizacion datetime NULL,
    Centro_Costo int NULL,
    CuentaStr varchar(100) NULL,
    NombreCuenta varchar(255) NULL,
    Centro_CostoStr varchar(100) NULL
)
GO
-- The fiscal close (Contabilidad_CerrarPeriodo): the income and expense subtypes, the closing
-- rows of each account and the history of the catalogue, budget and cost-centre balances.
CREATE TABLE CB_SubTiposCuentas (
    ID int NOT NULL,
    Tipo int NOT NULL,
    Empresa int NOT NULL,
    Nombre varchar(100) NULL,
    OrdenadoX int NULL,
    OrdenFiscal int NULL,
    Fecha_Actualizacion datetime NULL,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE CB_CierreFiscal (
    Empresa int NOT NULL,
    PeriodoIni datetime NOT NULL,
    cuenta int NOT NULL,
    Monto1 decimal(18,2) NULL,
    Monto2 decimal(18,2) NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE CB_CatalogoHist (
    Empresa int NOT NULL,
    InicioPeriodo datetime NOT NULL,
    FinPeriodo datetime NULL,
    Cuenta int NOT NULL,
    Saldo_00 decimal(18,2) NULL,
    Saldo_01 decimal(18,2) NULL,
    Saldo_02 decimal(18,2) NULL,
    Saldo_03 decimal(18,2) NULL,
    Saldo_04 decimal(18,2) NULL,
    Saldo_05 decimal(18,2) NULL,
    Saldo_06 decimal(18,2) NULL,
    Saldo_07 decimal(18,2) NULL,
    Saldo_08 decimal(18,2) NULL,
    Saldo_09 decimal(18,2) NULL,
    Saldo_10 decimal(18,2) NULL,
    Saldo_11 decimal(18,2) NULL,
    Saldo_12 decimal(18,2) NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE CB_PresupuestoHist (
    Empresa int NOT NULL,
    InicioPeriodo datetime NOT NULL,
    FinPeriodo datetime NULL,
    Cuenta int NOT NULL,
    Saldo_01 decimal(18,2) NULL,
    Saldo_02 decimal(18,2) NULL,
    Saldo_03 decimal(18,2) NULL,
    Saldo_04 decimal(18,2) NULL,
    Saldo_05 decimal(18,2) NULL,
    Saldo_06 decimal(18,2) NULL,
    Saldo_07 decimal(18,2) NULL,
    Saldo_08 decimal(18,2) NULL,
    Saldo_09 decimal(18,2) NULL,
    Saldo_10 decimal(18,2) NULL,
    Saldo_11 decimal(18,2) NULL,
    Saldo_12 decimal(18,2) NULL,
    Fecha_Actualizacion datetime NULL,
    Centro_Costo int NOT NULL
)
GO
CREATE TABLE CB_CatalogoXCentroCostoHist (
    Empresa int NOT NULL,
    InicioPeriodo datetime NOT NULL,
    FinPeriodo datetime NULL,
    ID int NOT NULL,
    Centro_Costo int NOT NULL,
    Saldo_00 decimal(18,2) NULL,
    Saldo_01 decimal(18,2) NULL,
    Saldo_02 decimal(18,2) NULL,
    Saldo_03 decimal(18,2) NULL,
    Saldo_04 decimal(18,2) NULL,
    Saldo_05 decimal(18,2) NULL,
    Saldo_06 decimal(18,2) NULL,
    Saldo_07 decimal(18,2) NULL,
    Saldo_08 decimal(18,2) NULL,
    Saldo_09 decimal(18,2) NULL,
    Saldo_10 decimal(18,2) NULL,
    Saldo_11 decimal(18,2) NULL,
    Saldo_12 decimal(18,2) NULL,
    Fecha_Actualizacion datetime NULL
)
GO
-- Interface entries from payroll (GenerarAsientosIntAux): the system-wide flags (one row), the
-- lines of an interface entry, and the payroll entries (PL_Asiento, Pl_AsientoDeta) and payroll
-- types (Pl_TipoPlanilla) as 026's TAsiento, TAsientoDeta and TTipoPlanilla read them with
-- DataRow.Field<T>, so their numbers, flags and dates are never null.
CREATE TABLE CB_DatosGenerales (
    HayBancos bit NOT NULL DEFAULT 0,
    HayConta bit NOT NULL DEFAULT 0,
    MonedaBase int NOT NULL DEFAULT 0,
    HayServer bit NOT NULL DEFAULT 0,
    HayOperacion bit NOT NULL DEFAULT 0,
    HayOperacionNet bit NOT NULL DEFAULT 0,
    HayFood bit NOT NULL DEFAULT 0,
    HayRelojMarcador bit NOT NULL DEFAULT 0,
    ExportarSAP bit NOT NULL DEFAULT 0,
    ClienteSistema varchar(100) NULL,
    HayAutoGestion bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE CB_DetalleInterfazAuxiliares (
    Empresa int NOT NULL,
    ID int NOT NULL,
    Linea int NOT NULL,
    Cuenta int NULL,
    Monto decimal(18,2) NULL,
    Descripcion varchar(500) NULL,
    Credito bit NULL,
    fecha datetime NULL,
    documento varchar(100) NULL,
    Centro_Costo int NULL,
    TipoDoc int NULL
)
GO
CREATE TABLE PL_Asiento (
    Empresa int NOT NULL,
    TipoPlanilla int NOT NULL,
    NumNomina int NOT NULL,
    Mes int NOT NULL,
    Ano int NOT NULL,
    FechaCreacion datetime NOT NULL DEFAULT '19000101',
    Desde datetime NOT NULL DEFAULT '19000101',
    Hasta datetime NOT NULL DEFAULT '19000101',
    Estado varchar(1) NULL,
    ConsecutivoUnico int NOT NULL DEFAULT 0,
    AsientoConta int NOT NULL DEFAULT 0
)
GO
CREATE TABLE Pl_AsientoDeta (
    Empresa int NOT NULL,
    TipoPlanilla int NOT NULL,
    NumNomina int NOT NULL,
    Mes int NOT NULL,
    Ano int NOT NULL,
    Linea int NOT NULL,
    CtaContable int NOT NULL DEFAULT 0,
    Descripcion varchar(500) NULL,
    Documento varchar(100) NULL,
    Credito bit NOT NULL DEFAULT 0,
    Monto decimal(18,2) NOT NULL DEFAULT 0,
    Centro_Costo int NOT NULL DEFAULT 0,
    Centro_Costo2 int NOT NULL DEFAULT 0,
    Centro_Costo3 int NOT NULL DEFAULT 0,
    Centro_Costo4 int NOT NULL DEFAULT 0,
    Centro_Costo5 int NOT NULL DEFAULT 0
)
GO
CREATE TABLE Pl_TipoPlanilla (
    Empresa int NOT NULL,
    TipoPlanilla int NOT NULL,
    NumNomina int NOT NULL DEFAULT 0,
    Descripcion varchar(100) NULL,
    Porc_Adelanto decimal(18,2) NOT NULL DEFAULT 0,
    Horas_periodo decimal(18,2) NOT NULL DEFAULT 0,
    Dias_periodo decimal(18,2) NOT NULL DEFAULT 0,
    Periodicidad int NOT NULL DEFAULT 0,
    DiaPago int NOT NULL DEFAULT 0,
    AnoProceso int NOT NULL DEFAULT 0,
    MesProceso int NOT NULL DEFAULT 0,
    Desde datetime NOT NULL DEFAULT '19000101',
    Hasta datetime NOT NULL DEFAULT '19000101',
    Estado varchar(10) NULL,
    State varchar(10) NULL,
    TipoRebajoVacaciones smallint NOT NULL DEFAULT 0,
    AplicaDeduccionFijas smallint NOT NULL DEFAULT 0,
    Dias_Laborados varchar(50) NULL,
    Corte_Realizado int NOT NULL DEFAULT 0,
    Usuario_Modifica varchar(50) NULL,
    Usuario_Fecha_Actualiza datetime NOT NULL DEFAULT '19000101'
)
GO
-- CB_BancosInterfazNotas: TCBInterfazNotas (TRegCBInterfazNotas).
CREATE TABLE CB_BancosInterfazNotas (
    Empresa int NOT NULL,
    ID varchar(200) NOT NULL,
    Tipo varchar(200) NOT NULL,
    Cuenta int NOT NULL,
    Fecha datetime NULL,
    Monto decimal(18,4) NULL,
    Concepto varchar(200) NULL,
    Terminado bit NULL,
    Modulo int NULL,
    IDDocum varchar(200) NULL,
    CONSTRAINT PK_CB_BancosInterfazNotas PRIMARY KEY (Empresa, ID, Tipo, Cuenta)
)
GO
-- CB_BancosInterfazNotasDetalle: TCBInterfazNotasDetalle (TRegCBInterfazNotasDetalle).
CREATE TABLE CB_BancosInterfazNotasDetalle (
    Empresa int NOT NULL,
    Nota varchar(200) NOT NULL,
    Linea int NOT NULL,
    CtaContable int NULL,
    Credito bit NULL,
    Monto float NULL,
    Descripcion varchar(200) NULL,
    Centro_Costo int NULL,
    CONSTRAINT PK_CB_BancosInterfazNotasDetalle PRIMARY KEY (Empresa, Nota, Linea)
)
GO
-- CB_BancosDetalleInterfazAuxiliares: TCBDetalleInterfazAuxiliares (TRegCBDetalleInterfazAuxiliares).
CREATE TABLE CB_BancosDetalleInterfazAuxiliares (
    Empresa int NOT NULL,
    Cheque int NULL,
    Num_Linea int NULL,
    Cuenta_Contable int NULL,
    Credito bit NULL,
    Monto float NULL,
    Descripcion varchar(200) NULL,
    Centro_Costo int NULL
)
GO
-- CB_ParamCorreo: TParamCorreo (TRegParamCorreo).
CREATE TABLE CB_ParamCorreo (
    Empresa int NOT NULL,
    Servidor varchar(200) NULL,
    Puerto int NULL,
    Usuario varchar(200) NULL,
    Clave varchar(200) NULL,
    CorreoSalida varchar(200) NULL,
    Asunto varchar(200) NULL,
    CorreoSalida_CxP varchar(200) NULL,
    Asunto_CxP_Pagos varchar(200) NULL,
    Asunto_CxP_Notas varchar(200) NULL,
    Carpeta_Adic varchar(200) NULL,
    CorreoSalida_CxC varchar(200) NULL,
    Asunto_CxC varchar(200) NULL,
    Exchange bit NULL,
    Tiempo_Espera int NULL,
    CorreoCopia varchar(200) NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    CONSTRAINT PK_CB_ParamCorreo PRIMARY KEY (Empresa)
)
GO
-- CB_BitacoraGeneral: TBitacoraGeneral (TRegBitacoraGeneral).
CREATE TABLE CB_BitacoraGeneral (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Bodega_Id int NULL,
    Caja_Id int NULL,
    TipoDoc_Id int NULL,
    Documento_Id bigint NULL,
    Usuario_Id int NULL,
    Articulo_Id varchar(200) NULL,
    Tipo varchar(200) NULL,
    Fecha datetime NULL,
    Dato1 varchar(200) NULL,
    Dato2 varchar(200) NULL,
    Dato3 varchar(200) NULL,
    Sincroniza bit NULL,
    tipo_mov varchar(200) NULL,
    tipo_doc varchar(200) NULL,
    Documento varchar(200) NULL,
    Comentario varchar(200) NULL,
    empresa int NULL,
    modulo varchar(200) NULL,
    Usuario varchar(200) NULL
)
GO
-- CB_Contabilidad: TContabilidad (TRegContabilidad).
CREATE TABLE CB_Contabilidad (
    Empresa int NOT NULL,
    Nombre varchar(200) NULL,
    Inicio datetime NULL,
    Fecha datetime NULL,
    Aplica bit NULL,
    Usuario varchar(200) NULL,
    Numero int NULL,
    CONSTRAINT PK_CB_Contabilidad PRIMARY KEY (Empresa)
)
GO
