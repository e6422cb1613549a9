-- Tables of 014's receivables and payables façades (TCuentasPorCobrar, TCuentasPorPagar) and their
-- table classes (014 src/WELVAVEX/CuentasPorCobrar, CuentasPorPagar). Columns as the 002 records
-- (TRegCXC*, TRegCXP*) hold them. The receivables tables that part 016 creates
-- (016_CuentasXCobrar.sql, which this file sorts after) get the columns 014's records add.
-- CXC_Cierres, CXC_TipoImpuestos, CXC_TipoCabys and the CXP_* tables: no line of the sources names
-- them; the names are ours. SQL Server script; one statement per batch.
CREATE TABLE CXC_Cierres (
    Empresa int NULL,
    Fecha datetime NULL,
    Tipo varchar(255) NULL,
    Usuario varchar(255) NULL,
    activo bit NULL,
    Fecha_Actualizacion datetime NULL,
    Usuario_Modifica varchar(255) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE CXC_TipoImpuestos (
    Empresa int NULL,
    Id int NULL,
    Nombre varchar(255) NULL,
    Tipo_Impuesto varchar(255) NULL,
    Porcentaje decimal(19,4) NULL,
    Cta_Contable int NULL,
    Centro_Costo int NULL,
    Fecha_Actualizacion datetime NULL,
    Usuario_Modifica varchar(255) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE CXC_TipoCabys (
    Cabys_id int NULL,
    Cabys_Nombre varchar(255) NULL,
    Cabys_Impuesto_id int NULL,
    Usuario_Modifica varchar(255) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
CREATE TABLE CXP_Cierres (
    Empresa int NULL,
    Fecha datetime NULL,
    Tipo varchar(255) NULL,
    Usuario varchar(255) NULL,
    activo bit NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE CXP_Proveedores (
    ID int NULL,
    Empresa int NULL,
    Codigo varchar(255) NULL,
    Nombre varchar(255) NULL,
    Cedula varchar(255) NULL,
    Contacto varchar(255) NULL,
    Telefono varchar(255) NULL,
    Fax varchar(255) NULL,
    Apartado varchar(255) NULL,
    EMail varchar(255) NULL,
    Direccion varchar(255) NULL,
    Dias_Credito int NULL,
    Grupo int NULL,
    Categoria int NULL,
    Cuenta_Pagar int NULL,
    Cuenta_Cobrar int NULL,
    Cuenta_DifCambiario int NULL,
    Cuenta_Bancaria int NULL,
    Cuenta_CobrarP int NULL,
    Fecha_Actualizacion datetime NULL,
    Transferencia bit NULL,
    CuentaTransferencia varchar(255) NULL,
    ChequeANombreDe smallint NULL,
    Centro_Costo_Pagar int NULL,
    Centro_Costo_DifCambiario int NULL,
    Tipo_Pago smallint NULL,
    Codigo_Cuenta varchar(255) NULL,
    Codigo_Banco varchar(255) NULL,
    Requiere_Orden bit NULL,
    Retencion_Id int NULL,
    Usuario_Modifica varchar(255) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Nombre_Corto varchar(255) NULL,
    Apellido varchar(255) NULL,
    Tipo_Persona int NULL
)
GO
CREATE TABLE CXP_Factura (
    ID int NULL,
    Empresa int NULL,
    Boleta int NULL,
    Orden int NULL,
    Proveedor int NULL,
    Moneda int NULL,
    Sucursal int NULL,
    NumFactura varchar(255) NULL,
    Concepto varchar(255) NULL,
    Fecha datetime NULL,
    FechaVencimiento datetime NULL,
    SubTotal decimal(19,4) NULL,
    Descuento decimal(19,4) NULL,
    ImpVentas decimal(19,4) NULL,
    Monto decimal(19,4) NULL,
    Saldo decimal(19,4) NULL,
    Usuario_Modifica varchar(255) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Serie varchar(255) NULL,
    Resolucion varchar(255) NULL
)
GO
CREATE TABLE CXP_NotaCredito (
    ID int NULL,
    Empresa int NULL,
    Proveedor int NULL,
    Moneda int NULL,
    Sucursal int NULL,
    NumNota varchar(255) NULL,
    NumFactura varchar(255) NULL,
    FacturaNumero varchar(255) NULL,
    SubTotal decimal(19,4) NULL,
    Descuento decimal(19,4) NULL,
    ImpVentas decimal(19,4) NULL,
    Monto decimal(19,4) NULL,
    Saldo decimal(19,4) NULL,
    Debito bit NULL,
    Serie varchar(255) NULL,
    Resolucion varchar(255) NULL,
    Fecha datetime NULL,
    FechaVencimiento datetime NULL
)
GO
ALTER TABLE cxc_Clientes ADD Cuenta_Capital int NULL
GO
ALTER TABLE cxc_Clientes ADD Cuenta_Credito int NULL
GO
ALTER TABLE cxc_Clientes ADD Cuenta_Dsc int NULL
GO
ALTER TABLE cxc_Clientes ADD Telefono2 varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Beeper varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Rep_Legal varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Letra_Fecha datetime NULL
GO
ALTER TABLE cxc_Clientes ADD Letra_Fecha_Venc datetime NULL
GO
ALTER TABLE cxc_Clientes ADD Letra_Monto decimal(19,4) NULL
GO
ALTER TABLE cxc_Clientes ADD Letra_Observacion varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Letra_Tomo varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Letra_Folio varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Letra_Asiento varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Estado_Civil int NULL
GO
ALTER TABLE cxc_Clientes ADD Profesion varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Nombre_Comercial varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Cedula_RepLegal varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Tipo_Cobro int NULL
GO
ALTER TABLE cxc_Clientes ADD Estado int NULL
GO
ALTER TABLE cxc_Clientes ADD Proveedor int NULL
GO
ALTER TABLE cxc_Clientes ADD Cuenta_Contado int NULL
GO
ALTER TABLE cxc_Clientes ADD empleado bit NULL
GO
ALTER TABLE cxc_Clientes ADD solo_contado int NULL
GO
ALTER TABLE cxc_Clientes ADD Provincia varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Canton varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Distrito varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Dias_registro int NULL
GO
ALTER TABLE cxc_Clientes ADD Cliente_registro bit NULL
GO
ALTER TABLE cxc_Clientes ADD SubCliente int NULL
GO
ALTER TABLE cxc_Clientes ADD Suplencia_Univa varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Suplencia_Unica varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Cancela_EnOficinas int NULL
GO
ALTER TABLE cxc_Clientes ADD NumEmpleado int NULL
GO
ALTER TABLE cxc_Clientes ADD TipoRebajoPlanilla smallint NULL
GO
ALTER TABLE cxc_Clientes ADD MontoRebajoPlanilla decimal(19,4) NULL
GO
ALTER TABLE cxc_Clientes ADD TipoRebajoPlanillaND smallint NULL
GO
ALTER TABLE cxc_Clientes ADD MontoRebajoPlanillaND decimal(19,4) NULL
GO
ALTER TABLE cxc_Clientes ADD DiasGraciaMora int NULL
GO
ALTER TABLE cxc_Clientes ADD Centro_Costo_Credito int NULL
GO
ALTER TABLE cxc_Clientes ADD Centro_Costo_Dsc int NULL
GO
ALTER TABLE cxc_Clientes ADD Centro_Costo_Mora int NULL
GO
ALTER TABLE cxc_Clientes ADD Tipo_Precio_Credito int NULL
GO
ALTER TABLE cxc_Clientes ADD Codigo_Interfaz varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD espera_pago bit NULL
GO
ALTER TABLE cxc_Clientes ADD CobroEmpleado_XPlanilla bit NULL
GO
ALTER TABLE cxc_Clientes ADD Tipo_Pago varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Usuario_Modifica varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Usuario_Fecha_Actualiza datetime NULL
GO
ALTER TABLE cxc_Clientes ADD Tipo_Identificacion varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Email_Tributacion varchar(255) NULL
GO
ALTER TABLE cxc_Clientes ADD Cuenta_Dsc_Ventas_Gravado int NULL
GO
ALTER TABLE cxc_Clientes ADD Centro_Dsc_Ventas_Gravado int NULL
GO
ALTER TABLE cxc_Clientes ADD Cuenta_Dsc_Ventas_Exento int NULL
GO
ALTER TABLE cxc_Clientes ADD Centro_Dsc_Ventas_Exento int NULL
GO
ALTER TABLE cxc_Clientes ADD Fecha_Nacimiento datetime NULL
GO
ALTER TABLE cxc_Agentes ADD Usuario_Fecha_Actualiza datetime NULL
GO
ALTER TABLE cxc_Agentes ADD Usuario_Modifica varchar(255) NULL
GO
ALTER TABLE cxc_Agentes ADD Tipo_Identificacion varchar(255) NULL
GO
ALTER TABLE cxc_Agentes ADD Cedula varchar(255) NULL
GO
ALTER TABLE CxC_Facturas ADD ID int NULL
GO
ALTER TABLE CxC_Facturas ADD TipoDoc int NULL
GO
ALTER TABLE CxC_Facturas ADD FechaVencimiento datetime NULL
GO
ALTER TABLE CxC_Facturas ADD NumConsecutivo varchar(255) NULL
GO
ALTER TABLE CxC_Facturas ADD ClaveNumerica varchar(255) NULL
GO
ALTER TABLE CxC_Facturas ADD Serie varchar(255) NULL
GO
ALTER TABLE CxC_Facturas ADD Resolucion varchar(255) NULL
GO
ALTER TABLE CxC_Facturas ADD Factura_Numero varchar(255) NULL
GO
ALTER TABLE cxc_Notas ADD FechaVencimiento datetime NULL
GO
ALTER TABLE cxc_Notas ADD IDTipoDoc int NULL
GO
ALTER TABLE cxc_Notas ADD Factura varchar(255) NULL
GO
ALTER TABLE cxc_Notas ADD NumConsecutivo varchar(255) NULL
GO
ALTER TABLE cxc_Notas ADD ClaveNumerica varchar(255) NULL
GO
ALTER TABLE cxc_Notas ADD Serie varchar(255) NULL
GO
ALTER TABLE cxc_Notas ADD Resolucion varchar(255) NULL
GO
ALTER TABLE cxc_Recibos ADD Cobrado int NULL
GO
ALTER TABLE CxC_Parametros ADD Usuario_Login_FE varchar(255) NULL
GO
ALTER TABLE CxC_Parametros ADD Usuario_Password_FE varchar(255) NULL
GO
ALTER TABLE CxC_Parametros ADD Suc_Id_FE int NULL
GO
ALTER TABLE CxC_Parametros ADD Utiliza_FE bit NULL
GO
ALTER TABLE CxC_Parametros ADD URL_FE varchar(255) NULL
GO
ALTER TABLE CxC_Parametros ADD Tipo_CABYS int NULL
GO
