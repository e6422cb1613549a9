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
-- Counters and functions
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
-- 004_WELVAVEXSeguridad/src/TSegMenuOpcionesXPerfil.cs:38
CREATE TABLE Seg_MenuOpciones (
    Opcion_Nombre varchar(255) NULL,
    Opcion_Imagen varchar(255) NULL,
    Opcion_Validar bit NULL,
    Consecutivo int NULL,
    Modulo_Id int NULL,
    Menu_Id int NULL,
    Opcion_Id int NULL
)
GO

-- Seg_Heredar_Permisos_Rol: the role's menu and option grants go to every role below it (Rol_Padre
-- chain), each one getting what it lacks (TSegMenu/TSegMenuOpciones after saving a role's grants).
CREATE PROCEDURE dbo.Seg_Heredar_Permisos_Rol @Rol_Id int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Hijo int = 0
    DECLARE @Padre int
    DECLARE @Pasos int
    WHILE EXISTS (SELECT 1 FROM Seg_Rol WHERE Rol_Id > @Hijo)
    BEGIN
        SELECT @Hijo = MIN(Rol_Id) FROM Seg_Rol WHERE Rol_Id > @Hijo
        SELECT @Padre = Rol_Padre FROM Seg_Rol WHERE Rol_Id = @Hijo
        SET @Pasos = 0
        WHILE @Padre IS NOT NULL AND @Padre <> @Rol_Id AND @Padre <> 0 AND @Pasos < 50
        BEGIN
            SELECT @Padre = Rol_Padre FROM Seg_Rol WHERE Rol_Id = @Padre
            SET @Pasos = @Pasos + 1
        END
        IF @Padre = @Rol_Id AND @Hijo <> @Rol_Id
        BEGIN
            INSERT INTO Seg_Menu_x_Rol (Modulo_Id, Menu_Id, Rol_Id, MxR_Fec_Actualizacion)
            SELECT A.Modulo_Id, A.Menu_Id, @Hijo, GETDATE() FROM Seg_Menu_x_Rol A
            WHERE A.Rol_Id = @Rol_Id AND NOT EXISTS (SELECT 1 FROM Seg_Menu_x_Rol B
                WHERE B.Rol_Id = @Hijo AND B.Modulo_Id = A.Modulo_Id AND B.Menu_Id = A.Menu_Id)
            INSERT INTO Seg_Menu_Opciones_x_Rol (Modulo_Id, Menu_Id, Opcion_Id, Rol_Id, MOxR_Fec_Actualizacion)
            SELECT A.Modulo_Id, A.Menu_Id, A.Opcion_Id, @Hijo, GETDATE() FROM Seg_Menu_Opciones_x_Rol A
            WHERE A.Rol_Id = @Rol_Id AND NOT EXISTS (SELECT 1 FROM Seg_Menu_Opciones_x_Rol B
                WHERE B.Rol_Id = @Hijo AND B.Modulo_Id = A.Modulo_Id AND B.Menu_Id = A.Menu_Id AND B.Opcion_Id = A.Opcion_Id)
        END
    END
END
GO
-- P_Actualiza_Seg_Menu_Opciones_x_Usuario (TSegUsuarioXRol.Insert/Remove): INSERTAR joins the user to
-- the role and gives the user the role's menus and options; BORRARXUSUARIO takes the user out of the
-- role with the menus and options no other role of the user grants. Module/menu/option 0 = all.
CREATE PROCEDURE dbo.P_Actualiza_Seg_Menu_Opciones_x_Usuario @Usuario_Id int, @Rol_Id int, @Modulo_Id int = 0,
    @Menu_Id int = 0, @Opcion_Id int = 0, @Accion varchar(50) = 'INSERTAR' AS
BEGIN
    SET NOCOUNT ON;
    IF UPPER(@Accion) = 'INSERTAR'
    BEGIN
        IF NOT EXISTS (SELECT 1 FROM Seg_Usuario_x_Rol WHERE Usuario_Id = @Usuario_Id AND Rol_Id = @Rol_Id)
            INSERT INTO Seg_Usuario_x_Rol (Usuario_Id, Rol_Id, Fec_Actualizacion) VALUES (@Usuario_Id, @Rol_Id, GETDATE())
        INSERT INTO Seg_Menu_x_Usuario (Modulo_Id, Menu_Id, Usuario_Id, Rol_Id, MxU_Fec_Actualizacion)
        SELECT A.Modulo_Id, A.Menu_Id, @Usuario_Id, @Rol_Id, GETDATE() FROM Seg_Menu_x_Rol A
        WHERE A.Rol_Id = @Rol_Id AND (@Modulo_Id = 0 OR A.Modulo_Id = @Modulo_Id) AND (@Menu_Id = 0 OR A.Menu_Id = @Menu_Id)
          AND NOT EXISTS (SELECT 1 FROM Seg_Menu_x_Usuario B WHERE B.Usuario_Id = @Usuario_Id
              AND B.Modulo_Id = A.Modulo_Id AND B.Menu_Id = A.Menu_Id)
        INSERT INTO Seg_Menu_Opciones_x_Usuario (Modulo_Id, Menu_Id, Opcion_Id, Usuario_Id, Opcion_Fec_Actualizacion)
        SELECT A.Modulo_Id, A.Menu_Id, A.Opcion_Id, @Usuario_Id, GETDATE() FROM Seg_Menu_Opciones_x_Rol A
        WHERE A.Rol_Id = @Rol_Id AND (@Modulo_Id = 0 OR A.Modulo_Id = @Modulo_Id) AND (@Menu_Id = 0 OR A.Menu_Id = @Menu_Id)
          AND (@Opcion_Id = 0 OR A.Opcion_Id = @Opcion_Id)
          AND NOT EXISTS (SELECT 1 FROM Seg_Menu_Opciones_x_Usuario B WHERE B.Usuario_Id = @Usuario_Id
              AND B.Modulo_Id = A.Modulo_Id AND B.Menu_Id = A.Menu_Id AND B.Opcion_Id = A.Opcion_Id)
    END
    IF UPPER(@Accion) = 'BORRARXUSUARIO'
    BEGIN
        DELETE FROM Seg_Usuario_x_Rol WHERE Usuario_Id = @Usuario_Id AND Rol_Id = @Rol_Id
        DELETE FROM Seg_Menu_x_Usuario WHERE Usuario_Id = @Usuario_Id
          AND (@Modulo_Id = 0 OR Modulo_Id = @Modulo_Id) AND (@Menu_Id = 0 OR Menu_Id = @Menu_Id)
          AND EXISTS (SELECT 1 FROM Seg_Menu_x_Rol A WHERE A.Rol_Id = @Rol_Id
              AND A.Modulo_Id = Seg_Menu_x_Usuario.Modulo_Id AND A.Menu_Id = Seg_Menu_x_Usuario.Menu_Id)
          AND NOT EXISTS (SELECT 1 FROM Seg_Menu_x_Rol A INNER JOIN Seg_Usuario_x_Rol R ON R.Rol_Id = A.Rol_Id
              WHERE R.Usuario_Id = @Usuario_Id AND A.Modulo_Id = Seg_Menu_x_Usuario.Modulo_Id AND A.Menu_Id = Seg_Menu_x_Usuario.Menu_Id)
        DELETE FROM Seg_Menu_Opciones_x_Usuario WHERE Usuario_Id = @Usuario_Id
          AND (@Modulo_Id = 0 OR Modulo_Id = @Modulo_Id) AND (@Menu_Id = 0 OR Menu_Id = @Menu_Id)
          AND (@Opcion_Id = 0 OR Opcion_Id = @Opcion_Id)
          AND EXISTS (SELECT 1 FROM Seg_Menu_Opciones_x_Rol A WHERE A.Rol_Id = @Rol_Id AND A.Modulo_Id = Seg_Menu_Opciones_x_Usuario.Modulo_Id
              AND A.Menu_Id = Seg_Menu_Opciones_x_Usuario.Menu_Id AND A.Opcion_Id = Seg_Menu_Opciones_x_Usuario.Opcion_Id)
          AND NOT EXISTS (SELECT 1 FROM Seg_Menu_Opciones_x_Rol A INNER JOIN Seg_Usuario_x_Rol R ON R.Rol_Id = A.Rol_Id
              WHERE R.Usuario_Id = @Usuario_Id AND A.Modulo_Id = Seg_Menu_Opciones_x_Usuario.Modulo_Id
              AND A.Menu_Id = Seg_Menu_Opciones_x_Usuario.Menu_Id AND A.Opcion_Id = Seg_Menu_Opciones_x_Usuario.Opcion_Id)
    END
END
GO
-- P_Hereda_Seg_Menu_Opciones (TSegMenuOpciones.Insert_Menu_Opciones_x_Rol_Heredado, HEREDAR): the users of
-- the role get the role's option grants of the module and lose those of the module no role of theirs grants.
CREATE PROCEDURE dbo.P_Hereda_Seg_Menu_Opciones @Usuario_Id int, @Rol_Id int, @Modulo_Id int,
    @Menu_Id int = 0, @Opcion_Id int = 0, @Accion varchar(50) = 'HEREDAR' AS
BEGIN
    SET NOCOUNT ON;
    IF UPPER(@Accion) = 'HEREDAR'
    BEGIN
        DELETE FROM Seg_Menu_Opciones_x_Usuario WHERE Modulo_Id = @Modulo_Id
          AND (@Usuario_Id = 0 OR Usuario_Id = @Usuario_Id)
          AND EXISTS (SELECT 1 FROM Seg_Usuario_x_Rol R WHERE R.Rol_Id = @Rol_Id AND R.Usuario_Id = Seg_Menu_Opciones_x_Usuario.Usuario_Id)
          AND NOT EXISTS (SELECT 1 FROM Seg_Menu_Opciones_x_Rol A INNER JOIN Seg_Usuario_x_Rol R ON R.Rol_Id = A.Rol_Id
              WHERE R.Usuario_Id = Seg_Menu_Opciones_x_Usuario.Usuario_Id AND A.Modulo_Id = Seg_Menu_Opciones_x_Usuario.Modulo_Id
              AND A.Menu_Id = Seg_Menu_Opciones_x_Usuario.Menu_Id AND A.Opcion_Id = Seg_Menu_Opciones_x_Usuario.Opcion_Id)
        INSERT INTO Seg_Menu_Opciones_x_Usuario (Modulo_Id, Menu_Id, Opcion_Id, Usuario_Id, Opcion_Fec_Actualizacion)
        SELECT A.Modulo_Id, A.Menu_Id, A.Opcion_Id, R.Usuario_Id, GETDATE()
        FROM Seg_Menu_Opciones_x_Rol A INNER JOIN Seg_Usuario_x_Rol R ON R.Rol_Id = A.Rol_Id
        WHERE A.Rol_Id = @Rol_Id AND A.Modulo_Id = @Modulo_Id AND (@Usuario_Id = 0 OR R.Usuario_Id = @Usuario_Id)
          AND NOT EXISTS (SELECT 1 FROM Seg_Menu_Opciones_x_Usuario B WHERE B.Usuario_Id = R.Usuario_Id
              AND B.Modulo_Id = A.Modulo_Id AND B.Menu_Id = A.Menu_Id AND B.Opcion_Id = A.Opcion_Id)
    END
END
GO
-- Lista_Usuario_x_Rol_Multiple (TSegUsuario.Lista_x_Roles): as TSegUsuario.Lista, the users of the roles
-- whose parent is not @Rol_Padre and whose level is at least @Nivel_Padre, through every role a user has.
CREATE PROCEDURE dbo.Lista_Usuario_x_Rol_Multiple @Rol_Padre int, @Nivel_Padre int AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Rol_Id, A.Rol_Nombre, B.Usuario_Id, B.Usuario_Nombre, B.Usuario_Email, B.Usuario_Login,
        B.Usuario_Corporativo, ISNULL(C.Horario_Id, 0) AS Horario_Id, B.Usuario_Expira, B.Usuario_Cuenta_Bloqueada,
        B.Usuario_Forzar_Politica_Pw, B.Usuario_Puede_Cambiar_Pw, B.Usuario_Cambiar_Pw_Siguiente_Ingreso,
        B.Usuario_Cuenta_Deshabilitada
    FROM Seg_Rol A
    INNER JOIN Seg_Usuario_x_Rol R ON R.Rol_Id = A.Rol_Id
    INNER JOIN Seg_Usuario B ON B.Usuario_Id = R.Usuario_Id
    LEFT JOIN Seg_Horario_x_Usuario C ON C.Usuario_Id = B.Usuario_Id
    WHERE ISNULL(A.Rol_Padre, 0) <> @Rol_Padre AND ISNULL(A.Rol_Nivel, 0) >= @Nivel_Padre
    ORDER BY A.Rol_Padre, A.Rol_Id, B.Usuario_Id
END
GO
-- Seg_Actualiza_Localizaciones_Rol_Usuario (TSegRol.ActualizarLocalizaciones_Rol_Usuario): the locations of a
-- role go to its users (@Rol_Id <> 0), or a user gets those of the roles they hold (@Usuario_Id <> 0):
-- screen 1 (FAS) companies and chains, screen 2 branches; each user gets what they lack.
CREATE PROCEDURE dbo.Seg_Actualiza_Localizaciones_Rol_Usuario @Tipo_Registro int, @Tipo_Pantalla int,
    @Rol_Id int, @Usuario_Id int AS
BEGIN
    SET NOCOUNT ON;
    IF @Tipo_Pantalla = 1
    BEGIN
        INSERT INTO Seg_Empresa_x_Usuario (Emp_Id, Usuario_Id, ExU_Fec_Actualizacion)
        SELECT DISTINCT A.Emp_Id, R.Usuario_Id, GETDATE() FROM Seg_Empresa_x_Rol A INNER JOIN Seg_Usuario_x_Rol R ON R.Rol_Id = A.Rol_Id
        WHERE (A.Rol_Id = @Rol_Id OR (@Rol_Id = 0 AND R.Usuario_Id = @Usuario_Id))
          AND NOT EXISTS (SELECT 1 FROM Seg_Empresa_x_Usuario B WHERE B.Usuario_Id = R.Usuario_Id AND B.Emp_Id = A.Emp_Id)
        INSERT INTO Seg_Cadena_x_Usuario (Emp_Id, Cadena_Id, Usuario_Id, CxU_Fec_Actualizacion)
        SELECT DISTINCT A.Emp_Id, A.Cadena_Id, R.Usuario_Id, GETDATE() FROM Seg_Cadena_x_Rol A INNER JOIN Seg_Usuario_x_Rol R ON R.Rol_Id = A.Rol_Id
        WHERE (A.Rol_Id = @Rol_Id OR (@Rol_Id = 0 AND R.Usuario_Id = @Usuario_Id))
          AND NOT EXISTS (SELECT 1 FROM Seg_Cadena_x_Usuario B WHERE B.Usuario_Id = R.Usuario_Id AND B.Emp_Id = A.Emp_Id
              AND B.Cadena_Id = A.Cadena_Id)
    END
    ELSE
    BEGIN
        INSERT INTO Seg_Sucursal_x_Usuario (Emp_Id, Suc_Id, Usuario_Id, SxU_Fec_Actualizacion)
        SELECT DISTINCT A.Emp_Id, A.Suc_Id, R.Usuario_Id, GETDATE() FROM Seg_Sucursal_x_Rol A INNER JOIN Seg_Usuario_x_Rol R ON R.Rol_Id = A.Rol_Id
        WHERE (A.Rol_Id = @Rol_Id OR (@Rol_Id = 0 AND R.Usuario_Id = @Usuario_Id))
          AND NOT EXISTS (SELECT 1 FROM Seg_Sucursal_x_Usuario B WHERE B.Usuario_Id = R.Usuario_Id AND B.Emp_Id = A.Emp_Id
              AND B.Suc_Id = A.Suc_Id)
    END
END
GO
