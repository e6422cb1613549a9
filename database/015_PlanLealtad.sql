-- Loyalty plan service (015 TPlanLealtad, 027 TSocioFrecuente, TMonederoTarjetaPlanLealtad,
-- TMonederoPlanLealtad, TFiltro1, TListaFiltro, TEsquemaEmailUso), read from the columns the code
-- inserts, updates and selects. SQL Server script; one statement per batch.
CREATE TABLE Socio_Frecuente (
    Socio_Id bigint NOT NULL PRIMARY KEY,
    Socio_Nombre varchar(150) NULL,
    Socio_Correo varchar(150) NULL,
    Socio_Password varchar(100) NULL,
    Socio_Telefono varchar(30) NULL,
    Socio_Fecha_Nacimiento datetime NULL,
    Socio_Filtro1 int NULL,
    Socio_Filtro2 int NULL,
    Socio_Filtro3 int NULL,
    Socio_Filtro4 int NULL,
    Socio_Filtro5 int NULL,
    Socio_Estado varchar(1) NULL,
    Socio_Codigo_Activacion varchar(50) NULL,
    Socio_Fecha_Creacion datetime NULL,
    Socio_Fecha_Activacion datetime NULL,
    Socio_Fecha_Ult_Cambio_Clave datetime NULL,
    Socio_RedSocial bit NULL,
    Socio_RedSocial_Id varchar(100) NULL,
    Socio_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Socio_Frecuente_X_Tarjeta (
    Socio_Id bigint NOT NULL,
    MonederoTarj_Id varchar(30) NOT NULL,
    SXT_Defecto bit NULL,
    SXT_Usuario_Id int NULL,
    SXT_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Socio_Id, MonederoTarj_Id)
)
GO
CREATE TABLE Socio_Frecuente_Filtro1 (
    Filtro1_Id int NOT NULL PRIMARY KEY,
    Filtro1_Nombre varchar(100) NULL
)
GO
CREATE TABLE Socio_Frecuente_Filtro2 (
    Filtro2_Id int NOT NULL PRIMARY KEY,
    Filtro2_Nombre varchar(100) NULL
)
GO
CREATE TABLE Socio_Frecuente_Filtro3 (
    Filtro3_Id int NOT NULL PRIMARY KEY,
    Filtro3_Nombre varchar(100) NULL
)
GO
CREATE TABLE Socio_Frecuente_Filtro4 (
    Filtro4_Id int NOT NULL PRIMARY KEY,
    Filtro4_Nombre varchar(100) NULL
)
GO
CREATE TABLE Socio_Frecuente_Filtro5 (
    Filtro5_Id int NOT NULL PRIMARY KEY,
    Filtro5_Nombre varchar(100) NULL
)
GO
CREATE TABLE Monedero_Tarjetas (
    Emp_Id int NOT NULL,
    Monedero_Id int NOT NULL,
    MonederoTarj_Id varchar(30) NOT NULL PRIMARY KEY,
    MonederoTarj_Padre varchar(30) NULL,
    MonederoTarj_Nombre varchar(150) NULL,
    MonederoTarj_Saldo float NULL,
    MonederoTarj_Activa bit NULL,
    MonederoTarj_Bloqueada bit NULL,
    MonederoTarj_Ingreso datetime NULL,
    MonederoTarj_Activacion datetime NULL,
    MonederoTarj_UltCompra datetime NULL,
    MonederoTarj_Ult_Recarga datetime NULL,
    MonederoTarj_Categoria int NULL,
    MonederoTarj_Descripcion varchar(255) NULL,
    MonederoTarj_Usuario_Id int NULL,
    Monedero_Tarj_Fec_Actualizacion datetime NULL,
    MonederoTarj_Acumulado int NULL,
    MonederoTarj_Cancelado float NULL,
    MonederoTarj_Cliente_Id int NULL,
    MonederoTarj_Caja_Act varchar(255) NULL,
    MonederoTarj_Caja_Id int NULL,
    MonederoTarj_Mon_Compra float NULL,
    MonederoTarj_Suc_Act varchar(255) NULL,
    MonederoTarj_Suc_Id int NULL,
    MonederoTarj_Usuario_Act varchar(255) NULL,
    Monedero_Celular varchar(255) NULL,
    Monedero_Email varchar(255) NULL,
    Monedero_Fecha_Nacimiento datetime NULL,
    Monedero_Formato_Identificacion varchar(255) NULL,
    Monedero_Genero varchar(255) NULL,
    Monedero_Identificacion varchar(255) NULL,
    Monedero_Nivel1 varchar(255) NULL,
    Monedero_Nivel2 varchar(255) NULL,
    Monedero_Nivel3 varchar(255) NULL,
    Monedero_Nivel4 varchar(255) NULL,
    Monedero_Numero_Formulario varchar(255) NULL,
    Monedero_Primer_Apellido varchar(255) NULL,
    Monedero_Primer_Nombre varchar(255) NULL,
    Monedero_Segundo_Apellido varchar(255) NULL,
    Monedero_Segundo_Nombre varchar(255) NULL,
    Monedero_Tarj_Fec_Inactivacion datetime NULL,
    Monedero_Telefono varchar(255) NULL,
    Monedero_Acum_Sig_Compra float NULL,
    Monedero_Desde datetime NULL,
    Monedero_Estado varchar(255) NULL,
    Monedero_Limite_Uso float NULL
)
GO
CREATE TABLE Monedero_Tarjetas_Mov (
    Consecutivo bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Emp_Id int NOT NULL,
    Monedero_Id int NULL,
    MonederoTarj_Id varchar(30) NOT NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Factura_Id bigint NULL,
    Mov_Referencia varchar(100) NULL,
    Mov_Fecha datetime NULL,
    Mov_Inicial float NULL,
    Mov_Acumula float NULL,
    Mov_Cancela float NULL,
    Mov_Final float NULL,
    Mov_Origen varchar(3) NULL,
    Usuario_Id int NULL,
    Factura_Fecha datetime NULL,
    TipoDoc_Id int NULL
)
GO
CREATE TABLE Esquema_Email_Uso (
    Email_Tipo int NOT NULL PRIMARY KEY,
    Email_Clasificacion varchar(50) NULL,
    Email_Nombre varchar(150) NULL,
    Email_Uso varchar(255) NULL,
    Email_Fecha_Actualizacion datetime NULL
)
GO
ALTER TABLE Monedero_Plan ADD Monedero_Tipo int NULL DEFAULT 1
GO
ALTER TABLE Monedero_Plan ADD Monedero_Dias_Vigencia int NULL
GO
ALTER TABLE Monedero_Plan ADD Monedero_Permite_Recarga bit NULL
GO
ALTER TABLE Monedero_Plan ADD Monedero_Permite_Acumular bit NULL
GO
ALTER TABLE Monedero_Plan ADD Monedero_Usuario_Id int NULL
GO
