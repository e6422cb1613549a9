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
