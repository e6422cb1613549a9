-- Express delivery-setup tables (019_WELVAVEXEXPRESS) read from the columns TTiempo,
-- TTipoReclamo, TColor and TSubzona_Entrega insert, update and select.
-- SQL Server script; one statement per batch.
CREATE TABLE Exp_Tiempo (
    Emp_id int NOT NULL,
    Estatus_Id char(1) NOT NULL,
    Tiempo_Nombre varchar(100) NULL,
    Tiempo_Maximo datetime NULL,
    Tiempo_Cambio datetime NULL,
    Tiempo_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, Estatus_Id)
)
GO
CREATE TABLE Exp_Tipo_Reclamo (
    Emp_id int NOT NULL,
    Tipo_id bigint NOT NULL,
    Tipo_Nombre varchar(100) NULL,
    Tipo_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_id, Tipo_id)
)
GO
CREATE TABLE Exp_Color (
    Emp_Id int NOT NULL,
    Color_Id int NOT NULL,
    Color_Nombre varchar(100) NULL,
    Color_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Color_Id)
)
GO
CREATE TABLE Exp_Subzona_Entrega (
    Emp_id int NOT NULL,
    Zona_id int NOT NULL,
    Subzona_id int NOT NULL,
    Subzona_Nombre varchar(100) NULL,
    PRIMARY KEY (Emp_id, Zona_id, Subzona_id)
)
GO
