-- Seed for the Seguridad jobs: company 1, branch 1, role 1, user 1 (login 'admin'), the
-- Parametro_Seguridad row, module 1 and a schedule that covers every day and hour.
-- Licence checks stay in force: no LDLIC_Licencia row and no Lic_* rows.
--
-- Usuario_Password of user 1 is what the program stores for the password 'Welvavex1':
-- EncriptarAES(password) (004 TSegUsuario.16.vb, TSegUsuario.EncriptarAES, used by
-- Insertar_Usuario and by VerificarClave when Usuario_Password_AES = 1), as the built assembly
-- returns it.
INSERT INTO Empresa (Emp_Id, Emp_Nombre, Calendario_Id) VALUES (1, 'Empresa 1', 0)
GO
INSERT INTO Cadena (Emp_Id, Cadena_Id, Cadena_Nombre) VALUES (1, 1, 'Cadena 1')
GO
INSERT INTO Nivel1 (Emp_Id, Nivel1_Id, Nivel1_Nombre) VALUES (1, 1, 'Nivel 1')
GO
INSERT INTO Nivel2 (Emp_Id, Nivel1_Id, Nivel2_Id, Nivel2_Nombre) VALUES (1, 1, 1, 'Nivel 2')
GO
INSERT INTO Nivel3 (Emp_Id, Nivel1_Id, Nivel2_Id, Nivel3_Id, Nivel3_Nombre) VALUES (1, 1, 1, 1, 'Nivel 3')
GO
INSERT INTO Zona (Emp_Id, Zona_Id, Zona_Nombre) VALUES (1, 1, 'Zona 1')
GO
INSERT INTO Tipo_Sucursal (Emp_Id, TipoSucursal_Id, TipoSucursal_Nombre) VALUES (1, 1, 'Tienda')
GO
-- Branch 1 holds every column Sucursal_Insert (011 TSucursal) writes, with the values of a reset TRegSucursal.
INSERT INTO Sucursal (Emp_Id, Suc_Id, Suc_Nombre, Suc_Direccion, Cadena_Id, Nivel1_Id, Nivel2_Id, Nivel3_Id, Zona_Id, TipoSucursal_Id, Suc_Activo, Suc_Cedi,
    Calendario_Id, Suc_Direccion_FE, Suc_Email, Suc_Fax, Suc_Telefono, Suc_Porcentaje_A, Suc_Porcentaje_B, Suc_Porcentaje_C, Suc_administrador,
    Suc_Mts2, Suc_Cantidad_Personal, Suc_Tipo, Suc_Proforma, Suc_Fec_Apertura, Suc_Fec_Actualizacion, Suc_Regimen_Nombre, Suc_Regimen_Telefono,
    Suc_Regimen_Fax, Suc_Regimen_email, Suc_Regimen_Cedula_Juridica, Suc_Regimen_Razon_Social, Suc_Regimen_Direccion, Suc_GLN, Suc_Express_Reparto,
    Suc_Express_Factura_Domicilio, Suc_Ecommerce, Suc_Eco_Venta_Multiple_Suc, Suc_Eco_EntregaDomicilio, Suc_Eco_RecogerTienda, Suc_Eco_TipoMenu,
    Suc_Eco_Etiqueta, Suc_Horario)
VALUES (1, 1, 'Sucursal 1', 'Centro', 1, 1, 1, 1, 1, 1, 1, 0,
    0, '', '', '', '', 85, 15, 5, '',
    0, 0, 0, 0, '1900-01-01', '2024-01-01', '', '',
    '', '', '', '', '', '', 0,
    0, 0, 0, 0, 0, 0,
    '', '')
GO
-- Company 1's and branch 1's parameters: its country format (0, Costa Rica, as Parametro_Seguridad's Pais), and
-- those their Load (003 TParametrosEmpresa, TParametrosSucursal) takes only from a row, empty or 0.
INSERT INTO Parametro (Emp_Id, Parametro_Nombre, Parametro_Valor, Parametro_Fec_Actualizacion) VALUES
(1, 'Formato_Pais', '0', '2024-01-01'), (1, 'Ticket5_Pie', '', '2024-01-01'), (1, 'Actualizador_Ruta', '', '2024-01-01'),
(1, 'Actualizador_Usuario', '', '2024-01-01'), (1, 'Actualizador_Password', '', '2024-01-01')
GO
INSERT INTO Parametro_Sucursal (Emp_Id, Suc_Id, Parametro_Nombre, Parametro_Valor, Parametro_Fec_Actualizacion) VALUES
(1, 1, 'Ticket5_Pie', '', '2024-01-01'), (1, 1, 'Latitud', '0', '2024-01-01'), (1, 1, 'Longitud', '0', '2024-01-01'),
(1, 1, 'Monto_Maximo_Acumulado', '0', '2024-01-01')
GO
-- Company 1's Express order statuses (019 EstatusEnum): the order's ListKey, its print and the order lists join them.
INSERT INTO Exp_Estatus (Emp_Id, Estatus_Id, Estatus_Nombre) VALUES
(1, 'B', 'Borrado'), (1, 'D', 'Despacho'), (1, 'E', 'En espera'), (1, 'F', 'Factura'), (1, 'I', 'Impresa'), (1, 'M', 'Modificando'),
(1, 'O', 'Orden'), (1, 'P', 'Pospuesta'), (1, 'R', 'Ruta'), (1, 'T', 'Entregado'), (1, 'V', 'Venta')
GO
-- The invoice sub-document of company 1's tills when the branch does not issue e-invoices (type NA, below).
INSERT INTO SubDocumento (Emp_Id, SubDoc_Id, SubDoc_Nombre, Doc_Id, SubDoc_Tipo_Consecutivo, SubDoc_EsFacturaElectronica, SubDoc_Comportamiento, SubDoc_Id_Referencia,
    SubDoc_Control_Resolucion, SubDoc_EsAnulacion, SubDoc_DevuelveFP, SubDoc_Solicita_Identificacion_PV, SubDoc_Solicita_Identificacion_Monto) VALUES (1, 1, 'Factura', 1, 'NA', 0, '0', 0, 0, 0, '0', '0', 0)
GO
INSERT INTO Seg_Rol (Rol_Id, Rol_Nombre, Rol_Padre, Rol_Nivel, Rol_Porc_Cambio_Precio, Rol_Ver_Todas_Sucursal_Rep, Usuario_Id_Crea, Usuario_Id_Actualiza, Rol_Fec_Creacion, Rol_Fec_Actualizacion)
VALUES (1, 'Administrador', 0, 0, 0, 1, 1, 1, '2024-01-01', '2024-01-01')
GO
INSERT INTO Seg_Usuario (Usuario_Id, Rol_Id, Usuario_Nombre, Usuario_Login, Usuario_Password, Usuario_Password_AES, Usuario_Email,
    Usuario_Fecha_Exp_Pw, Usuario_Expira, Usuario_Corporativo, Usuario_Forzar_Politica_Pw, Usuario_Puede_Cambiar_Pw,
    Usuario_Cambiar_Pw_Siguiente_Ingreso, Usuario_Cuenta_Deshabilitada, Usuario_Cuenta_Bloqueada, Usuario_Cuenta_Bloqueada_Hasta,
    Usuario_Muestra_Costos, Usuario_Intento, Usuario_Registro_Huella_Obligatorio, Usuario_Fec_Elimina_Huella,
    Usuario_Id_Crea, Usuario_Id_Actualiza, Usuario_Id_Inhabilita, Usuario_Id_Elimina,
    Usuario_Fec_Creacion, Usuario_Fec_Actualizacion, Usuario_Fec_Deshabilitado, Usuario_Fec_Eliminado, Usuario_Eliminado)
VALUES (1, 1, 'Administrador', 'admin', 'Z7ZL8XccE4tBOI70wXUVMA==', 1, 'admin@localhost',
    '2099-12-31', 0, 1, 0, 1,
    0, 0, 0, '1900-01-01',
    1, 0, 0, '1900-01-01',
    1, 1, 0, 0,
    '2024-01-01', '2024-01-01', '1900-01-01', '1900-01-01', 0)
GO
INSERT INTO Seg_Usuario_x_Rol (Usuario_Id, Rol_Id) VALUES (1, 1)
GO
INSERT INTO Seg_Empresa_x_Rol (Emp_Id, Rol_Id, ExR_Fec_Actualizacion) VALUES (1, 1, '2024-01-01')
GO
INSERT INTO Seg_Sucursal_x_Rol (Emp_Id, Suc_Id, Rol_Id, SxR_Fec_Actualizacion) VALUES (1, 1, 1, '2024-01-01')
GO
INSERT INTO Seg_Cadena_x_Rol (Emp_Id, Cadena_Id, Rol_Id) VALUES (1, 1, 1)
GO
INSERT INTO Seg_Empresa_x_Usuario (Emp_Id, Usuario_Id, ExU_Fec_Actualizacion) VALUES (1, 1, '2024-01-01')
GO
INSERT INTO Seg_Sucursal_x_Usuario (Emp_Id, Suc_Id, Usuario_Id, SxU_Fec_Actualizacion) VALUES (1, 1, 1, '2024-01-01')
GO
INSERT INTO Seg_Cadena_x_Usuario (Emp_Id, Cadena_Id, Usuario_Id, CxU_Fec_Actualizacion) VALUES (1, 1, 1, '2024-01-01')
GO
-- Seller (collector) 1 holds every column Vendedor_Insert (011 TVendedor) writes; a seller made there without an
-- interface code stores '0' (TValue of Nothing). TVendedor.Record_Load and 006 TRecibos.List read Cadena_Id and
-- Codigo_Interfaz with no DBNull check, TVendedorxUsuario reads Vendedor_Nombre.
INSERT INTO Vendedor (Emp_Id, Vendedor_Id, Vendedor_Nombre, Vendedor_Apellido1, Vendedor_Apellido2, Vendedor_Nombre_Completo, Vendedor_Activo,
    Cadena_Id, Codigo_Interfaz, Vendedor_Fec_Actualizacion)
VALUES (1, 1, 'Vendedor 1', '', '', 'Vendedor 1', 1, 1, '0', '2024-01-01')
GO
INSERT INTO Vendedor_x_Usuario (Emp_Id, Usuario_Id, Vendedor_Id, Ult_Fec_Actualizacion) VALUES (1, 1, 1, '2024-01-01')
GO
INSERT INTO Parametro_Seguridad (Longitud, Historia, Vigencia, Bitacora_Exitos, Bitacora_Fallidos, Max_Dia_Cambio_Pw,
    Bloquear_Cuenta_Intentos_Fallidos, Cantidad_Intentos_Fallidos, Tiempo_Bloqueo, Heredar_Permisos_Usuarios_Rol,
    Maximo_Historial_Bitacora, Deshabilitar_Cuenta_Roles, Deshabilitar_Cuenta_Sucursales, Deshabilitar_Cuenta_Permisos,
    Deshabilitar_Cuenta_Asignar_Rol, Deshabilitar_Cuenta_Asignar_Rol_Id, Max_Dia_Autentica_DobleFactor, Pais,
    Max_Dia_Deshabilita_CuentasInactivas, PS_Fec_Actualizacion)
VALUES (8, 5, 90, 1, 1, 90, 0, 3, 15, 0, 100, 0, 0, 0, 0, 0, 0, 'CR', 0, '2024-01-01')
GO
INSERT INTO Seg_Modulo (Modulo_Id, Modulo_Nombre, Modulo_Major, Modulo_Minor, Modulo_Release, Modulo_Build, Modulo_Versiones_Atras,
    Modulo_AssemblyName, Modulo_Fec_Actualizacion, Modulo_Demo, Modulo_Fecha_Demo)
VALUES (1, 'WELVAVEX', 1, 0, 0, 0, 0, 'WELVAVEX', '2024-01-01', 0, '2099-12-31')
GO
INSERT INTO Seg_Modulo_File (Modulo_Id, Modulo_Nombre, Modulo_Major, Modulo_Minor, Modulo_Release, Modulo_Build, Modulo_Versiones_Atras, Modulo_Fec_Actualizacion)
VALUES (1, 'WELVAVEX', 1, 0, 0, 0, 0, '2024-01-01')
GO
INSERT INTO Seg_Horario (Horario_Id, Horario_Nombre, Horario_Fecha_Inicio, Horario_Fecha_Final, Horario_Fec_Actualizacion)
VALUES (1, 'Todo el dia', '2000-01-01', '2099-12-31', '2024-01-01')
GO
INSERT INTO Seg_Horario_Detalle (Horario_Id, Horario_Dia, Horario_Hora_Entrada, Horario_Hora_Salida, Horario_Fec_Actualizacion) VALUES
(1, 1, '1900-01-01 00:00:00', '1900-01-01 00:59:59', '2024-01-01'),
(1, 1, '1900-01-01 01:00:00', '1900-01-01 01:59:59', '2024-01-01'),
(1, 1, '1900-01-01 02:00:00', '1900-01-01 02:59:59', '2024-01-01'),
(1, 1, '1900-01-01 03:00:00', '1900-01-01 03:59:59', '2024-01-01'),
(1, 1, '1900-01-01 04:00:00', '1900-01-01 04:59:59', '2024-01-01'),
(1, 1, '1900-01-01 05:00:00', '1900-01-01 05:59:59', '2024-01-01'),
(1, 1, '1900-01-01 06:00:00', '1900-01-01 06:59:59', '2024-01-01'),
(1, 1, '1900-01-01 07:00:00', '1900-01-01 07:59:59', '2024-01-01'),
(1, 1, '1900-01-01 08:00:00', '1900-01-01 08:59:59', '2024-01-01'),
(1, 1, '1900-01-01 09:00:00', '1900-01-01 09:59:59', '2024-01-01'),
(1, 1, '1900-01-01 10:00:00', '1900-01-01 10:59:59', '2024-01-01'),
(1, 1, '1900-01-01 11:00:00', '1900-01-01 11:59:59', '2024-01-01'),
(1, 1, '1900-01-01 12:00:00', '1900-01-01 12:59:59', '2024-01-01'),
(1, 1, '1900-01-01 13:00:00', '1900-01-01 13:59:59', '2024-01-01'),
(1, 1, '1900-01-01 14:00:00', '1900-01-01 14:59:59', '2024-01-01'),
(1, 1, '1900-01-01 15:00:00', '1900-01-01 15:59:59', '2024-01-01'),
(1, 1, '1900-01-01 16:00:00', '1900-01-01 16:59:59', '2024-01-01'),
(1, 1, '1900-01-01 17:00:00', '1900-01-01 17:59:59', '2024-01-01'),
(1, 1, '1900-01-01 18:00:00', '1900-01-01 18:59:59', '2024-01-01'),
(1, 1, '1900-01-01 19:00:00', '1900-01-01 19:59:59', '2024-01-01'),
(1, 1, '1900-01-01 20:00:00', '1900-01-01 20:59:59', '2024-01-01'),
(1, 1, '1900-01-01 21:00:00', '1900-01-01 21:59:59', '2024-01-01'),
(1, 1, '1900-01-01 22:00:00', '1900-01-01 22:59:59', '2024-01-01'),
(1, 1, '1900-01-01 23:00:00', '1900-01-01 23:59:59', '2024-01-01')
GO
INSERT INTO Seg_Horario_Detalle (Horario_Id, Horario_Dia, Horario_Hora_Entrada, Horario_Hora_Salida, Horario_Fec_Actualizacion) VALUES
(1, 2, '1900-01-01 00:00:00', '1900-01-01 00:59:59', '2024-01-01'),
(1, 2, '1900-01-01 01:00:00', '1900-01-01 01:59:59', '2024-01-01'),
(1, 2, '1900-01-01 02:00:00', '1900-01-01 02:59:59', '2024-01-01'),
(1, 2, '1900-01-01 03:00:00', '1900-01-01 03:59:59', '2024-01-01'),
(1, 2, '1900-01-01 04:00:00', '1900-01-01 04:59:59', '2024-01-01'),
(1, 2, '1900-01-01 05:00:00', '1900-01-01 05:59:59', '2024-01-01'),
(1, 2, '1900-01-01 06:00:00', '1900-01-01 06:59:59', '2024-01-01'),
(1, 2, '1900-01-01 07:00:00', '1900-01-01 07:59:59', '2024-01-01'),
(1, 2, '1900-01-01 08:00:00', '1900-01-01 08:59:59', '2024-01-01'),
(1, 2, '1900-01-01 09:00:00', '1900-01-01 09:59:59', '2024-01-01'),
(1, 2, '1900-01-01 10:00:00', '1900-01-01 10:59:59', '2024-01-01'),
(1, 2, '1900-01-01 11:00:00', '1900-01-01 11:59:59', '2024-01-01'),
(1, 2, '1900-01-01 12:00:00', '1900-01-01 12:59:59', '2024-01-01'),
(1, 2, '1900-01-01 13:00:00', '1900-01-01 13:59:59', '2024-01-01'),
(1, 2, '1900-01-01 14:00:00', '1900-01-01 14:59:59', '2024-01-01'),
(1, 2, '1900-01-01 15:00:00', '1900-01-01 15:59:59', '2024-01-01'),
(1, 2, '1900-01-01 16:00:00', '1900-01-01 16:59:59', '2024-01-01'),
(1, 2, '1900-01-01 17:00:00', '1900-01-01 17:59:59', '2024-01-01'),
(1, 2, '1900-01-01 18:00:00', '1900-01-01 18:59:59', '2024-01-01'),
(1, 2, '1900-01-01 19:00:00', '1900-01-01 19:59:59', '2024-01-01'),
(1, 2, '1900-01-01 20:00:00', '1900-01-01 20:59:59', '2024-01-01'),
(1, 2, '1900-01-01 21:00:00', '1900-01-01 21:59:59', '2024-01-01'),
(1, 2, '1900-01-01 22:00:00', '1900-01-01 22:59:59', '2024-01-01'),
(1, 2, '1900-01-01 23:00:00', '1900-01-01 23:59:59', '2024-01-01')
GO
INSERT INTO Seg_Horario_Detalle (Horario_Id, Horario_Dia, Horario_Hora_Entrada, Horario_Hora_Salida, Horario_Fec_Actualizacion) VALUES
(1, 3, '1900-01-01 00:00:00', '1900-01-01 00:59:59', '2024-01-01'),
(1, 3, '1900-01-01 01:00:00', '1900-01-01 01:59:59', '2024-01-01'),
(1, 3, '1900-01-01 02:00:00', '1900-01-01 02:59:59', '2024-01-01'),
(1, 3, '1900-01-01 03:00:00', '1900-01-01 03:59:59', '2024-01-01'),
(1, 3, '1900-01-01 04:00:00', '1900-01-01 04:59:59', '2024-01-01'),
(1, 3, '1900-01-01 05:00:00', '1900-01-01 05:59:59', '2024-01-01'),
(1, 3, '1900-01-01 06:00:00', '1900-01-01 06:59:59', '2024-01-01'),
(1, 3, '1900-01-01 07:00:00', '1900-01-01 07:59:59', '2024-01-01'),
(1, 3, '1900-01-01 08:00:00', '1900-01-01 08:59:59', '2024-01-01'),
(1, 3, '1900-01-01 09:00:00', '1900-01-01 09:59:59', '2024-01-01'),
(1, 3, '1900-01-01 10:00:00', '1900-01-01 10:59:59', '2024-01-01'),
(1, 3, '1900-01-01 11:00:00', '1900-01-01 11:59:59', '2024-01-01'),
(1, 3, '1900-01-01 12:00:00', '1900-01-01 12:59:59', '2024-01-01'),
(1, 3, '1900-01-01 13:00:00', '1900-01-01 13:59:59', '2024-01-01'),
(1, 3, '1900-01-01 14:00:00', '1900-01-01 14:59:59', '2024-01-01'),
(1, 3, '1900-01-01 15:00:00', '1900-01-01 15:59:59', '2024-01-01'),
(1, 3, '1900-01-01 16:00:00', '1900-01-01 16:59:59', '2024-01-01'),
(1, 3, '1900-01-01 17:00:00', '1900-01-01 17:59:59', '2024-01-01'),
(1, 3, '1900-01-01 18:00:00', '1900-01-01 18:59:59', '2024-01-01'),
(1, 3, '1900-01-01 19:00:00', '1900-01-01 19:59:59', '2024-01-01'),
(1, 3, '1900-01-01 20:00:00', '1900-01-01 20:59:59', '2024-01-01'),
(1, 3, '1900-01-01 21:00:00', '1900-01-01 21:59:59', '2024-01-01'),
(1, 3, '1900-01-01 22:00:00', '1900-01-01 22:59:59', '2024-01-01'),
(1, 3, '1900-01-01 23:00:00', '1900-01-01 23:59:59', '2024-01-01')
GO
INSERT INTO Seg_Horario_Detalle (Horario_Id, Horario_Dia, Horario_Hora_Entrada, Horario_Hora_Salida, Horario_Fec_Actualizacion) VALUES
(1, 4, '1900-01-01 00:00:00', '1900-01-01 00:59:59', '2024-01-01'),
(1, 4, '1900-01-01 01:00:00', '1900-01-01 01:59:59', '2024-01-01'),
(1, 4, '1900-01-01 02:00:00', '1900-01-01 02:59:59', '2024-01-01'),
(1, 4, '1900-01-01 03:00:00', '1900-01-01 03:59:59', '2024-01-01'),
(1, 4, '1900-01-01 04:00:00', '1900-01-01 04:59:59', '2024-01-01'),
(1, 4, '1900-01-01 05:00:00', '1900-01-01 05:59:59', '2024-01-01'),
(1, 4, '1900-01-01 06:00:00', '1900-01-01 06:59:59', '2024-01-01'),
(1, 4, '1900-01-01 07:00:00', '1900-01-01 07:59:59', '2024-01-01'),
(1, 4, '1900-01-01 08:00:00', '1900-01-01 08:59:59', '2024-01-01'),
(1, 4, '1900-01-01 09:00:00', '1900-01-01 09:59:59', '2024-01-01'),
(1, 4, '1900-01-01 10:00:00', '1900-01-01 10:59:59', '2024-01-01'),
(1, 4, '1900-01-01 11:00:00', '1900-01-01 11:59:59', '2024-01-01'),
(1, 4, '1900-01-01 12:00:00', '1900-01-01 12:59:59', '2024-01-01'),
(1, 4, '1900-01-01 13:00:00', '1900-01-01 13:59:59', '2024-01-01'),
(1, 4, '1900-01-01 14:00:00', '1900-01-01 14:59:59', '2024-01-01'),
(1, 4, '1900-01-01 15:00:00', '1900-01-01 15:59:59', '2024-01-01'),
(1, 4, '1900-01-01 16:00:00', '1900-01-01 16:59:59', '2024-01-01'),
(1, 4, '1900-01-01 17:00:00', '1900-01-01 17:59:59', '2024-01-01'),
(1, 4, '1900-01-01 18:00:00', '1900-01-01 18:59:59', '2024-01-01'),
(1, 4, '1900-01-01 19:00:00', '1900-01-01 19:59:59', '2024-01-01'),
(1, 4, '1900-01-01 20:00:00', '1900-01-01 20:59:59', '2024-01-01'),
(1, 4, '1900-01-01 21:00:00', '1900-01-01 21:59:59', '2024-01-01'),
(1, 4, '1900-01-01 22:00:00', '1900-01-01 22:59:59', '2024-01-01'),
(1, 4, '1900-01-01 23:00:00', '1900-01-01 23:59:59', '2024-01-01')
GO
INSERT INTO Seg_Horario_Detalle (Horario_Id, Horario_Dia, Horario_Hora_Entrada, Horario_Hora_Salida, Horario_Fec_Actualizacion) VALUES
(1, 5, '1900-01-01 00:00:00', '1900-01-01 00:59:59', '2024-01-01'),
(1, 5, '1900-01-01 01:00:00', '1900-01-01 01:59:59', '2024-01-01'),
(1, 5, '1900-01-01 02:00:00', '1900-01-01 02:59:59', '2024-01-01'),
(1, 5, '1900-01-01 03:00:00', '1900-01-01 03:59:59', '2024-01-01'),
(1, 5, '1900-01-01 04:00:00', '1900-01-01 04:59:59', '2024-01-01'),
(1, 5, '1900-01-01 05:00:00', '1900-01-01 05:59:59', '2024-01-01'),
(1, 5, '1900-01-01 06:00:00', '1900-01-01 06:59:59', '2024-01-01'),
(1, 5, '1900-01-01 07:00:00', '1900-01-01 07:59:59', '2024-01-01'),
(1, 5, '1900-01-01 08:00:00', '1900-01-01 08:59:59', '2024-01-01'),
(1, 5, '1900-01-01 09:00:00', '1900-01-01 09:59:59', '2024-01-01'),
(1, 5, '1900-01-01 10:00:00', '1900-01-01 10:59:59', '2024-01-01'),
(1, 5, '1900-01-01 11:00:00', '1900-01-01 11:59:59', '2024-01-01'),
(1, 5, '1900-01-01 12:00:00', '1900-01-01 12:59:59', '2024-01-01'),
(1, 5, '1900-01-01 13:00:00', '1900-01-01 13:59:59', '2024-01-01'),
(1, 5, '1900-01-01 14:00:00', '1900-01-01 14:59:59', '2024-01-01'),
(1, 5, '1900-01-01 15:00:00', '1900-01-01 15:59:59', '2024-01-01'),
(1, 5, '1900-01-01 16:00:00', '1900-01-01 16:59:59', '2024-01-01'),
(1, 5, '1900-01-01 17:00:00', '1900-01-01 17:59:59', '2024-01-01'),
(1, 5, '1900-01-01 18:00:00', '1900-01-01 18:59:59', '2024-01-01'),
(1, 5, '1900-01-01 19:00:00', '1900-01-01 19:59:59', '2024-01-01'),
(1, 5, '1900-01-01 20:00:00', '1900-01-01 20:59:59', '2024-01-01'),
(1, 5, '1900-01-01 21:00:00', '1900-01-01 21:59:59', '2024-01-01'),
(1, 5, '1900-01-01 22:00:00', '1900-01-01 22:59:59', '2024-01-01'),
(1, 5, '1900-01-01 23:00:00', '1900-01-01 23:59:59', '2024-01-01')
GO
INSERT INTO Seg_Horario_Detalle (Horario_Id, Horario_Dia, Horario_Hora_Entrada, Horario_Hora_Salida, Horario_Fec_Actualizacion) VALUES
(1, 6, '1900-01-01 00:00:00', '1900-01-01 00:59:59', '2024-01-01'),
(1, 6, '1900-01-01 01:00:00', '1900-01-01 01:59:59', '2024-01-01'),
(1, 6, '1900-01-01 02:00:00', '1900-01-01 02:59:59', '2024-01-01'),
(1, 6, '1900-01-01 03:00:00', '1900-01-01 03:59:59', '2024-01-01'),
(1, 6, '1900-01-01 04:00:00', '1900-01-01 04:59:59', '2024-01-01'),
(1, 6, '1900-01-01 05:00:00', '1900-01-01 05:59:59', '2024-01-01'),
(1, 6, '1900-01-01 06:00:00', '1900-01-01 06:59:59', '2024-01-01'),
(1, 6, '1900-01-01 07:00:00', '1900-01-01 07:59:59', '2024-01-01'),
(1, 6, '1900-01-01 08:00:00', '1900-01-01 08:59:59', '2024-01-01'),
(1, 6, '1900-01-01 09:00:00', '1900-01-01 09:59:59', '2024-01-01'),
(1, 6, '1900-01-01 10:00:00', '1900-01-01 10:59:59', '2024-01-01'),
(1, 6, '1900-01-01 11:00:00', '1900-01-01 11:59:59', '2024-01-01'),
(1, 6, '1900-01-01 12:00:00', '1900-01-01 12:59:59', '2024-01-01'),
(1, 6, '1900-01-01 13:00:00', '1900-01-01 13:59:59', '2024-01-01'),
(1, 6, '1900-01-01 14:00:00', '1900-01-01 14:59:59', '2024-01-01'),
(1, 6, '1900-01-01 15:00:00', '1900-01-01 15:59:59', '2024-01-01'),
(1, 6, '1900-01-01 16:00:00', '1900-01-01 16:59:59', '2024-01-01'),
(1, 6, '1900-01-01 17:00:00', '1900-01-01 17:59:59', '2024-01-01'),
(1, 6, '1900-01-01 18:00:00', '1900-01-01 18:59:59', '2024-01-01'),
(1, 6, '1900-01-01 19:00:00', '1900-01-01 19:59:59', '2024-01-01'),
(1, 6, '1900-01-01 20:00:00', '1900-01-01 20:59:59', '2024-01-01'),
(1, 6, '1900-01-01 21:00:00', '1900-01-01 21:59:59', '2024-01-01'),
(1, 6, '1900-01-01 22:00:00', '1900-01-01 22:59:59', '2024-01-01'),
(1, 6, '1900-01-01 23:00:00', '1900-01-01 23:59:59', '2024-01-01')
GO
INSERT INTO Seg_Horario_Detalle (Horario_Id, Horario_Dia, Horario_Hora_Entrada, Horario_Hora_Salida, Horario_Fec_Actualizacion) VALUES
(1, 7, '1900-01-01 00:00:00', '1900-01-01 00:59:59', '2024-01-01'),
(1, 7, '1900-01-01 01:00:00', '1900-01-01 01:59:59', '2024-01-01'),
(1, 7, '1900-01-01 02:00:00', '1900-01-01 02:59:59', '2024-01-01'),
(1, 7, '1900-01-01 03:00:00', '1900-01-01 03:59:59', '2024-01-01'),
(1, 7, '1900-01-01 04:00:00', '1900-01-01 04:59:59', '2024-01-01'),
(1, 7, '1900-01-01 05:00:00', '1900-01-01 05:59:59', '2024-01-01'),
(1, 7, '1900-01-01 06:00:00', '1900-01-01 06:59:59', '2024-01-01'),
(1, 7, '1900-01-01 07:00:00', '1900-01-01 07:59:59', '2024-01-01'),
(1, 7, '1900-01-01 08:00:00', '1900-01-01 08:59:59', '2024-01-01'),
(1, 7, '1900-01-01 09:00:00', '1900-01-01 09:59:59', '2024-01-01'),
(1, 7, '1900-01-01 10:00:00', '1900-01-01 10:59:59', '2024-01-01'),
(1, 7, '1900-01-01 11:00:00', '1900-01-01 11:59:59', '2024-01-01'),
(1, 7, '1900-01-01 12:00:00', '1900-01-01 12:59:59', '2024-01-01'),
(1, 7, '1900-01-01 13:00:00', '1900-01-01 13:59:59', '2024-01-01'),
(1, 7, '1900-01-01 14:00:00', '1900-01-01 14:59:59', '2024-01-01'),
(1, 7, '1900-01-01 15:00:00', '1900-01-01 15:59:59', '2024-01-01'),
(1, 7, '1900-01-01 16:00:00', '1900-01-01 16:59:59', '2024-01-01'),
(1, 7, '1900-01-01 17:00:00', '1900-01-01 17:59:59', '2024-01-01'),
(1, 7, '1900-01-01 18:00:00', '1900-01-01 18:59:59', '2024-01-01'),
(1, 7, '1900-01-01 19:00:00', '1900-01-01 19:59:59', '2024-01-01'),
(1, 7, '1900-01-01 20:00:00', '1900-01-01 20:59:59', '2024-01-01'),
(1, 7, '1900-01-01 21:00:00', '1900-01-01 21:59:59', '2024-01-01'),
(1, 7, '1900-01-01 22:00:00', '1900-01-01 22:59:59', '2024-01-01'),
(1, 7, '1900-01-01 23:00:00', '1900-01-01 23:59:59', '2024-01-01')
GO
INSERT INTO Seg_Horario_x_Usuario (Horario_Id, Usuario_Id, HxU_Fec_Actualizacion) VALUES (1, 1, '2024-01-01')
GO

-- ===== 015 synchronisation services =====
-- The table a register downloads from the server (WCFSincServertoLocal): the currencies of its
-- company, the changes since its last sync.
INSERT INTO PV_Sincroniza_Tablas (Tabla_Nombre, Tabla_Orden, Tabla_Filtros, Tabla_Maximo, Tabla_Nombre_Consecutivo, Tabla_Prioridad)
VALUES ('Moneda', 1, 'Emp_Id,Moneda_Fec_Actualizacion', 0, '', 'A')
GO
-- ===== 015 Catalogo services, more jobs (CatalogoMasTests) =====
-- PV_Servicio is created by 021_FacturacionElectronica.sql, which runs after 015_Catalogo.sql:
-- the columns TServicio writes and reads are added here.
ALTER TABLE PV_Servicio ADD Servicio_Donacion bit NULL
GO
ALTER TABLE PV_Servicio ADD Tipo_Express bit NULL
GO
ALTER TABLE PV_Servicio ADD Tipo_Punto_Venta bit NULL
GO
ALTER TABLE PV_Servicio ADD Servicio_Fec_Actualizacion datetime NULL
GO
-- Company 7015 of CatalogoMasTests: its company parameters are read joined to Empresa, and a till
-- (Caja_Insert) reads the company's Formato_Pais.
INSERT INTO Empresa (Emp_Id, Emp_Nombre) VALUES (7015, 'Empresa 7015')
GO
INSERT INTO Parametro (Emp_Id, Parametro_Nombre, Parametro_Valor, Parametro_Fec_Actualizacion) VALUES (7015, 'Formato_Pais', '2', '2024-01-01')
GO
-- Branch 1 of company 7015, and the invoice sub-document its tills take when the branch does not
-- issue e-invoices (ParametroSucursal_Save sets it on the branch's tills).
INSERT INTO Sucursal (Emp_Id, Suc_Id, Suc_Nombre, Suc_Direccion, Cadena_Id, Nivel1_Id, Nivel2_Id, Nivel3_Id, Zona_Id, TipoSucursal_Id, Suc_Activo, Suc_Cedi)
VALUES (7015, 1, 'Sucursal 7015', 'Centro', 1, 1, 1, 1, 1, 1, 1, 0)
GO
INSERT INTO SubDocumento_Tipo_Consecutivo (SubDoc_Tipo_Consecutivo, SubDoc_Tipo_Es_Sucursal_FE) VALUES ('NA', 0)
GO
INSERT INTO SubDocumento (Emp_Id, SubDoc_Id, SubDoc_Nombre, Doc_Id, SubDoc_Tipo_Consecutivo, SubDoc_EsFacturaElectronica) VALUES (7015, 701501, 'Factura 7015', 1, 'NA', 0)
GO
-- ===== 016 receivables =====
-- The base currency of company 1 in Monedas (no served operation writes it): the currency 1 the receivable
-- documents carry, which cxc_Recibos_ListFacturas joins, obtenerMonedaBaseID and Monedas_List read.
INSERT INTO Monedas (ID, Empresa, Nombre, Nombre_Corto, Descripcion, Es_Base, Fecha_Actualizacion, Codigo) VALUES (1, 1, 'Colones', 'CRC', 'Moneda base', 1, '2024-01-01', '1')
GO
