' Creates users in bulk from a DataTable, disables one account according to the security
' parameters, and logically deletes one user by removing their links and blanking their
' fingerprint data. Every step that changes data is followed by an audit entry written through one
' reused TSegBitacoraRolUsuario record, where only the change type and description vary. The bulk
' and disable methods read the security parameters first, then open a transaction on the shared
' _Transaccion, commit at the end, roll back on failure and close the connection. The bulk loop
' calls Insert_Alta_Masiva_Usuario with False so that the per-user insert joins the outer
' transaction. Remove_Usuario_Seguridad_Masiva works on the id already held in _Cols.Usuario_Id
' and neither begins nor commits a transaction.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Imports Welvavex.Parametros
Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits TManagerTable

#Region "Properties"
#End Region

#Region "Metodos Públicos"
    ''' <summary>
    ''' Creates one user per row of pDatos inside a single transaction and returns an empty string
    ''' when every row was committed, or the first error message otherwise. Columns are read by
    ''' name, so a missing column or a DBNull passed to CInt, CBool or CDate also throws and aborts
    ''' the whole batch. An empty table commits nothing and returns "".
    ''' </summary>
    Public Function Seg_Usuario_Alta_Masiva_Usuarios(ByVal pDatos As DataTable) As String
        Dim _Respuesta As String = ""
        Try

            ' The helpers are built on this instance's connection so that their statements run
            ' inside the transaction started below. _SegUsuario is a separate instance used only
            ' to insert each row's user.
            Dim _SegUsuario As New TSegUsuario(_Transaccion.Conexion)
            Dim _SegUsuarioXRol As New TSegUsuarioXRol(_Transaccion.Conexion)
            Dim _SegEmpresaXUsuario As New TSegEmpresaXUsuario(_Transaccion.Conexion)
            Dim _SegSucursalXUsuario As New TSegSucursalXUsuario(_Transaccion.Conexion)
            Dim _Bitacora As New TSegBitacoraRolUsuario(_Transaccion.Conexion)
            Dim _ParamSeg As New TParametrosSeguridad(_Transaccion.Conexion)
            Dim _Insert As New TInsert(_Transaccion.Conexion)
            Dim _Query As New TQuery(_Transaccion.Conexion)


            Dim _RegSegUsuario As TRegSegUsuario
            Dim _RegSegUsuarioxRol As TRegSegUsuarioXRol
            Dim _RegSegEmpUsuario As TRegSegEmpresaXUsuario
            Dim _RegSegSucUsuario As TRegSegSucursalXUsuario

            ' If ListKey finds no parameter record, the freshly constructed record is used as it
            ' is, including its Tiempo_Bloqueo.
            Dim DRParamSeg As TRegParamSeguridad = New TRegParamSeguridad
            If _ParamSeg.ListKey Then
                DRParamSeg = _ParamSeg.Col
            End If

            ' The parameter read above runs outside the transaction. Everything from here on is
            ' committed or rolled back as one unit.
            _Transaccion.BeginTransaction()

            For Each _Row As DataRow In pDatos.Rows
                ' New record objects are created on each pass so that no value from the previous
                ' row, including its generated Usuario_Id, carries over.
                _RegSegUsuario = New TRegSegUsuario
                _RegSegUsuarioxRol = New TRegSegUsuarioXRol
                _RegSegEmpUsuario = New TRegSegEmpresaXUsuario
                _RegSegSucUsuario = New TRegSegSucursalXUsuario

                _RegSegUsuario.Nombre = _Row("Usuario_Nombre").ToString
                _RegSegUsuario.Login = _Row("Usuario_Login").ToString
                _RegSegUsuario.Password = _Row("Usuario_Password").ToString
                ' Rol_Id is stored on the user record and is copied again into the user-role link
                ' further down.
                _RegSegUsuario.Rol_Id = CInt(_Row("Rol_Id"))
                _RegSegUsuario.Email = _Row("Usuario_Email").ToString
                ' Horario_Id goes through its string form before CInt, so a DBNull becomes an
                ' empty string and makes CInt throw, while a value such as "3" gives 3.
                _RegSegUsuario.Horario = CInt(_Row("Horario_Id").ToString)
                _RegSegUsuario.Cambiar_Pw_Siguiente_Ingreso = CBool(_Row("Usuario_Cambiar_Pw_Siguiente_Ingreso"))
                _RegSegUsuario.Forzar_Politica_Pw = CBool(_Row("Usuario_Forzar_Politica_Pw"))
                ' CDate throws on DBNull, so every row must supply an expiry date.
                _RegSegUsuario.Fecha_Exp_Pw = CDate(_Row("Usuario_Fecha_Exp_Pw"))
                _RegSegUsuario.Usuario_Fec_Creacion = Now
                _RegSegUsuario.Corporativo = CBool(_Row("Usuario_Corporativo"))
                _RegSegUsuario.Puede_Cambiar_Pw = CBool(_Row("Usuario_Puede_Cambiar_Pw"))
                _RegSegUsuario.Cuenta_Deshabilitada = CBool(_Row("Usuario_Cuenta_Deshabilitada"))
                _RegSegUsuario.Cuenta_Bloqueada = CBool(_Row("Usuario_Cuenta_Bloqueada"))
                ' The lock-until time is always now plus Tiempo_Bloqueo minutes, whatever the
                ' row's Cuenta_Bloqueada flag is. For example, with Tiempo_Bloqueo = 30, a user
                ' created at 10:00 gets 10:30.
                _RegSegUsuario.Cuenta_Bloqueada_Hasta = DateTime.Now.AddMinutes(DRParamSeg.Tiempo_Bloqueo)
                _RegSegUsuario.Muestra_Costos = CBool(_Row("Usuario_Muestra_Costos"))
                _RegSegUsuario.Usuario_Id_Crea = CInt(_Row("Usuario_Id_Crea"))

                ' Usuario_Id is read back from _RegSegUsuario after the insert and becomes the key
                ' of every link row. The insert must therefore leave the new id on this same
                ' record.
                _SegUsuario.Col = _RegSegUsuario
                ' One audit record serves every step of the row. The actor, role 0 and type "U"
                ' are set once here, and only the change type and the description are changed per
                ' entry.
                _Bitacora.Col.Bit_Usuario_Id = CInt(_Row("Usuario_Id_Crea"))
                _Bitacora.Col.Rol_Id = 0
                _Bitacora.Col.Bit_Tipo = "U"
                ' Passing False stops Insert_Alta_Masiva_Usuario from beginning or committing its
                ' own transaction, so the user insert belongs to the batch. A failure message
                ' containing "FOREIGN KEY" is reported as a schedule failure.
                If Not _SegUsuario.Insert_Alta_Masiva_Usuario(False) Then
                    If _SegUsuario.MSG_Error.Contains("FOREIGN KEY") Then
                        Throw New Exception("Error al crear el usuario con nombre: " & _RegSegUsuario.Nombre & ", fallo en asignar horario, línea número: " & pDatos.Rows.IndexOf(_Row) + 2)
                    Else
                        Throw New Exception("Error al crear el usuario con nombre: " & _RegSegUsuario.Nombre & ", línea número: " & pDatos.Rows.IndexOf(_Row) + 2)
                    End If
                End If

                ' The subject user id is set on the audit record only now, because the insert
                ' above is what produced it.
                _Bitacora.Col.Usuario_Id = _RegSegUsuario.Usuario_Id
                _Bitacora.Col.Bit_Tipo_Cambio = "CAMBIO"
                _Bitacora.Col.Bit_Descripcion = "Se crea usuario – Método de Alta Masiva"
                _Bitacora.Insert()

                _RegSegUsuarioxRol.Rol_Id = CInt(_Row("Rol_Id"))
                _RegSegUsuarioxRol.Usuario_Id = _RegSegUsuario.Usuario_Id
                _SegUsuarioXRol.Col = _RegSegUsuarioxRol
                ' Each link insert throws on failure with a message naming the step. That sends
                ' control to the catch, which undoes every row already processed in the batch.
                If Not _SegUsuarioXRol.Insert() Then
                    Throw New Exception("Error al crear el usuario con nombre: " & _RegSegUsuario.Nombre & ", fallo en asignar rol, línea número: " & pDatos.Rows.IndexOf(_Row) + 2)
                End If
                _Bitacora.Col.Bit_Tipo_Cambio = "ROLES"
                _Bitacora.Col.Bit_Descripcion = "Se asocia rol – Método de Alta Masiva"
                _Bitacora.Insert()

                _RegSegEmpUsuario.Usuario_Id = _RegSegUsuario.Usuario_Id
                ' The row's Emp_Id is used for the company link and again for the branch,
                ' seller-branch, chain, client and seller links.
                _RegSegEmpUsuario.Emp_Id = CInt(_Row("Emp_Id"))
                _SegEmpresaXUsuario.Col = _RegSegEmpUsuario
                If Not _SegEmpresaXUsuario.Insert() Then
                    Throw New Exception("Error al crear el usuario con nombre: " & _RegSegUsuario.Nombre & ", fallo en asignar empresa, línea número: " & pDatos.Rows.IndexOf(_Row) + 2)
                End If
                _Bitacora.Col.Bit_Tipo_Cambio = "EMPRESAS"
                _Bitacora.Col.Bit_Descripcion = "Se asocia empresa – Método de Alta Masiva"
                _Bitacora.Insert()

                _RegSegSucUsuario.Usuario_Id = _RegSegUsuario.Usuario_Id
                _RegSegSucUsuario.Emp_Id = CInt(_Row("Emp_Id"))
                _RegSegSucUsuario.Suc_Id = CInt(_Row("Suc_Id"))
                _SegSucursalXUsuario.Col = _RegSegSucUsuario
                If Not _SegSucursalXUsuario.Insert() Then
                    Throw New Exception("Error al crear el usuario con nombre: " & _RegSegUsuario.Nombre & ", fallo en asignar sucursal, línea número: " & pDatos.Rows.IndexOf(_Row) + 2)
                End If
                _Bitacora.Col.Bit_Tipo_Cambio = "SUCURSALES"
                _Bitacora.Col.Bit_Descripcion = "Se asocia sucursal – Método de Alta Masiva"
                _Bitacora.Insert()

                ' Both builders are shared across all steps and rows, so they are cleared before
                ' each new statement to drop the previous table, columns and filters.
                _Insert.Clear()
                _Query.Clear()

                ' Looks for an existing seller-branch row that matches the row's company, branch
                ' and seller.
                _Query.Selected(New TField("Consecutivo"))
                _Query.From(New TFrom("Vendedor_x_Sucursal", "A", True))
                _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Row("Emp_Id")))
                _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Row("Suc_Id")))
                _Query.Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TValue(_Row("Vendedor_Id")))
                ' Several users can share the same seller and branch, so the link is inserted only
                ' when the query finds no existing row. If Open returns False, the row fails with an
                ' error and the whole transaction is rolled back.
                If _Query.Open Then
                    If _Query.RowCount = 0 Then
                        _Insert.Table = "Vendedor_x_Sucursal"
                        _Insert.Into("Emp_Id", New TValue(_Row("Emp_Id")))
                        _Insert.Into("Suc_Id", New TValue(_Row("Suc_Id")))
                        _Insert.Into("Vendedor_Id", New TValue(_Row("Vendedor_Id")))
                        _Insert.Into("Vendedor_Fec_Actualizacion", New TValue(Now))
                        If Not _Insert.Execute Then
                            Throw New Exception("Error al crear el usuario con nombre: " & _RegSegUsuario.Nombre & ", fallo en asignar vendedor a la sucursal, línea número: " & pDatos.Rows.IndexOf(_Row) + 2)
                        End If
                        _Bitacora.Col.Bit_Tipo_Cambio = "SUCURSALES"
                        _Bitacora.Col.Bit_Descripcion = "Se asocia sucursal vs vendedor – Método de Alta Masiva"
                        _Bitacora.Insert()
                    End If
                Else
                    Throw New Exception("Error al crear el usuario con nombre: " & _RegSegUsuario.Nombre & ", fallo en asignar vendedor a la sucursal, línea número: " & pDatos.Rows.IndexOf(_Row) + 2)
                End If

                ' The chain link is keyed by company, chain and the newly created user id.
                _Insert.Clear()
                _Insert.Table = "Seg_Cadena_x_Usuario"
                _Insert.Into("Emp_Id", New TValue(_Row("Emp_Id")))
                _Insert.Into("Cadena_Id", New TValue(_Row("Cadena_Id")))
                _Insert.Into("Usuario_Id", New TValue(_RegSegUsuario.Usuario_Id))
                _Insert.Into("CxU_Fec_Actualizacion", New TValue(Now))
                If Not _Insert.Execute Then
                    Throw New Exception("Error al crear el usuario con nombre: " & _RegSegUsuario.Nombre & ", fallo en asignar cadena, línea número: " & pDatos.Rows.IndexOf(_Row) + 2)
                End If
                _Bitacora.Col.Bit_Tipo_Cambio = "CADENA"
                _Bitacora.Col.Bit_Descripcion = "Se asocia cadena – Método de Alta Masiva"
                _Bitacora.Insert()

                _Insert.Clear()
                ' The client and seller links both pair the new user with the row's company and
                ' follow the same pattern: insert, throw on failure, then write an audit entry.
                _Insert.Table = "Cliente_x_Usuario"
                _Insert.Into("Usuario_Id", New TValue(_RegSegUsuario.Usuario_Id))
                _Insert.Into("Emp_Id", New TValue(_Row("Emp_Id")))
                _Insert.Into("Cliente_Id", New TValue(_Row("Cliente_Id")))
                _Insert.Into("Ult_Fec_Acualizacion", New TValue(Now))
                If Not _Insert.Execute Then
                    Throw New Exception("Error al crear el usuario con nombre: " & _RegSegUsuario.Nombre & ", fallo en asignar cliente, línea número: " & pDatos.Rows.IndexOf(_Row) + 2)
                End If
                _Bitacora.Col.Bit_Tipo_Cambio = "CLIENTE"
                _Bitacora.Col.Bit_Descripcion = "Se asocia cliente – Método de Alta Masiva"
                _Bitacora.Insert()

                _Insert.Clear()
                _Insert.Table = "Vendedor_x_Usuario"
                _Insert.Into("Usuario_Id", New TValue(_RegSegUsuario.Usuario_Id))
                _Insert.Into("Emp_Id", New TValue(_Row("Emp_Id")))
                _Insert.Into("Vendedor_Id", New TValue(_Row("Vendedor_Id")))
                _Insert.Into("Ult_Fec_Actualizacion", New TValue(Now))
                If Not _Insert.Execute Then
                    Throw New Exception("Error al crear el usuario con nombre: " & _RegSegUsuario.Nombre & ", fallo en asignar vendedor, línea número: " & pDatos.Rows.IndexOf(_Row) + 2)
                End If
                _Bitacora.Col.Bit_Tipo_Cambio = "VENDEDOR"
                _Bitacora.Col.Bit_Descripcion = "Se asocia vendedor – Método de Alta Masiva"
                _Bitacora.Insert()

                ' Clears the insert builder so that the next row starts without leftover columns.
                _Insert.Clear()
            Next

            ' The commit is reached only after every row has passed all its steps.
            _Transaccion.Commit()
        Catch ex As Exception
            ' Any exception from any row lands here. Its message becomes the return value and the
            ' whole batch is rolled back.
            _Respuesta = ex.Message
            _Transaccion.RollBack()
        Finally
            ' The connection is closed on both success and failure, so it is not open when this
            ' method returns.
            _Transaccion.Conexion.Close()
        End Try
        Return _Respuesta
    End Function

    ''' <summary>
    ''' Inserts the user held in Col and then its schedule link, stopping at the first failure. With
    ''' pRequiereCommit True, the method runs its own transaction. With False, it relies on a
    ''' transaction the caller has already begun and leaves the commit or rollback to that caller.
    ''' Failure is reported as False, with the text kept in _MsgError.
    ''' </summary>
    Public Function Insert_Alta_Masiva_Usuario(Optional pRequiereCommit As Boolean = True) As Boolean
        Try
            If pRequiereCommit Then _Transaccion.BeginTransaction()

            ' The schedule link is attempted only after the user row has been inserted.
            If Not Insertar_Alta_Masiva_Usuario() Then Throw New Exception(_MsgError)

            If Not Insertar_Horario_x_Usuario() Then Throw New Exception(_MsgError)

            If pRequiereCommit Then _Transaccion.Commit()

            Return True

        Catch ex As Exception

            ' The error is logged through Save_Msg and kept in _MsgError. A rollback happens here
            ' only when this call owns the transaction.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            If pRequiereCommit Then _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disables the account of pUsuario_Id. It first applies each cleanup the security parameters
    ''' enable, in this order: remove roles, assign the inactive role, remove menu options, remove
    ''' branches. It then marks the account disabled, all in one transaction, with every audit entry
    ''' attributed to pUsuario_Id_Deshabilita. It returns "" on success, the failing helper's
    ''' MSG_Error when a step reports failure, or a fixed message when an exception is thrown.
    ''' </summary>
    Public Function Seg_Usuario_Deshabilitar_Cuenta(ByVal pConexion As String, ByVal pUsuario_Id As Integer, ByVal pUsuario_Id_Deshabilita As Integer) As String
        Dim _Msg As String = ""
        Try
            Dim _regParamSeg As TRegParamSeguridad = New TRegParamSeguridad
            Dim _ParamSeg As New TParametrosSeguridad(_Transaccion.Conexion)
            Try
                ' The parameters are read before the transaction starts. If none are found, every
                ' flag of the new record is used as it is.
                If _ParamSeg.ListKey Then
                    _regParamSeg = _ParamSeg.Col
                End If

                _Transaccion.BeginTransaction()

                Dim _SegUsuario As New TSegUsuario(_Transaccion.Conexion)
                Dim _SegUsuarioXRol As New TSegUsuarioXRol(_Transaccion.Conexion)
                Dim _Bitacora As New TSegBitacoraRolUsuario(_Transaccion.Conexion)

                ' Only Usuario_Id is set on this helper. The Eliminar_ and Actualizar_ calls below
                ' run on this helper instance.
                _SegUsuario.Col.Usuario_Id = pUsuario_Id
                _Bitacora.Col.Bit_Usuario_Id = pUsuario_Id_Deshabilita
                _Bitacora.Col.Usuario_Id = pUsuario_Id
                _Bitacora.Col.Rol_Id = 0
                _Bitacora.Col.Bit_Tipo = "U"

                ' When both role flags are set, the removal step runs first and the inactive role
                ' is added after it.
                If _regParamSeg.Deshabilitar_Cuenta_Roles Then
                    If Not _SegUsuario.Eliminar_Roles_x_Usuario Then
                        ' When a step reports failure, the transaction is rolled back here and the
                        ' helper's message is returned. The Finally below still closes the
                        ' connection.
                        _Transaccion.RollBack()
                        Return _SegUsuario.MSG_Error
                    End If
                    _Bitacora.Col.Bit_Tipo_Cambio = "ROLES"
                    _Bitacora.Col.Bit_Descripcion = "Se desligan Roles – Política al deshabilitar usuario"
                    _Bitacora.Insert()
                End If

                If _regParamSeg.Deshabilitar_Cuenta_Asignar_Rol Then
                    'Si esta marcado la opcion de Asignar Rol Inactivo en los
                    'Parametros de Seguridad, se le asigna el rol configurado
                    _SegUsuarioXRol.Col.Usuario_Id = pUsuario_Id
                    _SegUsuarioXRol.Col.Rol_Id = _regParamSeg.Deshabilitar_Cuenta_Asignar_Rol_Id
                    If Not _SegUsuarioXRol.Insert Then
                        _Transaccion.RollBack()
                        Return _SegUsuarioXRol.MSG_Error
                    End If
                    _Bitacora.Col.Bit_Tipo_Cambio = "ROLES"
                    _Bitacora.Col.Bit_Descripcion = "Se Asigna Rol Inactivo – Política al deshabilitar usuario"
                    _Bitacora.Insert()
                End If

                If _regParamSeg.Deshabilitar_Cuenta_Permisos Then
                    If Not _SegUsuario.Eliminar_Menu_Opciones_x_Usuario Then
                        _Transaccion.RollBack()
                        Return _SegUsuario.MSG_Error
                    End If
                    _Bitacora.Col.Bit_Tipo_Cambio = "OPCIONES"
                    _Bitacora.Col.Bit_Descripcion = "Se Desactivan Permisos – Política al deshabilitar usuario"
                    _Bitacora.Insert()
                End If

                If _regParamSeg.Deshabilitar_Cuenta_Sucursales Then
                    If Not _SegUsuario.Eliminar_Sucursales_x_Usuario Then
                        _Transaccion.RollBack()
                        Return _SegUsuario.MSG_Error
                    End If
                    _Bitacora.Col.Bit_Tipo_Cambio = "SUCURSALES"
                    _Bitacora.Col.Bit_Descripcion = "Se desligan Sucursales – Política al deshabilitar usuario"
                    _Bitacora.Insert()
                End If

                ' The account row itself is updated last, only after every enabled cleanup has
                ' succeeded, with pUsuario_Id_Deshabilita passed as the acting user.
                If Not _SegUsuario.Actualizar_Deshabilitar_Usuario(pUsuario_Id_Deshabilita) Then
                    _Transaccion.RollBack()
                    Return _SegUsuario.MSG_Error
                End If
                _Bitacora.Col.Bit_Tipo_Cambio = "CAMBIO"
                _Bitacora.Col.Bit_Descripcion = "Se deshabilita la cuenta de usuario"
                _Bitacora.Insert()

                _Transaccion.Commit()
            Catch ex As Exception
                ' Any exception rolls back and returns a fixed message instead of the exception
                ' text.
                _Transaccion.RollBack()
                Return "Error al deshabilitar el usuario"
            Finally
                _Transaccion.Conexion.Close()
            End Try
        Catch ex As Exception
            _Msg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Msg
    End Function

    ''' <summary>
    ''' Logically deletes the user whose id is in _Cols.Usuario_Id. It deletes their menu options,
    ''' menus, schedule, password history, chain links and company links, in that order. It then
    ''' flags the Seg_Usuario row as deleted and blanks both fingerprints. It neither begins,
    ''' commits nor rolls back a transaction. A failing step stops the sequence and returns False,
    ''' with the text in _MsgError.
    ''' </summary>
    Public Function Remove_Usuario_Seguridad_Masiva(ByVal pUsuario_Elimina As Integer) As Boolean
        Dim _RegParamSeguridad As New TRegParamSeguridad
        Dim _Parametro As New TParametrosSeguridad(_Transaccion.Conexion)
        Dim _Delete As New TDelete(_Transaccion.Conexion)
        Dim _Update As New TUpdate(_Transaccion.Conexion)
        Dim _Bitacora As New TSegBitacoraRolUsuario(_Transaccion.Conexion)
        Dim _SegUsuario As New TSegUsuario(_Transaccion.Conexion)
        Dim _SegUsuarioXRol As New TSegUsuarioXRol(_Transaccion.Conexion)

        If _Parametro.ListKey Then
            _RegParamSeguridad = _Parametro.Col
        End If

        Try
            ' The actor is pUsuario_Elimina and the subject is _Cols.Usuario_Id. Both stay fixed
            ' for every audit entry below.
            _Bitacora.Col.Bit_Usuario_Id = pUsuario_Elimina
            _Bitacora.Col.Usuario_Id = _Cols.Usuario_Id
            _Bitacora.Col.Rol_Id = 0
            _Bitacora.Col.Bit_Tipo = "U"

            'Eliminar de Seg_Menu_Opciones_x_Usuario
            _Delete.Table = "Seg_Menu_Opciones_x_Usuario"
            ' Each delete filters only on Usuario_Id, so every row the user has in that table is
            ' removed.
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Not _Delete.Execute() Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(Me.MSG_Error)
            End If
            _Bitacora.Col.Bit_Tipo_Cambio = "OPCIONES"
            _Bitacora.Col.Bit_Descripcion = "Se desligan opciones – Política al Eliminar usuario"
            _Bitacora.Insert()

            'Eliminar de Seg_Menu_x_Usuario
            _Delete.Clear()
            _Delete.Table = "Seg_Menu_x_Usuario"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Not _Delete.Execute() Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(Me.MSG_Error)
            End If
            _Bitacora.Col.Bit_Tipo_Cambio = "OPCIONES"
            _Bitacora.Col.Bit_Descripcion = "Se desligan menus – Política al Eliminar usuario"
            _Bitacora.Insert()

            'Eliminar de Seg_Horario_x_Usuario
            _Delete.Clear()
            _Delete.Table = "Seg_Horario_x_Usuario"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Not _Delete.Execute() Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(Me.MSG_Error)
            End If
            _Bitacora.Col.Bit_Tipo_Cambio = "HORARIO"
            _Bitacora.Col.Bit_Descripcion = "Se desligan horario – Política al Eliminar usuario"
            _Bitacora.Insert()

            'Eliminar de Seg_Password_Historico
            _Delete.Clear()
            _Delete.Table = "Seg_Password_Historico"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Not _Delete.Execute() Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(Me.MSG_Error)
            End If
            _Bitacora.Col.Bit_Tipo_Cambio = "CLAVE"
            _Bitacora.Col.Bit_Descripcion = "Se desligan contraseñas historicas – Política al Eliminar usuario"
            _Bitacora.Insert()

            'Eliminar de Seg_Cadena_x_Usuario
            _Delete.Clear()
            _Delete.Table = "Seg_Cadena_x_Usuario"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Not _Delete.Execute() Then Throw New Exception(_Delete.MSG_Error)
            _Bitacora.Col.Bit_Tipo_Cambio = "CADENA"
            _Bitacora.Col.Bit_Descripcion = "Se desligan Cadenas – Política al Eliminar usuario"
            _Bitacora.Insert()

            'Eliminar de Seg_Empresa_x_Usuario
            _Delete.Clear()
            _Delete.Table = "Seg_Empresa_x_Usuario"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Not _Delete.Execute() Then Throw New Exception(_Delete.MSG_Error)
            _Bitacora.Col.Bit_Tipo_Cambio = "EMPRESA"
            _Bitacora.Col.Bit_Descripcion = "Se desligan Empresas – Política al Eliminar usuario"
            _Bitacora.Insert()

            'Update a la tabla de Seg_Usuario
            _Update.Clear()
            ' The user row is kept, not deleted. It is flagged as deleted, with who deleted it and
            ' when.
            _Update.Table = "Seg_Usuario"
            _Update.SetValue("Usuario_Eliminado", New TValue(True))
            _Update.SetValue("Usuario_Id_Elimina", New TValue(pUsuario_Elimina))
            _Update.SetValue("Usuario_Fec_Eliminado", New TValue(Now))
            _Update.SetValue("Usuario_Fec_Actualizacion", New TValue(Now))
            ' Both the text fingerprint columns and the varbinary ones are blanked. The varbinary
            ' columns receive the SQL expression CAST('' AS VARBINARY) as a TField, so the
            ' database itself produces the empty binary value.
            _Update.SetValue("Usuario_Huella1", New TValue(""))
            _Update.SetValue("Usuario_Huella2", New TValue(""))
            _Update.SetValue("Usuario_Fec_Elimina_Huella", New TValue(Now))
            _Update.SetValue("Usuario_Huella1_Varbinary", New TField("", "CAST('' AS VARBINARY)"))
            _Update.SetValue("Usuario_Huella2_Varbinary", New TField("", "CAST('' AS VARBINARY)"))
            _Update.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Not _Update.Execute() Then
                _MsgError = _Update.MSG_Error
                Throw New Exception(Me.MSG_Error)
            End If
            ' Two audit entries follow the single update, one for the fingerprints and one for the
            ' user deletion. Both are written only after the update succeeded.
            _Bitacora.Col.Bit_Tipo_Cambio = "HUELLA"
            _Bitacora.Col.Bit_Descripcion = "Se eliminan huellas – Política al Eliminar usuario"
            _Bitacora.Insert()

            _Bitacora.Col.Bit_Tipo_Cambio = "USUARIO"
            _Bitacora.Col.Bit_Descripcion = "Se elimima usuario – Política al Eliminar usuario"
            _Bitacora.Insert()

            Return True
        Catch ex As Exception
            ' The message is logged and kept in _MsgError, and False tells the caller to read it.
            ' No rollback is attempted here.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
