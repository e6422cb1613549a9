-- Seguridad tables (004_WELVAVEXSeguridad, 015 TSeguridad*, 003 TParametrosSeguridad, 011 TLicencia),
-- read from the columns the code selects, inserts and updates. SQL Server script; one statement per batch.
CREATE TABLE Seg_Usuario (
    Nivel1_id int NULL,
    Usuario_Id int NOT NULL PRIMARY KEY,
    Rol_Id int NULL,
    Usuario_Nombre varchar(100) NULL,
    Usuario_Login varchar(50) NULL,
    Usuario_Password varchar(255) NULL,
    Usuario_Password_AES bit NULL,
    Usuario_Email varchar(100) NULL,
    Usuario_Fecha_Exp_Pw datetime NULL,
    Usuario_Expira bit NULL,
    Usuario_Corporativo bit NULL,
    Usuario_Forzar_Politica_Pw bit NULL,
    Usuario_Puede_Cambiar_Pw bit NULL,
    Usuario_Cambiar_Pw_Siguiente_Ingreso bit NULL,
    Usuario_Cuenta_Deshabilitada bit NULL,
    Usuario_Cuenta_Bloqueada bit NULL,
    Usuario_Cuenta_Bloqueada_Hasta datetime NULL,
    Usuario_Muestra_Costos bit NULL,
    Usuario_Intento int NULL DEFAULT 0,
    Usuario_Huella1 text NULL,
    Usuario_Huella2 text NULL,
    Usuario_Huella1_Varbinary varbinary(max) NULL,
    Usuario_Huella2_Varbinary varbinary(max) NULL,
    Usuario_Registro_Huella_Obligatorio bit NULL,
    Usuario_Fec_Elimina_Huella datetime NULL DEFAULT '1900-01-01',
    Usuario_Id_Crea int NULL,
    Usuario_Id_Actualiza int NULL DEFAULT 0,
    Usuario_Id_Inhabilita int NULL DEFAULT 0,
    Usuario_Id_Elimina int NULL DEFAULT 0,
    Usuario_Fec_Creacion datetime NULL,
    Usuario_Fec_Actualizacion datetime NULL DEFAULT '1900-01-01',
    Usuario_Fec_Deshabilitado datetime NULL DEFAULT '1900-01-01',
    Usuario_Fec_Eliminado datetime NULL DEFAULT '1900-01-01',
    Usuario_Eliminado bit NULL DEFAULT 0,
    Consecutivo bigint IDENTITY(1,1) NOT NULL
)
GO
CREATE TABLE Seg_Conexiones (
    Consecutivo bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Token varchar(50) NULL,
    Usuario_ID int NULL,
    Desde datetime NULL,
    Hasta datetime NULL,
    Ultimo_Acceso datetime NULL
)
GO
CREATE TABLE Seg_Rol (
    Rol_Id int NOT NULL PRIMARY KEY,
    Rol_Nombre varchar(100) NULL,
    Rol_Padre int NULL,
    Rol_Nivel int NULL,
    Rol_Porc_Cambio_Precio float NULL,
    Rol_Ver_Todas_Sucursal_Rep bit NULL,
    Usuario_Id_Crea int NULL,
    Usuario_Id_Actualiza int NULL,
    Rol_Fec_Creacion datetime NULL,
    Rol_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Seg_Usuario_x_Rol (
    Usuario_Id int NOT NULL,
    Rol_Id int NOT NULL,
    Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Usuario_Id, Rol_Id)
)
GO
CREATE TABLE Seg_Modulo (
    Modulo_Id int NOT NULL PRIMARY KEY,
    Modulo_Nombre varchar(100) NULL,
    Modulo_Major int NULL,
    Modulo_Minor int NULL,
    Modulo_Release int NULL,
    Modulo_Build int NULL,
    Modulo_Versiones_Atras int NULL,
    Modulo_AssemblyName varchar(200) NULL,
    Modulo_Fec_Actualizacion datetime NULL,
    Modulo_Demo bit NULL,
    Modulo_Fecha_Demo datetime NULL
)
GO
CREATE TABLE Seg_Modulo_File (
    Modulo_Id int NOT NULL PRIMARY KEY,
    Modulo_Nombre varchar(100) NULL,
    Modulo_Major int NULL,
    Modulo_Minor int NULL,
    Modulo_Release int NULL,
    Modulo_Build int NULL,
    Modulo_Versiones_Atras int NULL,
    Modulo_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Seg_Modulo_File_Sucursal (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Modulo_Id int NOT NULL,
    Modulo_Nombre varchar(100) NULL,
    Modulo_Major int NULL,
    Modulo_Minor int NULL,
    Modulo_Release int NULL,
    Modulo_Build int NULL,
    Modulo_Versiones_Atras int NULL,
    Modulo_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Modulo_Id)
)
GO
CREATE TABLE Seg_Modulo_DatosActualizador_Sucursal (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Modulo_Id int NOT NULL,
    Url_Actualizador varchar(255) NULL,
    Forzar_Actualizacion bit NULL,
    Ftp bit NULL,
    Usuario varchar(100) NULL,
    Password varchar(255) NULL,
    Activo bit NULL,
    Modulo_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Modulo_Id)
)
GO
CREATE TABLE Seg_Version_Maquina_File (
    Modulo_id int NOT NULL,
    VerMaq_id varchar(100) NOT NULL,
    VerMaqFile_id varchar(255) NOT NULL,
    VerMaqFile_Version float NULL,
    VerMaqFile_Inicio datetime NULL,
    VerMaqFile_Corrido datetime NULL,
    VerMaqFile_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Modulo_id, VerMaq_id, VerMaqFile_id)
)
GO
CREATE TABLE Seg_Menu (
    Modulo_Id int NOT NULL,
    Menu_Id int NOT NULL,
    Menu_Padre int NULL,
    Menu_Posicion int NULL,
    Menu_Nombre varchar(100) NULL,
    Menu_Nombre_Corto varchar(50) NULL,
    Menu_Url varchar(255) NULL,
    Menu_Url_Busqueda varchar(255) NULL,
    Menu_Imagen varchar(255) NULL,
    Menu_Orden int NULL,
    Menu_Busqueda bit NULL,
    Menu_Filtro int NULL,
    Tabla_Id int NULL,
    Menu_Imagen_Grupo varchar(255) NULL,
    Menu_CSS varchar(100) NULL,
    Menu_Fec_Actualizacion datetime NULL,
    BD_Id int NULL,
    PRIMARY KEY (Modulo_Id, Menu_Id)
)
GO
CREATE TABLE Seg_Menu_Opciones (
    Modulo_Id int NOT NULL,
    Menu_Id int NOT NULL,
    Opcion_Id int NOT NULL,
    Opcion_Nombre varchar(100) NULL,
    Opcion_Url varchar(255) NULL,
    Opcion_Imagen varchar(255) NULL,
    Opcion_Validar bit NULL,
    Opcion_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Modulo_Id, Menu_Id, Opcion_Id)
)
GO
CREATE TABLE Seg_Menu_Favoritos (
    Modulo_Id int NOT NULL,
    Menu_Id int NOT NULL,
    Usuario_Id int NOT NULL,
    Menu_Grupo int NULL,
    Menu_Grupo_Nombre varchar(100) NULL,
    Menu_Nombre varchar(100) NULL,
    Menu_Url varchar(255) NULL,
    Menu_Imagen varchar(255) NULL,
    Menu_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Modulo_Id, Menu_Id, Usuario_Id)
)
GO
CREATE TABLE Seg_Menu_x_Rol (
    Modulo_Id int NOT NULL,
    Menu_Id int NOT NULL,
    Rol_Id int NOT NULL,
    MxR_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Modulo_Id, Menu_Id, Rol_Id)
)
GO
CREATE TABLE Seg_Menu_x_Usuario (
    Modulo_Id int NOT NULL,
    Menu_Id int NOT NULL,
    Usuario_Id int NOT NULL,
    Rol_Id int NULL,
    MxU_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Modulo_Id, Menu_Id, Usuario_Id)
)
GO
CREATE TABLE Seg_Menu_Opciones_x_Rol (
    Modulo_Id int NOT NULL,
    Menu_Id int NOT NULL,
    Opcion_Id int NOT NULL,
    Rol_Id int NOT NULL,
    MOxR_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Modulo_Id, Menu_Id, Opcion_Id, Rol_Id)
)
GO
CREATE TABLE Seg_Menu_Opciones_x_Usuario (
    Modulo_Id int NOT NULL,
    Menu_Id int NOT NULL,
    Opcion_Id int NOT NULL,
    Usuario_Id int NOT NULL,
    Opcion_Fec_Actualizacion datetime NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL,
    PRIMARY KEY (Modulo_Id, Menu_Id, Opcion_Id, Usuario_Id)
)
GO
CREATE TABLE Seg_Menu_Opciones_Permiso_x_Rol (
    Modulo_Id int NOT NULL,
    Menu_Id int NOT NULL,
    Opcion_Id int NOT NULL,
    Rol_Id int NOT NULL,
    TienePermiso bit NULL,
    PRIMARY KEY (Modulo_Id, Menu_Id, Opcion_Id, Rol_Id)
)
GO
CREATE TABLE Seg_Menu_Opciones_x_Usuario_Permiso (
    Consecutivo int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Modulo_Id int NULL,
    Menu_Id int NULL,
    Opcion_Id int NULL,
    Usuario_Id int NULL,
    Opcion_Documento_Llave varchar(100) NULL,
    Opcion_Documento_Referencia varchar(255) NULL,
    Opcion_Documento_Validar varchar(255) NULL,
    Usuario_Autoriza int NULL,
    Opcion_Fec_Solicita datetime NULL,
    Opcion_Fec_Autoriza datetime NULL,
    Opcion_Fec_Actualiza datetime NULL,
    Opcion_Estado varchar(10) NULL,
    Comentario varchar(500) NULL
)
GO
CREATE TABLE Seg_Menu_Opciones_x_Usuario_Temporal (
    Consecutivo int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Modulo_Id int NULL,
    Menu_Id int NULL,
    Opcion_Id int NULL,
    Usuario_Id int NULL,
    Opcion_Documento_Llave varchar(100) NULL,
    Opcion_Documento_Referencia varchar(255) NULL,
    Opcion_Documento_Validar varchar(255) NULL,
    Usuario_Autoriza int NULL,
    Opcion_Fec_Solicita datetime NULL,
    Opcion_Fec_Autoriza datetime NULL,
    Opcion_Fec_Actualiza datetime NULL,
    Opcion_Estado varchar(10) NULL,
    Opcion_Comentario varchar(500) NULL
)
GO
CREATE TABLE Seg_PerfilAcceso (
    PerfilAcceso_ID int NOT NULL PRIMARY KEY,
    PerfilAcceso_Descripcion varchar(100) NULL,
    PerfilAcceso_Activo bit NULL,
    Usuario_Crea varchar(50) NULL,
    PerfilAcceso_Fecha_Crea datetime NULL,
    Usuario_Modifica varchar(50) NULL,
    PerfilAcceso_Fecha_Modifica datetime NULL
)
GO
CREATE TABLE Seg_MenuXPerfil (
    PerfilAcceso_ID int NOT NULL,
    Modulo_Id int NOT NULL,
    Menu_Id int NOT NULL,
    MxR_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (PerfilAcceso_ID, Modulo_Id, Menu_Id)
)
GO
CREATE TABLE Seg_MenuOpcionesXPerfil (
    PerfilAcceso_ID int NOT NULL,
    Modulo_Id int NOT NULL,
    Menu_Id int NOT NULL,
    Opcion_Id int NOT NULL,
    MOxP_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (PerfilAcceso_ID, Modulo_Id, Menu_Id, Opcion_Id)
)
GO
CREATE TABLE Seg_Empresa_x_Rol (
    Emp_Id int NOT NULL,
    Rol_Id int NOT NULL,
    ExR_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Rol_Id)
)
GO
CREATE TABLE Seg_Empresa_x_Usuario (
    Emp_Id int NOT NULL,
    Usuario_Id int NOT NULL,
    ExU_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Usuario_Id)
)
GO
CREATE TABLE Seg_Sucursal_x_Rol (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Rol_Id int NOT NULL,
    SxR_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Rol_Id)
)
GO
CREATE TABLE Seg_Sucursal_x_Usuario (
    Articulo_Activo_Venta bit NULL,
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Usuario_Id int NOT NULL,
    SxU_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id, Usuario_Id)
)
GO
CREATE TABLE Seg_Cadena_x_Rol (
    Emp_Id int NOT NULL,
    Cadena_Id int NOT NULL,
    Rol_Id int NOT NULL,
    PRIMARY KEY (Emp_Id, Cadena_Id, Rol_Id)
)
GO
CREATE TABLE Seg_Cadena_x_Usuario (
    Emp_Id int NOT NULL,
    Cadena_Id int NOT NULL,
    Usuario_Id int NOT NULL,
    CxU_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Cadena_Id, Usuario_Id)
)
GO
CREATE TABLE Seg_Horario (
    Horario_Id int NOT NULL PRIMARY KEY,
    Horario_Nombre varchar(100) NULL,
    Horario_Fecha_Inicio datetime NULL,
    Horario_Fecha_Final datetime NULL,
    Horario_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Seg_Horario_Detalle (
    Horario_Id int NOT NULL,
    Horario_Dia int NOT NULL,
    Horario_Hora_Entrada datetime NOT NULL,
    Horario_Hora_Salida datetime NULL,
    Horario_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Horario_Id, Horario_Dia, Horario_Hora_Entrada)
)
GO
CREATE TABLE Seg_Horario_x_Usuario (
    Nivel1_id int NULL,
    Horario_Id int NOT NULL,
    Usuario_Id int NOT NULL,
    HxU_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Horario_Id, Usuario_Id)
)
GO
CREATE TABLE Parametro_Seguridad (
    Longitud smallint NULL,
    Historia smallint NULL,
    Vigencia smallint NULL,
    Bitacora_Exitos bit NULL,
    Bitacora_Fallidos bit NULL,
    Max_Dia_Cambio_Pw int NULL,
    Bloquear_Cuenta_Intentos_Fallidos bit NULL,
    Cantidad_Intentos_Fallidos int NULL,
    Tiempo_Bloqueo int NULL,
    Heredar_Permisos_Usuarios_Rol bit NULL,
    Maximo_Historial_Bitacora int NULL,
    Deshabilitar_Cuenta_Roles bit NULL,
    Deshabilitar_Cuenta_Sucursales bit NULL,
    Deshabilitar_Cuenta_Permisos bit NULL,
    Deshabilitar_Cuenta_Asignar_Rol bit NULL,
    Deshabilitar_Cuenta_Asignar_Rol_Id int NULL,
    Max_Dia_Autentica_DobleFactor int NULL,
    Pais varchar(50) NULL,
    Max_Dia_Deshabilita_CuentasInactivas int NULL,
    PS_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Seg_Password_Historico (
    Usuario_Id int NOT NULL,
    Historia_Id int NOT NULL,
    Historia_Password varchar(255) NULL,
    Historia_Fecha_Cambio datetime NULL,
    PRIMARY KEY (Usuario_Id, Historia_Id)
)
GO
CREATE TABLE Seg_Bitacora_Ingreso_Modulo (
    Modulo_Id int NOT NULL,
    Bitacora_Id bigint NOT NULL,
    Usuario_Login varchar(50) NULL,
    Bitacora_Fecha datetime NULL,
    Bitacora_Ingreso bit NULL,
    Bitacora_Tipo_Validacion int NULL,
    Bitacora_Param_Validacion int NULL,
    Bitacora_Param_Modulo int NULL,
    Bitacora_Empresa int NULL,
    Bitacora_Sucursal int NULL,
    Bitacora_Caja int NULL,
    PRIMARY KEY (Modulo_Id, Bitacora_Id)
)
GO
CREATE TABLE Seg_Bitacora_Rol_Usuario (
    Consecutivo int NOT NULL PRIMARY KEY,
    Bit_Tipo varchar(1) NULL,
    Rol_Id int NULL,
    Usuario_Id int NULL,
    Bit_Tipo_Cambio varchar(50) NULL,
    Bit_Descripcion varchar(500) NULL,
    Bit_Fecha_Ingreso datetime NULL,
    Bit_Usuario_Id int NULL
)
GO
CREATE TABLE Seg_Bitacora_Validacion_Opcion (
    Consecutivo bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Modulo_Id int NULL,
    Menu_Id int NULL,
    Opcion_Id int NULL,
    Usuario_Id int NULL,
    Bitacora_Fecha_Validacion datetime NULL,
    Bitacora_Descripcion varchar(500) NULL,
    Bitacora_Comentario varchar(500) NULL,
    Bitacora_Tipo_Documento varchar(50) NULL,
    Bitacora_Documento bigint NULL,
    Bitacora_Pantalla varchar(100) NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Cierre_Id int NULL
)
GO
CREATE TABLE Bit_Tabla_Borrar (
    Tabla_Nombre varchar(100) NULL,
    Consecutivo bigint NULL,
    Tabla_Fec_Borra datetime NULL,
    Bit_Id int NULL
)
GO
CREATE TABLE Sucursal_OffLine (
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Usuario_Id int NULL,
    OffLine_Fecha datetime NULL,
    PRIMARY KEY (Emp_Id, Suc_Id)
)
GO
CREATE TABLE Vendedor_x_Usuario (
    Emp_Id int NOT NULL,
    Usuario_Id int NOT NULL,
    Vendedor_Id bigint NOT NULL,
    Ult_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Usuario_Id, Vendedor_Id)
)
GO
CREATE TABLE Vendedor_x_Sucursal (
    Consecutivo bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Vendedor_Id int NULL,
    Vendedor_Fec_Actualizacion datetime NULL
)
GO
CREATE TABLE Cliente_x_Usuario (
    Emp_Id int NOT NULL,
    Usuario_Id int NOT NULL,
    Cliente_Id bigint NOT NULL,
    Ult_Fec_Acualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Usuario_Id, Cliente_Id)
)
GO
CREATE TABLE Lic_Cliente (
    Cliente_Id int NOT NULL PRIMARY KEY,
    Cliente_Nombre varchar(100) NULL,
    Cliente_Descripcion varchar(255) NULL,
    Cliente_Login varchar(50) NULL,
    Cliente_Password varchar(255) NULL,
    Cliente_Correo varchar(100) NULL,
    Tipo_Activacion int NULL,
    Cliente_Fecha_Activacion datetime NULL,
    Cliente_Fecha_Ult_Actualizacion datetime NULL,
    Usuario_id_Actualiza int NULL
)
GO
CREATE TABLE Lic_Sistema (
    Sistema_id int NOT NULL PRIMARY KEY,
    Sis_Activo_Venta bit NULL,
    Sis_Activo_Renta bit NULL,
    Sis_Activo_Demo bit NULL
)
GO
CREATE TABLE Lic_Grupo (
    Sistema_id int NOT NULL,
    Grupo_Id int NOT NULL,
    Grupo_Nombre varchar(100) NULL,
    Tipo_Licencia int NULL,
    Grupo_Fecha_Ult_Actualziacion datetime NULL,
    Usuario_Id_Actualiza int NULL,
    PRIMARY KEY (Sistema_id, Grupo_Id)
)
GO
CREATE TABLE Lic_Modulo (
    Grupo_Id int NOT NULL,
    Mod_Id int NOT NULL,
    PRIMARY KEY (Grupo_Id, Mod_Id)
)
GO
CREATE TABLE Lic_Cliente_x_Sistema (
    Cliente_Id int NOT NULL
)
GO
CREATE TABLE Lic_Cliente_x_Grupo (
    Cliente_Id int NOT NULL,
    Sistema_id int NOT NULL,
    Grupo_Id int NOT NULL,
    CxG_Cantidad_Estaciones_x_Sucursal int NULL,
    CxG_Cantidad_Estaciones_Independientes int NULL,
    PRIMARY KEY (Cliente_Id, Sistema_id, Grupo_Id)
)
GO
CREATE TABLE Lic_Cliente_x_Modulo (
    Cliente_Id int NOT NULL
)
GO
CREATE TABLE Lic_Licencia_Usuario (
    Lic_Id int NOT NULL,
    Cliente_Id int NOT NULL,
    Grupo_Id int NOT NULL,
    Lic_Llave varchar(255) NOT NULL,
    Lic_Tipo varchar(2) NULL,
    Lic_Usuario varchar(50) NULL,
    Lic_Direccion varchar(100) NULL,
    Emp_Id int NULL,
    Suc_Id int NULL,
    Lic_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Lic_Id, Cliente_Id, Grupo_Id, Lic_Llave)
)
GO
CREATE TABLE LDLIC_Licencia (
    Licencia varchar(255) NOT NULL PRIMARY KEY,
    Empresa int NULL,
    Sucursal int NULL
)
GO
CREATE TABLE Empresa (
    Emp_Numero_Acceso_FE int NULL,
    Emp_Facebook varchar(255) NULL,
    Emp_Youtube varchar(255) NULL,
    Emp_Instagram varchar(255) NULL,
    Emp_Twitter varchar(255) NULL,
    Emp_Pinterest varchar(255) NULL,
    Emp_Id int NOT NULL PRIMARY KEY,
    Emp_Nombre varchar(100) NULL,
    Emp_Actividad_Economica varchar(255) NULL,
    Emp_Codigo_Establecimiento_MH varchar(255) NULL,
    Emp_Tipo_Establecimiento varchar(255) NULL,
    Nivel1_Id int NULL,
    Nivel2_Id int NULL
)
GO
CREATE TABLE Cadena (
    Emp_Id int NOT NULL,
    Cadena_Id int NOT NULL,
    Cadena_Nombre varchar(100) NULL,
    Cadena_Cuenta_Conta_Nombre_Red varchar(255) NULL,
    Cadena_Cuenta_Conta_Red varchar(255) NULL,
    Cadena_Descripcion_Apartados varchar(255) NULL,
    Cadena_Descripcion_Movimientos varchar(255) NULL,
    Cadena_Descripcion_Ventas varchar(255) NULL,
    Cadena_Tipo_Asiento_Apartados varchar(255) NULL,
    Cadena_Tipo_Asiento_Movimientos varchar(255) NULL,
    Cadena_Tipo_Asiento_Ventas varchar(255) NULL,
    Cadena_UtilizaCentroCosto bit NULL,
    PRIMARY KEY (Emp_Id, Cadena_Id)
)
GO
CREATE TABLE Nivel1 (
    Emp_Id int NOT NULL,
    Nivel1_Id int NOT NULL,
    Nivel1_Nombre varchar(100) NULL,
    Nivel1_Email varchar(255) NULL,
    Nivel1_Notificar bit NULL,
    PRIMARY KEY (Emp_Id, Nivel1_Id)
)
GO
CREATE TABLE Nivel2 (
    Emp_Id int NOT NULL,
    Nivel1_Id int NOT NULL,
    Nivel2_Id int NOT NULL,
    Nivel2_Nombre varchar(100) NULL,
    Nivel2_Email varchar(255) NULL,
    Nivel2_Notificar bit NULL,
    PRIMARY KEY (Emp_Id, Nivel1_Id, Nivel2_Id)
)
GO
CREATE TABLE Nivel3 (
    Emp_Id int NOT NULL,
    Nivel1_Id int NOT NULL,
    Nivel2_Id int NOT NULL,
    Nivel3_Id int NOT NULL,
    Nivel3_Nombre varchar(100) NULL,
    Nivel3_Email varchar(255) NULL,
    Nivel3_Notificar bit NULL,
    PRIMARY KEY (Emp_Id, Nivel1_Id, Nivel2_Id, Nivel3_Id)
)
GO
CREATE TABLE Zona (
    Emp_Id int NOT NULL,
    Zona_Id int NOT NULL,
    Zona_Nombre varchar(100) NULL,
    PRIMARY KEY (Emp_Id, Zona_Id)
)
GO
CREATE TABLE Tipo_Sucursal (
    Emp_Id int NOT NULL,
    TipoSucursal_Id int NOT NULL,
    TipoSucursal_Nombre varchar(100) NULL,
    PRIMARY KEY (Emp_Id, TipoSucursal_Id)
)
GO
CREATE TABLE Sucursal (
    IdSucursal int NULL,
    IdEmisor int NULL,
    IdOrigen varchar(255) NULL,
    NoSucursalOrigen varchar(255) NULL,
    Descripcion varchar(255) NULL,
    NoSucursalHacienda int NULL,
    Fec_Actualizacion datetime NULL,
    Emp_Id int NOT NULL,
    Suc_Id int NOT NULL,
    Suc_Nombre varchar(100) NULL,
    Cadena_Id int NULL,
    Nivel1_Id int NULL,
    Nivel2_Id int NULL,
    Nivel3_Id int NULL,
    Zona_Id int NULL,
    TipoSucursal_Id int NULL,
    Suc_Activo bit NULL,
    Suc_Cedi bit NULL,
    PRIMARY KEY (Emp_Id, Suc_Id)
)
GO
CREATE TABLE Vendedor (
    Emp_Id int NOT NULL,
    Vendedor_Id int NOT NULL,
    Vendedor_Fec_Actualizacion datetime NULL,
    PRIMARY KEY (Emp_Id, Vendedor_Id)
)
GO
