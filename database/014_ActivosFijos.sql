-- Part 014 (ControlBusiness), fixed assets: the tables of TActivos (WELVAVEX.ActivosFijos).
-- Names from TActivos' own comments ("tabla Activos", "Contratos", ...); columns from the 002 records.
-- Activos: the fixed assets (TActivosFijo, record TREG_Contratos_Detalle).
CREATE TABLE Activos (
    Num_Activo int NOT NULL,
    Num_Anterior varchar(255) NULL,
    id_empresa int NOT NULL,
    id_clase int NULL,
    Descripcion_clase varchar(255) NULL,
    id_tipo int NULL,
    Descripcion_tipo varchar(255) NULL,
    id_sub_tipo int NULL,
    Descripcion_subtipo varchar(255) NULL,
    Descripcion varchar(255) NULL,
    id_departamento int NULL,
    Descripcion_departamento varchar(255) NULL,
    Deprecia bit NULL,
    Tipo_Deprecia int NULL,
    Tiempo_Deprecia int NULL,
    Tiempo_Restante int NULL,
    Valor_Rescate float NULL,
    Marca varchar(255) NULL,
    Modelo varchar(255) NULL,
    Serie varchar(255) NULL,
    icono int NULL,
    Num_Factura varchar(255) NULL,
    tipo_pago int NULL,
    fecha_compra datetime NULL,
    Fecha_Venc_Pago datetime NULL,
    fecha_ini_dep datetime NULL,
    fecha_ult_dep datetime NULL,
    fecha_ult_reva datetime NULL,
    Fecha_Vent_Liq datetime NULL,
    moneda int NULL,
    val_compra_moneda float NULL,
    valor_compra float NULL,
    valor_actual float NULL,
    Valor_Vent_Liq float NULL,
    Dep_Acumulada float NULL,
    Dep_Mensual float NULL,
    estado varchar(255) NULL,
    observacion varchar(255) NULL,
    Id_prov_ctaBanc int NULL,
    id_proveedor int NULL,
    proveedor varchar(255) NULL,
    id_responsable int NULL,
    responsable varchar(255) NULL,
    Responsable_ant varchar(255) NULL,
    Enviado_Interfaz bit NULL,
    Quien_Creo varchar(255) NULL,
    Fecha_Creo datetime NULL,
    Quien_Modifico varchar(255) NULL,
    Fecha_Modifico datetime NULL,
    FechaCierre datetime NULL,
    AsientoConta int NULL,
    Usuario_Modifica varchar(255) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Orden_id int NULL,
    Contrato_id int NULL,
    Contrato_tipo varchar(255) NULL,
    id_area int NULL,
    Descripcion_area varchar(255) NULL,
    Detalle_id int NULL,
    PRIMARY KEY (id_empresa, Num_Activo)
)
GO
-- Contratos_Detalle: the assets of a lease contract (TContratoDetalle).
CREATE TABLE Contratos_Detalle (
    Num_Activo int NULL,
    Num_Anterior varchar(255) NULL,
    id_empresa int NOT NULL,
    id_clase int NULL,
    Descripcion_clase varchar(255) NULL,
    id_tipo int NULL,
    Descripcion_tipo varchar(255) NULL,
    id_sub_tipo int NULL,
    Descripcion_subtipo varchar(255) NULL,
    Descripcion varchar(255) NULL,
    id_departamento int NULL,
    Descripcion_departamento varchar(255) NULL,
    Deprecia bit NULL,
    Tipo_Deprecia int NULL,
    Tiempo_Deprecia int NULL,
    Tiempo_Restante int NULL,
    Valor_Rescate float NULL,
    Marca varchar(255) NULL,
    Modelo varchar(255) NULL,
    Serie varchar(255) NULL,
    icono int NULL,
    Num_Factura varchar(255) NULL,
    tipo_pago int NULL,
    fecha_compra datetime NULL,
    Fecha_Venc_Pago datetime NULL,
    fecha_ini_dep datetime NULL,
    fecha_ult_dep datetime NULL,
    fecha_ult_reva datetime NULL,
    Fecha_Vent_Liq datetime NULL,
    moneda int NULL,
    val_compra_moneda float NULL,
    valor_compra float NULL,
    valor_actual float NULL,
    Valor_Vent_Liq float NULL,
    Dep_Acumulada float NULL,
    Dep_Mensual float NULL,
    estado varchar(255) NULL,
    observacion varchar(255) NULL,
    Id_prov_ctaBanc int NULL,
    id_proveedor int NULL,
    proveedor varchar(255) NULL,
    id_responsable int NULL,
    responsable varchar(255) NULL,
    Responsable_ant varchar(255) NULL,
    Enviado_Interfaz bit NULL,
    Quien_Creo varchar(255) NULL,
    Fecha_Creo datetime NULL,
    Quien_Modifico varchar(255) NULL,
    Fecha_Modifico datetime NULL,
    FechaCierre datetime NULL,
    AsientoConta int NULL,
    Usuario_Modifica varchar(255) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Orden_id int NULL,
    Contrato_id int NOT NULL,
    Contrato_tipo varchar(255) NULL,
    id_area int NULL,
    Descripcion_area varchar(255) NULL,
    Detalle_id int NOT NULL,
    PRIMARY KEY (id_empresa, Contrato_id, Detalle_id)
)
GO
-- Contratos: the lease contracts (TContrato, record TREG_Contratos).
CREATE TABLE Contratos (
    Empresa int NOT NULL,
    Contrato_id int NOT NULL,
    Numero_Contrato varchar(255) NULL,
    Tipo varchar(255) NULL,
    Estado_Contrato varchar(255) NULL,
    Fecha_contrato datetime NULL,
    Fecha_vencimiento datetime NULL,
    Monto_Contrato decimal(18,4) NULL,
    Valor_residual decimal(18,4) NULL,
    Observacion varchar(255) NULL,
    Descripcion varchar(255) NULL,
    Ubicacion varchar(255) NULL,
    Usuario_crea varchar(255) NULL,
    Usuario_modifica varchar(255) NULL,
    Responsable_empleado int NULL,
    Responsable_Nombre varchar(255) NULL,
    Arrendante_Nombre varchar(255) NULL,
    Arrendante_ID int NULL,
    Moneda int NULL,
    MonedaSimbolo varchar(255) NULL,
    PRIMARY KEY (Empresa, Contrato_id)
)
GO
-- Contratos_Archivos: the stored files of a contract and its assets (TContratoArchivos).
CREATE TABLE Contratos_Archivos (
    Empresa int NOT NULL,
    Contrato_id int NOT NULL,
    Activo_id int NULL,
    URL_Imagen varchar(500) NOT NULL,
    Usuario_crea varchar(255) NULL,
    Usuario_modifica varchar(255) NULL,
    PRIMARY KEY (Empresa, Contrato_id, URL_Imagen)
)
GO
-- AF_Cierre: the monthly closings of fixed assets (TAFCierre, record TRegAFCierre).
CREATE TABLE AF_Cierre (
    Empresa int NOT NULL,
    Ano int NOT NULL,
    Mes int NOT NULL,
    Usuario varchar(255) NULL,
    Usuario_Modifica varchar(255) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    PRIMARY KEY (Empresa, Ano, Mes)
)
GO
CREATE TABLE Clases (
    id_empresa int NOT NULL,
    id_clase int NOT NULL,
    des_clase varchar(255) NULL,
    PRIMARY KEY (id_empresa, id_clase)
)
GO
CREATE TABLE Tipos (
    Id_Empresa int NOT NULL,
    Id_Tipo int NOT NULL,
    Id_Clase int NULL,
    Des_tipo varchar(255) NULL,
    PRIMARY KEY (Id_Empresa, Id_Tipo)
)
GO
CREATE TABLE Sub_Tipos (
    id_empresa int NOT NULL,
    id_sub_tipo int NOT NULL,
    id_tipo int NULL,
    des_subtipo varchar(255) NULL,
    PRIMARY KEY (id_empresa, id_sub_tipo)
)
GO
CREATE TABLE Responsable (
    Empresa int NOT NULL,
    Responsable_empleado int NOT NULL,
    Nombre varchar(255) NULL,
    Apellido1 varchar(255) NULL,
    Apellido2 varchar(255) NULL,
    Responsable_Nombre varchar(255) NULL,
    PRIMARY KEY (Empresa, Responsable_empleado)
)
GO
CREATE TABLE Empresas_Activos (
    Id int NOT NULL PRIMARY KEY,
    Nombre varchar(255) NULL,
    Cedula_juridica varchar(50) NULL,
    Telefono varchar(50) NULL,
    Direccion varchar(500) NULL,
    Email varchar(255) NULL,
    Comentario varchar(500) NULL
)
GO
