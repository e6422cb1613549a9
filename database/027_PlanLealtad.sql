-- PlanLealtad tables (027_WELVAVEXPlanLealtad), read from the columns the code inserts, updates and selects.
-- SQL Server script; one statement per batch.
-- Monedero_Tarjeta_X_Laboratorio: the laboratories of a wallet card (TMonederoTarjetaXLaboratorio).
CREATE TABLE Monedero_Tarjeta_X_Laboratorio (
    Emp_Id int NOT NULL,
    MonederoTarj_Id varchar(30) NOT NULL,
    Laboratorio_Id int NOT NULL,
    MTXL_Tarjeta varchar(30) NULL,
    MTXL_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, MonederoTarj_Id, Laboratorio_Id)
)
GO
-- Counters and functions
-- The template rows of a mail type (TGeneral.HTML_Correo_*).
CREATE FUNCTION dbo.ufn_EsquemaEmail(@Email_Tipo int) RETURNS TABLE AS RETURN (
    SELECT Email_Seccion, Email_Posicion, CAST(Email_Html AS varchar(max)) AS Email_Html,
           CAST(Email_Etiquetas AS varchar(500)) AS Email_Etiquetas, Email_Cambiar_Posicion
    FROM EsquemaEmail WHERE Email_Tipo = @Email_Tipo
)
GO


-- TSocioFrecuenteFavoritos.vb:119
CREATE TABLE Socio_Frecuente_Favorito (
    Emp_Id int NULL,
    Socio_Id int NULL,
    Servicio_Id int NULL,
    Favorito_Referencia varchar(255) NULL,
    Favorito_Mes int NULL,
    Favorito_Dia int NULL,
    Favorito_Fec_Actualizacion datetime NULL
)
GO

-- TUbicacion_PL.vb:302
CREATE TABLE Ubicacion (
    Ubicacion_Id int NULL,
    Ubicacion_Nombre varchar(255) NULL
)
GO
