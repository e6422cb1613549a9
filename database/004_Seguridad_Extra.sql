-- Tables the Seguridad jobs use that 001_Seguridad.sql does not hold.
-- PV_Bitacora_OnLine: the online log of each register (004 TPVBitacoraOnLine, TRegPVBitacoraOnLine).
CREATE TABLE PV_Bitacora_OnLine (
    Emp_id int NOT NULL,
    Suc_id int NOT NULL,
    Caja_id int NOT NULL,
    Usuario_id int NULL,
    Cierre_id bigint NULL,
    Cierre_Estado varchar(10) NULL,
    Bit_MacAddress varchar(50) NULL,
    Bit_IpAddress varchar(50) NULL,
    Bit_ComputerName varchar(100) NULL,
    Bit_Fecha datetime NULL,
    PRIMARY KEY (Emp_id, Suc_id, Caja_id)
)
GO
-- LDCODE, the two-factor app (004 TSegUsuario.17.vb): the user's PIN (EncriptarAES) and registered device.
ALTER TABLE Seg_Usuario ADD Usuario_PIN_DF varchar(255) NULL
GO
ALTER TABLE Seg_Usuario ADD Usuario_DF_Dispositivo varchar(100) NULL
GO
ALTER TABLE Seg_Usuario ADD Usuario_DF_Dispositivo_Nombre varchar(100) NULL
GO
ALTER TABLE Seg_Usuario ADD Usuario_DF_Dispositivo_OS varchar(50) NULL
GO
ALTER TABLE Seg_Usuario ADD Usuario_DF_Fecha_Autentica datetime NULL
GO
-- Seg_Codigo_Doble_Factor: the codes the app issues (DF_Id is the code), used once before DF_Fecha_Expira.
CREATE TABLE Seg_Codigo_Doble_Factor (
    DF_Id int NOT NULL,
    Usuario_Id int NOT NULL,
    DF_Fecha_Genera datetime NOT NULL,
    DF_Fecha_Expira datetime NOT NULL,
    DF_Usado bit NOT NULL,
    DF_Fecha_Uso datetime NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Usuario_Id_Solicita int NULL,
    Modulo_Id int NULL,
    Menu_Id int NULL,
    Opcion_Id int NULL,
    Tipo_Aprobacion_Uso int NULL,
    Documento_Id varchar(50) NULL
)
GO
-- Counters and functions (issue 33)
-- PL_Consecutivos: the counters of PL_Consecutivo (Nombre '', per Empresa, 0 when the caller passes none)
-- and PL_ConsecutivoWeb (per Empresa and name); Valor is the last number given.
CREATE TABLE PL_Consecutivos (
    Empresa int NOT NULL,
    Nombre varchar(50) NOT NULL,
    Valor int NOT NULL,
    PRIMARY KEY (Empresa, Nombre)
)
GO
CREATE PROCEDURE dbo.PL_Consecutivo @Empresa int = 0 AS
BEGIN
    SET NOCOUNT ON;
    UPDATE PL_Consecutivos SET Valor = Valor + 1 WHERE Empresa = @Empresa AND Nombre = ''
    IF @@ROWCOUNT = 0
        INSERT INTO PL_Consecutivos (Empresa, Nombre, Valor) VALUES (@Empresa, '', 1)
    SELECT Valor AS Consecutivo FROM PL_Consecutivos WHERE Empresa = @Empresa AND Nombre = ''
END
GO
-- The "Emp,Suc|Emp,Suc|" list TSegUsuario.SalvarLocalizaciones builds, as rows.
CREATE FUNCTION dbo.FN_Tabla_Sucursal(@Lista varchar(max)) RETURNS TABLE AS RETURN (
    SELECT CAST(LEFT(value, CHARINDEX(',', value) - 1) AS int) AS Emp_Id,
           CAST(SUBSTRING(value, CHARINDEX(',', value) + 1, 20) AS int) AS Suc_Id
    FROM STRING_SPLIT(@Lista, '|') WHERE value <> ''
)
GO
-- The companies and chains a role may be given: all with no parent role (0), else those of its parent;
-- Marcada: the role has the chain.
CREATE FUNCTION dbo.FN_Seg_EmpCad_x_Rol(@Rol_Padre int, @Rol_Id int) RETURNS TABLE AS RETURN (
    SELECT E.Emp_Id, CAST(E.Emp_Nombre AS varchar(100)) AS Emp_Nombre, C.Cadena_Id, CAST(C.Cadena_Nombre AS varchar(100)) AS Cadena_Nombre,
           CAST(CASE WHEN R.Rol_Id IS NULL THEN 0 ELSE 1 END AS bit) AS Marcada
    FROM Empresa E
    INNER JOIN Cadena C ON C.Emp_Id = E.Emp_Id
    LEFT JOIN Seg_Cadena_x_Rol R ON R.Emp_Id = C.Emp_Id AND R.Cadena_Id = C.Cadena_Id AND R.Rol_Id = @Rol_Id
    WHERE @Rol_Padre = 0 OR EXISTS (SELECT 1 FROM Seg_Cadena_x_Rol P
        WHERE P.Emp_Id = C.Emp_Id AND P.Cadena_Id = C.Cadena_Id AND P.Rol_Id = @Rol_Padre)
)
GO
-- The companies and chains of a user's role; Marcada: the user has the chain.
CREATE FUNCTION dbo.FN_Seg_EmpCad_x_Usuario(@Usuario_Id int) RETURNS TABLE AS RETURN (
    SELECT E.Emp_Id, CAST(E.Emp_Nombre AS varchar(100)) AS Emp_Nombre, C.Cadena_Id, CAST(C.Cadena_Nombre AS varchar(100)) AS Cadena_Nombre,
           CAST(CASE WHEN X.Usuario_Id IS NULL THEN 0 ELSE 1 END AS bit) AS Marcada
    FROM Seg_Usuario U
    INNER JOIN Seg_Cadena_x_Rol P ON P.Rol_Id = U.Rol_Id
    INNER JOIN Empresa E ON E.Emp_Id = P.Emp_Id
    INNER JOIN Cadena C ON C.Emp_Id = P.Emp_Id AND C.Cadena_Id = P.Cadena_Id
    LEFT JOIN Seg_Cadena_x_Usuario X ON X.Emp_Id = C.Emp_Id AND X.Cadena_Id = C.Cadena_Id AND X.Usuario_Id = U.Usuario_Id
    WHERE U.Usuario_Id = @Usuario_Id
)
GO
