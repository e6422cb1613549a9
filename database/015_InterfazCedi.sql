-- Tables of the CEDI interface service (015 TInterfazCedi, 023 TBitacoraInterfaz / TCediInterfazMasiva).
CREATE TABLE CEDI_Interfaz_Bitacora (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NOT NULL,
    Documento_Tipo varchar(10) NULL,
    Documento_Id int NULL,
    Documento_Referencia varchar(50) NULL,
    Descripcion varchar(500) NULL,
    Estado varchar(2) NULL,
    Fecha_Actualiza datetime NULL,
    Usuario_Actualiza int NULL
)
GO
CREATE TABLE Parametro_Sucursal (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Parametro_Nombre varchar(100) NOT NULL,
    Parametro_Valor varchar(500) NULL,
    Parametro_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Parametro_Nombre)
)
GO
CREATE TABLE CEDI_Interfaz_Cola_Envio (
    Cola_Id int NOT NULL PRIMARY KEY,
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    CEDI_Id int NULL,
    Bodega_Id int NULL,
    Documento_Id int NULL,
    Documento_Tipo varchar(10) NULL,
    Cola_Fecha datetime NULL,
    Cola_Intentos_Envio int NULL,
    Cola_Msg_Error varchar(1000) NULL
)
GO
CREATE TABLE CEDI_Interfaz_Cola_Envio_Hist (
    Cola_Id int NULL,
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Bodega_Id int NULL,
    Documento_Id int NULL,
    Documento_Tipo varchar(10) NULL,
    Cola_Fecha_Ingreso datetime NULL,
    Cola_Fecha_Envio datetime NULL
)
GO
