-- Express tables (019_WELVAVEXEXPRESS): call centres, their parameters, delivery zones, the
-- branches of a zone and the delivery drivers, read from the columns TCallCenter,
-- TParametroCallCenter, TExp_Zona, TSucursalZona and TRepartidor insert, update and select.
-- SQL Server script; one statement per batch.
CREATE TABLE Exp_CallCenter (
    Emp_id int NOT NULL,
    CC_id int NOT NULL,
    CC_Nombre varchar(100) NULL,
    Cadena_Id int NULL,
    CC_Mail varchar(255) NULL,
    CC_Telefonos varchar(100) NULL,
    CC_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, CC_id)
)
GO
CREATE TABLE Exp_Parametros (
    Emp_id int NOT NULL,
    CC_Id int NOT NULL,
    Monto_x_repartidor float NULL,
    Orden_x_repartidor bigint NULL,
    ParBackColor_I varchar(50) NULL,
    ParBackColor_M varchar(50) NULL,
    ParBackColor_T varchar(50) NULL,
    ParBackColor_N varchar(50) NULL,
    ParBackColor_E varchar(50) NULL,
    ParForeColor_I varchar(50) NULL,
    ParForeColor_M varchar(50) NULL,
    ParForeColor_T varchar(50) NULL,
    ParForeColor_N varchar(50) NULL,
    ParForeColor_E varchar(50) NULL,
    ParClase_I varchar(50) NULL,
    ParClase_M varchar(50) NULL,
    ParClase_T varchar(50) NULL,
    ParClase_N varchar(50) NULL,
    ParClase_E varchar(50) NULL,
    ParTiempoEspera float NULL,
    ParRefrescaMonitoreo float NULL,
    ParOrdenesHistoria bigint NULL,
    ParDiasMonitoreo bigint NULL,
    con_num_reclamo bigint NULL,
    con_num_orden bigint NULL,
    con_num_orden_temp bigint NULL,
    ParClienteDefault varchar(50) NULL,
    ParArticuloFlete varchar(50) NULL,
    Par_Forma_Pago varchar(50) NULL,
    Par_Mov_Interbodega int NULL,
    Servicio_Id int NULL,
    Flete_Monto float NULL,
    ParMontoRepartidor bit NULL,
    ParBing_Maps_Key varchar(255) NULL,
    ParPais_Servicio_Activo int NULL,
    ParUrl_Localizacion_Cliente varchar(255) NULL,
    ParEmail_Alias varchar(100) NULL,
    Parametro_Fec_Actualizacion datetime NULL,
    Espera_x_repartidor datetime NOT NULL DEFAULT '19000101',
    ParRepartidorActivaTracking bit NOT NULL DEFAULT 0,
    ParGoogle_Maps_Key varchar(255) NOT NULL DEFAULT '',
    PRIMARY KEY (Emp_id, CC_Id)
)
GO
CREATE TABLE Exp_Zona (
    Emp_Id int NOT NULL,
    CC_id int NOT NULL,
    Zona_id int NOT NULL,
    Zona_Descripcion varchar(100) NULL,
    Zona_Detalle varchar(255) NULL,
    Zona_HoraInicio datetime NULL,
    Zona_HoraFinal datetime NULL,
    Zona_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, CC_id, Zona_id)
)
GO
CREATE TABLE Exp_Sucursal_x_Zona (
    Emp_Id int NOT NULL,
    Suc_id int NOT NULL,
    CC_id int NOT NULL,
    Zona_id int NOT NULL,
    Suc_Zona_Orden bigint NULL,
    Suc_Zona_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, CC_id, Zona_id, Suc_id)
)
GO
-- Exp_Repartidor: Record_Load reads Repartidor_Instanceid, _Ultima_Orden and _Consecutivo without
-- a null check and Insert writes none of them, so they carry defaults.
CREATE TABLE Exp_Repartidor (
    Emp_id int NOT NULL,
    CC_Id int NOT NULL,
    Repartidor_Id bigint NOT NULL,
    Repartidor_Nombre varchar(100) NULL,
    Repartidor_Estatus varchar(1) NULL,
    Suc_Id bigint NULL,
    Usuario_Id bigint NULL,
    Repartidor_Instanceid varchar(255) NOT NULL DEFAULT '',
    Repartidor_Ultima_Orden datetime NOT NULL DEFAULT '19000101',
    Repartidor_Consecutivo bigint NOT NULL DEFAULT 0,
    Repartidor_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, CC_Id, Repartidor_Id)
)
GO
-- The order headers (working copy and history) with the columns the driver checks of
-- TRepartidor (Repartidor_Asignado_Orden, Repartidor_En_Orden) read; the order classes of other
-- parts add theirs with ALTER TABLE.
CREATE TABLE Exp_Orden_Encabezado_Par (
    Orden_Tipo_Entrega varchar(255) NULL,
    Orden_Fec_Factura datetime NULL,
    Orden_Usuario_Factura varchar(255) NULL,
    Orden_Fec_Terminada datetime NULL,
    Orden_Usuario_Terminada varchar(255) NULL,
    Orden_Liquidada int NULL,
    Orden_Usuario_Liquida int NULL,
    Orden_Fec_Liquidada datetime NULL,
    Orden_Total float NULL,
    Ubicacion_Id varchar(50) NULL,
    Orden_Fec_Ruta_Prom datetime NULL,
    Orden_Ubicacion_Lado varchar(255) NULL,
    Orden_Observaciones varchar(255) NULL,
    Orden_Nivel2_Nombre varchar(255) NULL,
    Orden_Usuario_Borrado varchar(255) NOT NULL DEFAULT '',
    Orden_Nota_Pie varchar(255) NOT NULL DEFAULT '',
    Orden_Fin_Registro datetime NULL,
    Orden_Suc_Factura int NULL,
    Orden_Longitud decimal(18,4) NULL,
    Orden_Cliente varchar(255) NULL,
    Orden_Clase int NULL,
    Orden_Ubicacion_Localidad varchar(255) NULL,
    Orden_Usuario_Registro varchar(255) NULL,
    Orden_Fec_Activar datetime NULL,
    Orden_Req_Factura bit NOT NULL DEFAULT 0,
    Orden_Ubicacion_Nombre varchar(255) NULL,
    Orden_Latitud decimal(18,4) NULL,
    Orden_Fec_Ruta datetime NULL,
    Orden_Fec_Imprime datetime NOT NULL DEFAULT '1900-01-01',
    Orden_Color_Nombre varchar(255) NULL,
    Orden_Descuento_Gravado float NOT NULL DEFAULT 0,
    CF_Id int NOT NULL DEFAULT 0,
    Orden_Nivel4_Nombre varchar(255) NULL,
    Orden_Fec_Despacho datetime NULL,
    Orden_Fec_Modificado datetime NULL,
    Orden_Descuento_Total float NOT NULL DEFAULT 0,
    Orden_Inicio_Registro datetime NULL,
    Consecutivo_Reparto int NULL,
    Zona_Id int NULL,
    Suc_Id_eCommerce int NULL,
    Orden_Descuento_Exento float NOT NULL DEFAULT 0,
    Orden_Usuario_Modificado varchar(255) NOT NULL DEFAULT '',
    SubDoc_Id int NULL,
    Orden_Ecommerce bit NULL,
    CF_Tarjeta_Id varchar(255) NOT NULL DEFAULT '',
    Identificacion_Id varchar(255) NULL,
    Orden_TipoDoc int NULL,
    Orden_Nivel3_Nombre varchar(255) NULL,
    Venta_Tarjeta_Valida bit NULL,
    Orden_Fec_Borrado datetime NULL,
    Orden_Peso_Total float NULL,
    Orden_Redondeo float NOT NULL DEFAULT 0,
    Orden_Ubicacion_Referencia varchar(255) NULL,
    Tipo_Vehiculo_Descripcion varchar(255) NULL,
    Cliente_Id int NULL,
    Orden_Cambio_Efectivo float NOT NULL DEFAULT 0,
    Orden_Ubicacion_Direccion varchar(255) NULL,
    Orden_Nota_Encabezado varchar(255) NOT NULL DEFAULT '',
    MonederoTarj_id varchar(255) NOT NULL DEFAULT '',
    Orden_Porc_Desc_Global float NOT NULL DEFAULT 0,
    Orden_Nivel1_Nombre varchar(255) NULL,
    Orden_Ubicacion_Num_Localidad varchar(255) NULL,
    Orden_Num_SubOrdenes int NULL,
    Orden_Fec_Pospuesto datetime NULL,
    Eco_Venta_Id bigint NULL,
    Orden_Cubicaje_Total float NULL,
    Emp_Id int NOT NULL,
    CC_Id int NOT NULL,
    Orden_Id int NOT NULL,
    Repartidor_Id int NOT NULL DEFAULT 0,
    Estatus_id varchar(1) NULL,
    PRIMARY KEY (Emp_Id, CC_Id, Orden_Id)
)
GO
CREATE TABLE Exp_Orden_Encabezado (
    Ubicacion_Id varchar(50) NULL,
    Cliente_Id int NULL,
    Zona_Id bigint NULL,
    Orden_Inicio_Registro datetime NULL,
    Orden_Fin_Registro datetime NULL,
    Orden_Fec_Activar datetime NULL,
    Orden_Fec_Factura datetime NULL,
    Orden_Fec_Despacho datetime NULL,
    Orden_Fec_Modificado datetime NULL,
    Orden_Fec_Ruta datetime NULL,
    Orden_Fec_Ruta_Prom datetime NULL,
    Orden_Fec_Borrado datetime NULL,
    Orden_Fec_Terminada datetime NULL,
    Orden_Fec_Pospuesto datetime NULL,
    Orden_Usuario_Registro varchar(50) NULL,
    Orden_Usuario_Borrado varchar(255) NULL,
    Orden_Usuario_Modificado varchar(255) NULL,
    Orden_Total float NULL,
    Orden_Num_SubOrdenes int NULL,
    Orden_Suc_Factura varchar(255) NULL,
    Orden_Req_Factura bit NULL,
    MonederoTarj_id varchar(255) NULL,
    Orden_Observaciones varchar(255) NULL,
    Consecutivo_Reparto int NULL,
    CF_Id int NULL,
    CF_Tarjeta_Id varchar(255) NULL,
    Orden_Redondeo float NULL,
    Orden_Cambio_Efectivo float NULL,
    Orden_Descuento_Total float NULL,
    Orden_Descuento_Exento float NULL,
    Orden_Descuento_Gravado float NULL,
    Orden_Porc_Desc_Global bit NULL,
    Orden_TipoDoc varchar(255) NULL,
    Orden_Cliente varchar(255) NULL,
    Orden_Nota_Encabezado varchar(255) NULL,
    Orden_Nota_Pie varchar(255) NULL,
    Orden_Ubicacion_Nombre varchar(255) NULL,
    Orden_Nivel1_Nombre int NULL,
    Orden_Nivel2_Nombre int NULL,
    Orden_Nivel3_Nombre int NULL,
    Orden_Nivel4_Nombre int NULL,
    Orden_Ubicacion_Referencia varchar(255) NULL,
    Orden_Ubicacion_Direccion varchar(255) NULL,
    Orden_Ubicacion_Localidad varchar(255) NULL,
    Orden_Ubicacion_Num_Localidad varchar(255) NULL,
    Orden_Color_Nombre varchar(255) NULL,
    Orden_Ubicacion_Lado varchar(255) NULL,
    Orden_Ecommerce varchar(255) NULL,
    Orden_Fec_Imprime bit NULL,
    Orden_Clase varchar(255) NULL,
    Orden_Tipo_Entrega varchar(255) NULL,
    Aseguradora_Solicitud_Id int NULL,
    SubDoc_Id int NULL,
    Marca_Comercial_Id int NULL,
    Orden_Venta_Extraordinaria bit NULL,
    Orden_Exonera_Tipo varchar(255) NULL,
    Orden_Exonera_NumDoc varchar(255) NULL,
    Orden_Exonera_Nombre varchar(255) NULL,
    Orden_Exonera_Fecha datetime NULL,
    Orden_Exonera_Porcentaje float NULL,
    Orden_Exonera_Registro_Doc varchar(255) NULL,
    Identificacion_Id int NULL,
    Identificacion_Correo varchar(255) NULL,
    Orden_Fec_Anula datetime NULL,
    Orden_Usuario_Anula varchar(255) NULL,
    Orden_Servicio float NULL,
    Orden_Latitud float NULL,
    Orden_Longitud float NULL,
    Orden_Ubicacion_Email varchar(255) NULL,
    Orden_Ubicacion_Telefono varchar(255) NULL,
    Vendedor_Id int NULL,
    Orden_Usuario_Factura varchar(255) NULL,
    Emp_Id int NOT NULL,
    CC_Id int NOT NULL,
    Orden_Id int NOT NULL,
    Repartidor_Id int NULL,
    Estatus_Id varchar(1) NULL,
    PRIMARY KEY (Emp_Id, CC_Id, Orden_Id)
)
GO
-- Counters and functions
-- Exp_Contador_CallCenter: the counters of Exp_Contador_CallCenter_Control, per company, call centre and name
-- (ORDEN); Valor is the last number given.
CREATE TABLE Exp_Contador_CallCenter (
    Emp_Id int NOT NULL,
    CC_Id int NOT NULL,
    Nombre varchar(50) NOT NULL,
    Valor int NOT NULL,
    PRIMARY KEY (Emp_Id, CC_Id, Nombre)
)
GO
CREATE PROCEDURE dbo.Exp_Contador_CallCenter_Control @Emp_Id int, @CC_Id int, @Nombre varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    UPDATE Exp_Contador_CallCenter SET Valor = Valor + 1 WHERE Emp_Id = @Emp_Id AND CC_Id = @CC_Id AND Nombre = @Nombre
    IF @@ROWCOUNT = 0
        INSERT INTO Exp_Contador_CallCenter (Emp_Id, CC_Id, Nombre, Valor) VALUES (@Emp_Id, @CC_Id, @Nombre, 1)
    SELECT Valor FROM Exp_Contador_CallCenter WHERE Emp_Id = @Emp_Id AND CC_Id = @CC_Id AND Nombre = @Nombre
END

GO
-- Part 019 (EXPRESS): the order-time analysis, delivery, status, zone, location and courier tables,
-- as 019's classes read and write them.
CREATE TABLE Exp_Analisis_Tiempos_PAR (
    Emp_Id smallint NULL,
    CC_id smallint NULL,
    Orden_Id int NULL,
    Suc_Id smallint NULL,
    Estatus varchar(20) NULL,
    Ruta datetime NULL,
    Terminada datetime NULL,
    Duro datetime NULL,
    Estimado datetime NULL,
    Estimado_Cambio datetime NULL,
    Estado varchar(20) NULL,
    Duro_Orden datetime NULL,
    Duro_Despacho datetime NULL,
    Duro_Factura datetime NULL,
    Duro_Ruta datetime NULL
)
GO
CREATE TABLE Exp_Analisis_Tiempos_Por_Orden_PAR (
    Emp_Id smallint NULL,
    CC_id smallint NULL,
    Suc_Id smallint NULL,
    Orden_Id int NULL,
    Estatus varchar(20) NULL,
    Orden_Lista smallint NULL,
    Suc_Nombre varchar(100) NULL,
    Entro datetime NULL,
    Salio datetime NULL,
    Duro datetime NULL,
    Orden datetime NULL,
    Despacho datetime NULL,
    Factura datetime NULL,
    Ruta datetime NULL,
    Terminada datetime NULL,
    Duro_Orden datetime NULL,
    Duro_Despacho datetime NULL,
    Duro_Factura datetime NULL,
    Duro_Ruta datetime NULL,
    Estimado datetime NULL,
    Estimado_Cambio datetime NULL,
    Diferencia datetime NULL,
    Retraso varchar(2) NULL,
    Estado varchar(20) NULL
)
GO
CREATE TABLE Exp_CallCenter_X_ZonaEntrega (
    Emp_id int NULL,
    CC_id int NULL,
    Zona_id int NULL
)
GO
CREATE TABLE Exp_Detalle_Pedido_Eco (
    Emp_Id int NULL,
    Suc_Id int NULL,
    NumeroOrden bigint NULL,
    Articulo_Id varchar(255) NULL,
    Detalle_Pedido decimal(18,4) NULL,
    Detalle_Precio_Unit decimal(18,4) NULL
)
GO
CREATE TABLE Exp_Entrega_Repartidor (
    Entrega_Estado varchar(255) NULL,
    Entrega_Fec_Actualizacion datetime NULL,
    Entrega_Consecutivo bigint NULL,
    Emp_Id int NULL,
    CC_Id int NULL,
    Suc_id int NULL,
    Repartidor_Id int NULL,
    Entrega_Monto float NULL
)
GO
CREATE TABLE Exp_Entrega_Repartidor_detalle (
    Entrega_Consecutivo bigint NULL,
    Entrega_Consecutivo_Detalle int NULL,
    Suc_Id_eCommerce int NULL,
    Eco_Venta_Id int NULL,
    Orden_Id int NULL,
    Entrega_Nombre varchar(255) NULL,
    Entrega_Direccion varchar(255) NULL,
    Entrega_Localidad varchar(255) NULL,
    Entrega_Telefono varchar(255) NULL,
    Entrega_Observaciones varchar(255) NULL,
    Entrega_Latitud decimal(18,4) NULL,
    Entrega_Longitud decimal(18,4) NULL,
    Entrega_Posicion_Cola int NULL,
    Entrega_Estatus varchar(255) NULL,
    Entrega_Total_Distancia varchar(255) NULL,
    Entrega_Total_Duracion varchar(255) NULL,
    Entrega_Peso_Total decimal(18,4) NULL,
    Entrega_Cubicaje_Total decimal(18,4) NULL,
    Entrega_Tipo_Vehiculo varchar(255) NULL,
    Entrega_Fecha_Ingreso datetime NULL,
    Entrega_Fecha_Inicio datetime NULL,
    Entrega_Fecha_Fin datetime NULL,
    Entrega_Latitud_Confirmacion decimal(18,4) NULL,
    Entrega_Longitud_Confirmacion decimal(18,4) NULL,
    Entrega_Fecha_Pausa datetime NULL
)
GO
CREATE TABLE Exp_Entrega_Repartidor_tracking (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Repartidor_Id int NULL,
    Orden_Id int NULL,
    Eco_Venta_Id int NULL,
    Estatus varchar(255) NULL,
    Longitud float NULL,
    Latitud float NULL,
    Fecha_Actualizacion datetime NULL
)
GO
CREATE TABLE Exp_Estatus (
    Estatus_Nombre varchar(255) NULL,
    Emp_Id int NULL,
    Estatus_Id varchar(255) NULL,
    Estatus_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Exp_Orden_Historico (
    Emp_Id int NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Ubicacion_Id varchar(50) NULL,
    Cliente_Id int NULL,
    Fecha_Ingreso datetime NULL
)
GO
CREATE TABLE Exp_Orden_Servicio_Impuesto_Par (
    Emp_Id int NULL,
    CC_Id int NULL,
    Orden_Id int NULL,
    Servicio_Id int NULL,
    Impuesto_Id int NULL,
    Impuesto_Porc float NULL,
    Impuesto_Monto float NULL
)
GO
CREATE TABLE Exp_Repartidor_x_sucursal (
    Emp_id int NULL,
    Repartidor_id int NULL,
    Suc_id int NULL
)
GO
CREATE TABLE Exp_Sucursal_Apoyo (
    Emp_id int NULL,
    Zona_id int NULL,
    Suc_id int NULL
)
GO
CREATE TABLE Exp_Ubicacion_Detalle (
    Latitud float NULL,
    Longitud float NULL,
    Emp_Id int NULL,
    Ubicacion_Id varchar(50) NULL,
    Detalle_Id int NULL,
    Ubicacion_Nombre varchar(255) NULL,
    Ubicacion_Localidad varchar(255) NULL,
    Ubicacion_Num_Localidad varchar(255) NULL,
    Nivel1_Id int NULL,
    Nivel2_Id int NULL,
    Nivel3_Id int NULL,
    Nivel4_Id int NULL,
    Ubicacion_Barrio varchar(255) NULL,
    Color_Id int NULL,
    Ubicacion_Lado varchar(255) NULL,
    Ubicacion_Senas varchar(255) NULL,
    CC_Id int NULL,
    Zona_Id int NULL,
    Ubicacion_Observaciones varchar(255) NULL,
    Ubicacion_Ultima_Orden datetime NULL,
    Ubicacion_Ultimo_CI varchar(255) NULL,
    Ubicacion_Ultimo_RFC varchar(255) NULL,
    Ubicacion_Ecommerce bit NULL
)
GO
CREATE TABLE Exp_Ubicacion_Util (
    Loc_Aplicada bit NULL,
    Loc_Fecha_Aplicada datetime NULL,
    Loc_Latitud_Final float NULL,
    Loc_Longitud_Final float NULL,
    Loc_Solicitud_Id varchar(255) NULL,
    Emp_Id int NULL,
    CC_Id int NULL,
    Ubicacion_Id varchar(50) NULL,
    Detalle_Id bigint NULL,
    Usuario_Id_Solicita int NULL,
    Loc_Fecha_Solicitud datetime NULL,
    Loc_Latitud_Inicial float NULL,
    Loc_Longitud_Inicial float NULL,
    Loc_Tipo_Contacto varchar(255) NULL,
    Loc_Contacto varchar(255) NULL
)
GO
CREATE TABLE Exp_Zona_Entrega (
    Emp_id int NULL,
    Zona_id int NULL,
    Zona_Nombre varchar(255) NULL,
    Suc_id_Despacho int NULL
)
GO
CREATE TABLE Repartidor_x_Usuario (
    Usuario_Id bigint NULL,
    Emp_Id int NULL,
    CC_Id int NULL,
    Repartidor_Id bigint NULL,
    Ult_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Pais_Servicio (
    Pais_Id int NOT NULL,
    Pais_Nombre varchar(100) NULL,
    Pais_Codigo varchar(10) NULL,
    Pais_Cordenadas varchar(4000) NULL,
    Pais_Latitud_Default decimal(18,8) NULL,
    Pais_Longitud_Default decimal(18,8) NULL
)
GO

-- TExpAnalisisTiemposPorOrdenPAR.Exp_Analiza_Tiempo_Ordenes_Par: the time analysis of one order, one
-- row per stage (O order taken, D dispatch, F invoice, R route, T delivered) with when it entered and
-- left the stage, how long it took, the stage's estimate (Exp_Tiempo) and the difference, plus the
-- order's totals row (Estatus 'Totales'), which the order's ListKey reads here and the monitor in
-- Exp_Analisis_Tiempos_PAR. Times and spans are datetimes counted from 1900-01-01, as the readers take
-- them; a stage not reached yet (NULL, or 1900-01-01 as 019 TExpOrden writes it) counts until now.
CREATE PROCEDURE dbo.Exp_Analiza_Tiempo_Ordenes_Par @Emp_Id int, @CC_Id int, @Orden_Id int
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Base datetime
    DECLARE @Ahora datetime
    DECLARE @Suc_Id int
    DECLARE @Suc_Nombre varchar(100)
    DECLARE @Orden datetime
    DECLARE @Registro datetime
    DECLARE @Despacho datetime
    DECLARE @Factura datetime
    DECLARE @Ruta datetime
    DECLARE @Terminada datetime
    SET @Base = '19000101'
    SET @Ahora = GETDATE()
    SELECT @Suc_Id = A.Orden_Suc_Factura, @Orden = ISNULL(NULLIF(A.Orden_Inicio_Registro, @Base), A.Orden_Fec_Activar),
           @Registro = ISNULL(NULLIF(A.Orden_Fin_Registro, @Base), A.Orden_Fec_Activar), @Despacho = NULLIF(A.Orden_Fec_Despacho, @Base),
           @Factura = NULLIF(A.Orden_Fec_Factura, @Base), @Ruta = NULLIF(A.Orden_Fec_Ruta, @Base), @Terminada = NULLIF(A.Orden_Fec_Terminada, @Base)
    FROM Exp_Orden_Encabezado_Par A
    WHERE A.Emp_Id = @Emp_Id AND A.CC_Id = @CC_Id AND A.Orden_Id = @Orden_Id
    IF @Orden IS NULL
        RETURN;
    SELECT @Suc_Nombre = Suc_Nombre FROM Sucursal WHERE Emp_Id = @Emp_Id AND Suc_Id = @Suc_Id
    IF @Suc_Nombre IS NULL
        SET @Suc_Nombre = ''
    DELETE FROM Exp_Analisis_Tiempos_Por_Orden_PAR WHERE Emp_Id = @Emp_Id AND CC_id = @CC_Id AND Orden_Id = @Orden_Id
    DELETE FROM Exp_Analisis_Tiempos_PAR WHERE Emp_Id = @Emp_Id AND CC_id = @CC_Id AND Orden_Id = @Orden_Id
    INSERT INTO Exp_Analisis_Tiempos_Por_Orden_PAR (Emp_Id, CC_id, Suc_Id, Orden_Id, Estatus, Orden_Lista, Suc_Nombre, Entro, Salio)
    SELECT @Emp_Id, @CC_Id, ISNULL(@Suc_Id, 0), @Orden_Id, 'O', 1, @Suc_Nombre, @Orden, ISNULL(@Registro, @Ahora)
    INSERT INTO Exp_Analisis_Tiempos_Por_Orden_PAR (Emp_Id, CC_id, Suc_Id, Orden_Id, Estatus, Orden_Lista, Suc_Nombre, Entro, Salio)
    SELECT @Emp_Id, @CC_Id, ISNULL(@Suc_Id, 0), @Orden_Id, 'D', 2, @Suc_Nombre, @Registro, ISNULL(@Despacho, @Ahora)
    WHERE @Registro IS NOT NULL
    INSERT INTO Exp_Analisis_Tiempos_Por_Orden_PAR (Emp_Id, CC_id, Suc_Id, Orden_Id, Estatus, Orden_Lista, Suc_Nombre, Entro, Salio)
    SELECT @Emp_Id, @CC_Id, ISNULL(@Suc_Id, 0), @Orden_Id, 'F', 3, @Suc_Nombre, @Despacho, ISNULL(@Factura, @Ahora)
    WHERE @Despacho IS NOT NULL
    INSERT INTO Exp_Analisis_Tiempos_Por_Orden_PAR (Emp_Id, CC_id, Suc_Id, Orden_Id, Estatus, Orden_Lista, Suc_Nombre, Entro, Salio)
    SELECT @Emp_Id, @CC_Id, ISNULL(@Suc_Id, 0), @Orden_Id, 'R', 4, @Suc_Nombre, @Factura, ISNULL(@Ruta, @Ahora)
    WHERE @Factura IS NOT NULL
    INSERT INTO Exp_Analisis_Tiempos_Por_Orden_PAR (Emp_Id, CC_id, Suc_Id, Orden_Id, Estatus, Orden_Lista, Suc_Nombre, Entro, Salio)
    SELECT @Emp_Id, @CC_Id, ISNULL(@Suc_Id, 0), @Orden_Id, 'T', 5, @Suc_Nombre, @Ruta, ISNULL(@Terminada, @Ahora)
    WHERE @Ruta IS NOT NULL
    UPDATE Exp_Analisis_Tiempos_Por_Orden_PAR
    SET Duro = DATEADD(second, DATEDIFF(second, Entro, Salio), @Base),
        Orden = ISNULL(@Orden, @Base), Despacho = ISNULL(@Despacho, @Base), Factura = ISNULL(@Factura, @Base),
        Ruta = ISNULL(@Ruta, @Base), Terminada = ISNULL(@Terminada, @Base),
        Duro_Orden = DATEADD(second, DATEDIFF(second, @Orden, ISNULL(@Registro, @Ahora)), @Base),
        Duro_Despacho = DATEADD(second, DATEDIFF(second, ISNULL(@Registro, @Ahora), ISNULL(@Despacho, @Ahora)), @Base),
        Duro_Factura = DATEADD(second, DATEDIFF(second, ISNULL(@Despacho, @Ahora), ISNULL(@Factura, @Ahora)), @Base),
        Duro_Ruta = DATEADD(second, DATEDIFF(second, ISNULL(@Factura, @Ahora), ISNULL(@Ruta, @Ahora)), @Base),
        Estimado = ISNULL((SELECT T.Tiempo_Maximo FROM Exp_Tiempo T WHERE T.Emp_id = @Emp_Id AND T.Estatus_Id = Exp_Analisis_Tiempos_Por_Orden_PAR.Estatus), @Base),
        Estimado_Cambio = ISNULL((SELECT T.Tiempo_Cambio FROM Exp_Tiempo T WHERE T.Emp_id = @Emp_Id AND T.Estatus_Id = Exp_Analisis_Tiempos_Por_Orden_PAR.Estatus), @Base)
    WHERE Emp_Id = @Emp_Id AND CC_id = @CC_Id AND Orden_Id = @Orden_Id
    INSERT INTO Exp_Analisis_Tiempos_Por_Orden_PAR (Emp_Id, CC_id, Suc_Id, Orden_Id, Estatus, Orden_Lista, Suc_Nombre, Entro, Salio, Duro,
        Orden, Despacho, Factura, Ruta, Terminada, Duro_Orden, Duro_Despacho, Duro_Factura, Duro_Ruta, Estimado, Estimado_Cambio)
    SELECT @Emp_Id, @CC_Id, ISNULL(@Suc_Id, 0), @Orden_Id, 'Totales', 6, @Suc_Nombre, @Orden, ISNULL(@Terminada, @Ahora),
           DATEADD(second, DATEDIFF(second, @Orden, ISNULL(@Terminada, @Ahora)), @Base),
           MAX(Orden), MAX(Despacho), MAX(Factura), MAX(Ruta), MAX(Terminada), MAX(Duro_Orden), MAX(Duro_Despacho), MAX(Duro_Factura), MAX(Duro_Ruta),
           DATEADD(second, SUM(DATEDIFF(second, @Base, Estimado)), @Base),
           DATEADD(second, SUM(DATEDIFF(second, @Base, Estimado_Cambio)), @Base)
    FROM Exp_Analisis_Tiempos_Por_Orden_PAR
    WHERE Emp_Id = @Emp_Id AND CC_id = @CC_Id AND Orden_Id = @Orden_Id
    UPDATE Exp_Analisis_Tiempos_Por_Orden_PAR
    SET Diferencia = DATEADD(second, DATEDIFF(second, Estimado, Duro), @Base),
        Retraso = CASE WHEN Estimado > @Base AND Duro > Estimado THEN 'SI' ELSE 'NO' END,
        Estado = CASE WHEN Estimado > @Base AND Duro > Estimado THEN 'Atrasada'
                      WHEN Estimado_Cambio > @Base AND Duro > Estimado_Cambio THEN 'Alerta' ELSE 'A tiempo' END
    WHERE Emp_Id = @Emp_Id AND CC_id = @CC_Id AND Orden_Id = @Orden_Id
    INSERT INTO Exp_Analisis_Tiempos_PAR (Emp_Id, CC_id, Orden_Id, Suc_Id, Estatus, Ruta, Terminada, Duro, Estimado, Estimado_Cambio,
        Estado, Duro_Orden, Duro_Despacho, Duro_Factura, Duro_Ruta)
    SELECT @Emp_Id, @CC_Id, @Orden_Id, ISNULL(@Suc_Id, 0), 'Totales', Ruta, Terminada, Duro, Estimado, Estimado_Cambio,
           CASE WHEN @Terminada IS NULL THEN 'En proceso' ELSE 'Terminada' END, Duro_Orden, Duro_Despacho, Duro_Factura, Duro_Ruta
    FROM Exp_Analisis_Tiempos_Por_Orden_PAR
    WHERE Emp_Id = @Emp_Id AND CC_id = @CC_Id AND Orden_Id = @Orden_Id AND Estatus = 'Totales'
END
GO

-- TExpOrden (e-commerce order): the lines of the order (Exp_Detalle_Pedido_Eco) with the store of the
-- delivery zone that supplies each one: the billing store when it has the quantity free, else the
-- zone's stores in their zone order; 0 when none has it.
CREATE PROCEDURE dbo.Exp_Distribucion_Pedido_Sucursales @Emp_Id int, @Suc_Id int, @NumeroOrden bigint, @CC_Id int, @Zona_Id int,
    @Cadena_Id int, @Suc_Factura int
AS
BEGIN
    SET NOCOUNT ON;
    SELECT CAST(ISNULL((SELECT TOP 1 Z.Suc_id FROM Exp_Sucursal_x_Zona Z
               LEFT JOIN Sucursal S ON S.Emp_Id = Z.Emp_Id AND S.Suc_Id = Z.Suc_id
               WHERE Z.Emp_Id = @Emp_Id AND Z.CC_id = @CC_Id AND Z.Zona_id = @Zona_Id
                 AND (SELECT ISNULL(SUM(ISNULL(B.AxB_Existencia, 0) - ISNULL(B.AxB_Comprometido, 0)), 0) FROM Articulo_x_Bodega B
                      WHERE B.Emp_Id = Z.Emp_Id AND B.Suc_Id = Z.Suc_id AND B.Articulo_Id = D.Articulo_Id) >= D.Detalle_Pedido
               ORDER BY CASE WHEN Z.Suc_id = @Suc_Factura THEN 0 WHEN S.Cadena_Id = @Cadena_Id THEN 1 ELSE 2 END,
                        Z.Suc_Zona_Orden, Z.Suc_id), 0) AS smallint) AS Suc_id,
           D.Articulo_Id, CAST(D.Detalle_Pedido AS decimal(18,4)) AS Cantidad, CAST(D.Detalle_Precio_Unit AS decimal(18,4)) AS Precio_Unitario
    FROM Exp_Detalle_Pedido_Eco D
    WHERE D.Emp_Id = @Emp_Id AND D.Suc_Id = @Suc_Id AND D.NumeroOrden = @NumeroOrden
END
GO
