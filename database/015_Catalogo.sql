-- Tables of the Catalogo services (007 WCFCatalogo, WCFCatalogoAux over 015 TCatalogo and TBancos, which use
-- the 011 classes), read from the classes' Insert/Modify/ListKey/Record_Load. PV_Alerta: TPVAlerta.Insert reads
-- IDENT_CURRENT('PV_Alerta').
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
    Impuesto_Aplica_Compra bit NULL
)
GO
