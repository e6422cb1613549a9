-- SAP staging tables (006_WELVAVEXSAP): the documents WCFSAP lists for an outside SAP-side agent
-- (Numero_*_SAP = 0 means not posted yet) and the master data that agent pushes back (TCatalogo).
-- SQL Server script; one statement per batch. Columns as the code reads and writes them.
CREATE TABLE SAP_Factura_Encabezado (
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Documento varchar(255) NULL,
    Cliente_id int NULL,
    Factura_Fecha datetime NULL,
    Factura_Vencimiento datetime NULL,
    Moneda_id int NULL,
    Vendedor_Id int NULL,
    Numero_Factura_SAP int NULL
)
GO
CREATE TABLE SAP_Factura_Detalle (
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Factura_id bigint NULL,
    Documento varchar(255) NULL,
    NumLinea int NULL,
    Cuenta_Conta varchar(255) NULL,
    Monto decimal(19,4) NULL,
    Credito bit NULL,
    Descripcion varchar(255) NULL,
    Requiere_Impuesto bit NULL,
    Orden int NULL,
    Tipo_Cuenta int NULL
)
GO
CREATE TABLE SAP_Factura_Devolucion (
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Factura_id bigint NULL,
    FactTipoDoc_id int NULL,
    FactSuc_Id int NULL,
    FactCaja_Id int NULL,
    FactFactura_Id bigint NULL,
    FactDocumento varchar(255) NULL,
    Cadena_id int NULL,
    Asiento_id int NULL,
    Documento varchar(255) NULL
)
GO
CREATE TABLE SAP_NotasCxC_Encabezado (
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_Id int NULL,
    Cadena_Id int NULL,
    Asiento_Id int NULL,
    Caja_id int NULL,
    Factura_id bigint NULL,
    Documento varchar(255) NULL,
    Cliente_id int NULL,
    Factura_Fecha datetime NULL,
    Factura_Vencimiento datetime NULL,
    Moneda_id int NULL,
    Vendedor_Id int NULL,
    Numero_Factura_SAP int NULL,
    Comentario varchar(255) NULL
)
GO
CREATE TABLE SAP_NotasCxC_Detalle (
    Orden int NULL,
    Documento varchar(255) NULL,
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_id int NULL,
    Caja_id int NULL,
    Factura_id bigint NULL,
    Cadena_id int NULL,
    Asiento_Id int NULL,
    NumLinea int NULL,
    Cuenta_Conta varchar(255) NULL,
    Monto decimal(19,4) NULL,
    Credito bit NULL,
    Descripcion varchar(255) NULL,
    Requiere_Impuesto bit NULL
)
GO
CREATE TABLE SAP_NotasCxC_Devolucion (
    Emp_Id int NULL,
    TipoDoc_id int NULL,
    Suc_id int NULL,
    Cadena_id int NULL,
    Asiento_id int NULL,
    FactTipoDoc_id int NULL,
    FactSuc_id int NULL,
    FactCaja_id int NULL,
    FactFactura_id bigint NULL,
    FactDocumento varchar(255) NULL
)
GO
CREATE TABLE SAP_Entrada_Encabezado (
    Emp_Id int NULL,
    Cadena_id int NULL,
    Suc_Id int NULL,
    Asiento_Tipo varchar(255) NULL,
    Asiento_Id int NULL,
    Documento varchar(255) NULL,
    TipoDoc_id int NULL,
    Prov_Id int NULL,
    Entrada_Fecha datetime NULL,
    Entrada_Vencimiento datetime NULL,
    Moneda_id int NULL,
    Vendedor_Id int NULL,
    Numero_Entrada_SAP int NULL
)
GO
CREATE TABLE SAP_Entrada_Detalle (
    Emp_Id int NULL,
    Cadena_id int NULL,
    Suc_id int NULL,
    Asiento_Tipo varchar(255) NULL,
    Asiento_Id int NULL,
    Documento varchar(255) NULL,
    NumLinea int NULL,
    Cuenta_Conta varchar(255) NULL,
    Monto decimal(19,4) NULL,
    Credito bit NULL,
    Descripcion varchar(255) NULL,
    Requiere_Impuesto bit NULL,
    Orden int NULL,
    Tipo_Cuenta int NULL
)
GO
CREATE TABLE SAP_Entrada_Devolucion (
    Emp_Id int NULL,
    Cadena_id int NULL,
    Suc_id int NULL,
    Asiento_Tipo varchar(255) NULL,
    Asiento_Id int NULL,
    Documento varchar(255) NULL,
    FactDocumento varchar(255) NULL
)
GO
CREATE TABLE SAP_ClaseContable (
    ClaseContable varchar(255) NULL,
    Emp_id int NULL,
    Cadena_id int NULL,
    Tipo_SocioNegocio varchar(255) NULL,
    Codigo_Socio int NULL
)
GO
CREATE TABLE SAP_Cuenta_Bancaria (
    Pais varchar(255) NULL,
    CodigoBanco varchar(255) NULL,
    NumCuenta varchar(255) NULL,
    CuentaContable bigint NULL,
    Moneda_Id int NULL,
    CuentaBancaria_Activa bit NULL,
    Emp_id int NULL,
    Cadena_id int NULL,
    CuentaBancaria_id int NULL
)
GO
CREATE TABLE SAP_Documento_x_Cliente (
    DxC_Saldo float NULL,
    DxC_Modificada int NULL,
    Emp_Id int NULL,
    Tipo_id int NULL,
    Documento_id int NULL,
    DxC_Numero varchar(255) NULL,
    DxC_Fecha datetime NULL,
    DxC_Vencimiento datetime NULL,
    DxC_Monto float NULL,
    DxC_Mora float NULL,
    DxC_Concepto varchar(255) NULL,
    DxC_PoseeNC varchar(255) NULL,
    DxC_Tramite int NULL,
    DxC_Moneda varchar(255) NULL,
    Cliente_id varchar(255) NULL,
    Cadena_Id int NULL,
    DxC_Abono float NULL
)
GO
CREATE TABLE Proceso_Definicion (
    Proceso_Nombre varchar(255) NULL,
    Proceso_Descripcion varchar(255) NULL,
    Proceso_Tipo_Origen varchar(255) NULL,
    Proceso_Assembly_Origen varchar(255) NULL,
    Proceso_Clase_Origen varchar(255) NULL,
    Proceso_Tipo_Destino varchar(255) NULL,
    Proceso_Assembly_Destino varchar(255) NULL,
    Proceso_Clase_Destino varchar(255) NULL,
    Proceso_Tipo int NULL,
    Proceso_Alerta int NULL,
    Proceso_Activo bit NULL,
    Proceso_FechaHoraInicia datetime NULL,
    Proceso_TipoHorario int NULL,
    Proceso_Frecuencia int NULL,
    Proceso_Recurrencia int NULL,
    Proceso_DiasSemana varchar(255) NULL,
    Proceso_TipoFrecuenciaMensual int NULL,
    Proceso_DiaMes int NULL,
    Proceso_TipoDiaEventoMensual int NULL,
    Proceso_DiaEvento int NULL,
    Proceso_FrecuenciaDia int NULL,
    Proceso_RecurrenciaDia int NULL,
    Proceso_TipoRecurrenciaDia int NULL,
    Proceso_FechaHoraFinaliza datetime NULL,
    Proceso_NoFinaliza bit NULL,
    Proceso_FechaHoraUltimaEjecucion datetime NULL,
    Proceso_FechaHoraSiguienteEjecucion datetime NULL,
    Proceso_EnEjecucion bit NULL,
    Proceso_Destinatario varchar(255) NULL,
    Proceso_ID bigint NULL
)
GO
CREATE TABLE Cliente (
    Cliente_Id int NULL,
    Cliente_Nombre varchar(255) NULL,
    Emp_Id int NULL,
    Cliente_Cedula varchar(255) NULL,
    Cliente_Telefono varchar(255) NULL,
    Cliente_Fax varchar(255) NULL,
    Cliente_Plazo int NULL,
    Cliente_Saldo_Prefactura float NULL,
    Cliente_Factura_Vencida bit NOT NULL DEFAULT 0,
    Cliente_Credito_Limite float NULL,
    Cliente_Credito_Saldo float NULL,
    Cliente_Solo_Efectivo int NULL,
    Cliente_Direccion varchar(255) NULL,
    Cliente_Descuento float NULL,
    Tipo_Id int NULL,
    Cliente_Utilidad float NULL,
    Codigo_Interfaz varchar(255) NULL,
    Cadena_Id int NULL,
    Cliente_Cobrador_Default int NULL,
    Cliente_Nombre_Comercial varchar(255) NULL,
    Cliente_Identificacion varchar(255) NULL,
    Cliente_Email varchar(255) NULL,
    Cliente_Celular varchar(255) NULL,
    Cliente_Fec_Actualizacion datetime NULL,
    Cliente_Activo int NOT NULL DEFAULT 1,
    Cliente_Precio int NULL,
    Cliente_Punto_Gl_Canjeado int NULL,
    Cliente_Punto_Gl_Ganado int NULL,
    Cliente_Plazo_Validez_Cotizacion varchar(255) NULL,
    Cliente_Vendedor_Default int NULL,
    MonederoTarj_Id varchar(255) NOT NULL DEFAULT '',
    Cliente_Apdo varchar(255) NULL,
    Cliente_Custom1 varchar(255) NULL,
    Cliente_Custom2 varchar(255) NULL,
    Cliente_Custom3 varchar(255) NULL,
    Cliente_Custom4 varchar(255) NULL,
    Cliente_Custom5 varchar(255) NULL,
    Cliente_Aplica_Dia_Primero bit NULL,
    Cliente_Inicio_Dia_Primero int NULL,
    Cliente_Punto_Lc_Canjeado int NULL,
    Cliente_Punto_Lc_Ganado int NULL,
    Cliente_Default bit NULL,
    Cliente_Mayoreo bit NULL,
    Cliente_Contacto varchar(255) NULL,
    Cliente_Socio bit NULL,
    Cliente_GLN varchar(255) NULL,
    Cliente_FAS bit NULL,
    Cliente_CoPago float NULL,
    Cliente_TieneAfiliado bit NULL,
    Cliente_TieneArticuloRelacionado bit NULL,
    Cliente_Recibe_Correos bit NULL,
    Cliente_DUI varchar(255) NULL,
    Cliente_Giro varchar(255) NULL,
    Cliente_Registro varchar(255) NULL,
    Cliente_Retencion_Aplica bit NULL,
    Cliente_Retencion_Monto float NULL,
    Cliente_Retencion_Porcentaje float NULL,
    Cliente_Descuento_Tarjeta float NULL,
    Cliente_Percepcion_Aplica bit NULL,
    Cliente_Percepcion_Monto float NULL,
    Cliente_Percepcion_Porcentaje float NULL,
    Cliente_Acepta_Desc_Factura_Contado varchar(255) NULL,
    Cliente_Acepta_Desc_Factura_Credito bit NULL,
    Nivel1_id int NULL,
    Nivel2_id int NULL,
    Cliente_Dato_Tributario_Vacio int NULL,
    Cliente_Desc_Financiero float NOT NULL DEFAULT 0
)
GO
CREATE TABLE Moneda (
    Moneda_Nombre varchar(255) NULL,
    Emp_Id int NULL,
    Moneda_Id int NULL,
    Tarjeta_Nombre varchar(255) NULL,
    Tarjeta_id int NULL,
    Moneda_Simbolo varchar(255) NULL,
    Usuario_Nombre varchar(255) NULL,
    Usuario_Id int NULL,
    Moneda_Local bit NULL,
    Moneda_Activa bit NULL,
    Codigo_Interfaz varchar(255) NULL,
    Moneda_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Parametro_Cadena (
    Parametro_Valor varchar(255) NULL,
    Emp_Id int NULL,
    Cadena_Id int NULL,
    Parametro_Nombre varchar(255) NULL,
    Parametro_Fec_Actualizacion varchar(255) NULL,
    Consecutivo int NULL
)
GO
-- Vendedor (created in 001_Seguridad.sql): the columns 006 TCatalogo.Vendedor_Actualiza writes and
-- the invoice lists join on.
ALTER TABLE Vendedor ADD Cadena_Id int NULL
GO
ALTER TABLE Vendedor ADD Codigo_Interfaz varchar(255) NULL
GO
ALTER TABLE Vendedor ADD Vendedor_Nombre varchar(255) NULL
GO
ALTER TABLE Vendedor ADD Vendedor_Nombre_Completo varchar(255) NULL
GO
ALTER TABLE Vendedor ADD Vendedor_Activo bit NULL
GO
-- Counters and functions
-- Contador_Cadena: the counters of CU_Contador_Cadena_Control, per company, chain and name
-- (CLIENTE, PROVEEDOR, VENDEDOR); Valor is the last number given.
CREATE TABLE Contador_Cadena (
    Emp_Id int NOT NULL,
    Cadena_Id int NOT NULL,
    Nombre varchar(50) NOT NULL,
    Valor int NOT NULL,
    PRIMARY KEY (Emp_Id, Cadena_Id, Nombre)
)
GO
CREATE PROCEDURE dbo.CU_Contador_Cadena_Control @Emp_Id int, @Cadena_Id int, @Nombre varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Contador_Cadena SET Valor = Valor + 1 WHERE Emp_Id = @Emp_Id AND Cadena_Id = @Cadena_Id AND Nombre = @Nombre
    IF @@ROWCOUNT = 0
        INSERT INTO Contador_Cadena (Emp_Id, Cadena_Id, Nombre, Valor) VALUES (@Emp_Id, @Cadena_Id, @Nombre, 1)
    SELECT Valor FROM Contador_Cadena WHERE Emp_Id = @Emp_Id AND Cadena_Id = @Cadena_Id AND Nombre = @Nombre
END

GO
-- 006_WELVAVEXSAP/src/TAsientos.vb:126
CREATE TABLE Cadena_Tipo_Asientos (
    Tipo_Asiento_id int NULL,
    Tipo_Asiento_Descripcion varchar(255) NULL,
    Emp_id int NULL,
    Cadena_id int NULL,
    Tipo_Asiento_Def varchar(255) NULL
)
GO
-- 006_WELVAVEXSAP/src/TCatalogo.vb:1678
CREATE TABLE Categoria_Proveedor (
    Categoria_id int NULL,
    Emp_Id int NULL,
    Categoria_Nombre varchar(255) NULL,
    Categoria_Fec_Actualizacion datetime NULL
)
GO
-- 006_WELVAVEXSAP/src/TDeposito.vb:65
CREATE TABLE Deposito_Encargado (
    Encargado_Nombre varchar(255) NULL,
    Emp_Id int NULL,
    Encargado_Id int NULL,
    Encargado_Tipo varchar(255) NULL,
    Encargado_Identificacion varchar(255) NULL,
    Encargado_Fec_Actualizacion datetime NULL,
    Encargado_Activo bit NULL
)
GO
