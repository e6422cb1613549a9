' Adds to TSegUsuario the operations that remove a user's security data, clear fingerprints,
' record connections and check menu permissions, working on the user whose Usuario_Id is loaded in
' _Cols and on the connection held by _Transaccion. Both removal methods open a transaction, call
' GuardarBitacoraBorrar first, run each statement in order and commit only if every step
' succeeded. Any failure is thrown, logged through MENSAJES.Metodos.Save_Msg, stored in _MsgError
' and rolled back. The query methods build a TQuery, treat a False Open as an error and at least
' one row as permission granted. Each method catches exceptions and returns False instead of
' letting them escape.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Marks the user as deleted without removing its Seg_Usuario row. The menu, menu-option,
    ''' schedule and password-history rows for _Cols.Usuario_Id are physically deleted, while the
    ''' user row gets the deletion flag, the deleting user and timestamps. Role, company and branch
    ''' links stay, unlike in Remove_Usiario_Seguridad_Licencias_Sin_Rol. _Cols.Usuario_Id must
    ''' already hold the target user.
    ''' </summary>
    Public Function Remove_Usuario_Seguridad_x_Bit(ByVal pUsuario_Elimina As Integer) As Boolean
        Try
            ' The transaction opens before the audit write so that GuardarBitacoraBorrar and every
            ' statement below commit or roll back together.
            _Transaccion.BeginTransaction()

            ' A failed audit write aborts before anything is deleted, and the message it left in
            ' _MsgError becomes the exception text.
            If GuardarBitacoraBorrar() = False Then
                Throw New Exception(_MsgError)
            End If

            ' One TDelete is reused for all four tables, and the TUpdate is what changes the
            ' Seg_Usuario row.
            Dim _Delete As New TDelete(_Transaccion.Conexion)
            Dim _delUsuario As New TUpdate(_Transaccion.Conexion)

            _Delete.Table = "Seg_Menu_Opciones_x_Usuario"
            ' This pattern repeats below: when Execute returns False, the command's MSG_Error is
            ' copied into _MsgError and an exception jumps to the catch, which rolls back.
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If _Delete.Execute() = False Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            ' Clear resets the command before it is pointed at the next table, so nothing from the
            ' previous statement is carried over.
            _Delete.Clear()
            _Delete.Table = "Seg_Menu_x_Usuario"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If _Delete.Execute() = False Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            _Delete.Clear()
            _Delete.Table = "Seg_Horario_x_Usuario"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If _Delete.Execute() = False Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            _Delete.Clear()
            _Delete.Table = "Seg_Password_Historico"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If _Delete.Execute() = False Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            ' The row is updated, not deleted, so it and its Usuario_Id remain with
            ' Usuario_Eliminado set to True.
            _delUsuario.Clear()
            _delUsuario.Table = "Seg_Usuario"
            _delUsuario.SetValue("Usuario_Eliminado", New TValue(True))
            _delUsuario.SetValue("Usuario_Id_Elimina", New TValue(pUsuario_Elimina))
            ' Each Now call reads the clock separately, so these timestamps can differ slightly.
            _delUsuario.SetValue("Usuario_Fec_Eliminado", New TValue(Now))
            _delUsuario.SetValue("Usuario_Fec_Actualizacion", New TValue(Now))
            _delUsuario.SetValue("Usuario_Fec_Elimina_Huella", New TValue(Now))
            ' The fingerprints are cleared in the same update, inside _Transaccion, so a RollBack
            ' restores them with the rest.
            _delUsuario.SetValue("Usuario_Huella1_Varbinary", New TField("", "CAST('' AS VARBINARY)"))
            _delUsuario.SetValue("Usuario_Huella2_Varbinary", New TField("", "CAST('' AS VARBINARY)"))
            _delUsuario.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            If _delUsuario.Execute() = False Then
                _MsgError = _delUsuario.MSG_Error
                Throw New Exception(MSG_Error)

            End If

            ' Reached only when the audit write and all five statements succeeded.
            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            ' Logged with the exception source, kept in _MsgError for the caller and undone by
            ' RollBack before returning False.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Physically deletes the user and every row keyed by its Usuario_Id in the menu-option, menu,
    ''' role, schedule, password-history, company and branch tables, in one transaction after the
    ''' audit write. Nothing of the user remains, and no deleting user is recorded. Failure handling
    ''' matches Remove_Usuario_Seguridad_x_Bit.
    ''' </summary>
    Public Function Remove_Usiario_Seguridad_Licencias_Sin_Rol() As Boolean
        Try
            _Transaccion.BeginTransaction()

            If GuardarBitacoraBorrar() = False Then
                Throw New Exception(_MsgError)
            End If

            Dim _Delete As New TDelete(_Transaccion.Conexion)

            _Delete.Table = "Seg_Menu_Opciones_x_Usuario"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If _Delete.Execute() = False Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            _Delete.Clear()
            _Delete.Table = "Seg_Menu_x_Usuario"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If _Delete.Execute() = False Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            _Delete.Clear()
            _Delete.Table = "Seg_Usuario_x_Rol"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If _Delete.Execute() = False Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            _Delete.Clear()
            _Delete.Table = "Seg_Horario_x_Usuario"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If _Delete.Execute() = False Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            _Delete.Clear()
            _Delete.Table = "Seg_Password_Historico"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If _Delete.Execute() = False Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(MSG_Error)
            End If


            _Delete.Clear()
            _Delete.Table = "Seg_Empresa_x_Usuario"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If _Delete.Execute() = False Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            _Delete.Clear()
            _Delete.Table = "Seg_Sucursal_x_Usuario"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If _Delete.Execute() = False Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            ' Seg_Usuario goes last, after every other table keyed by the same Usuario_Id, so no
            ' such row is left referring to a removed user.
            _Delete.Clear()
            _Delete.Table = "Seg_Usuario"
            _Delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If _Delete.Execute() = False Then
                _MsgError = _Delete.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks that the database answers by opening a query that selects only GETDATE(). The
    ''' returned value is never read. A failure is stored in _MsgError but is not logged through
    ''' Save_Msg.
    ''' </summary>
    Public Function ValidarEco() As Boolean
        Try
            Dim QUERY As New TQuery(_Transaccion.Conexion)
            With QUERY
                .Selected(New TField("GETDATE()"))
                If .Open() = True Then
                    Return True
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records a connection only when BuscarUsuarioTokenTemporal succeeds. If the search fails,
    ''' InsertarConexion is never called and the result is False.
    ''' </summary>
    Public Function Obtiene_Token_Temporal(ByVal pModulo_Id As Integer) As Boolean
        Try

            If BuscarUsuarioTokenTemporal() Then
                If InsertarConexion() = True Then
                    Return True
                Else
                    Return False
                End If

            End If
            Return False
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' In a Boolean function, Return Nothing yields False, so an exception reports the same
            ' result as a failed search.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calls InsertarConexion directly, without the token search. Both Return Nothing paths yield
    ''' False.
    ''' </summary>
    Public Function Crear_Token_OffLine(ByVal pModulo_Id As Integer) As Boolean
        Try
            If InsertarConexion() = True Then
                Return True
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps Eliminar_Usuario_Huellas2 in a transaction on _Transaccion. A False result becomes an
    ''' exception carrying its _MsgError, which is logged and rolled back.
    ''' </summary>
    Public Function ModifyFingerPrint(ByVal pUsuario_Id_Elimina As Integer) As Boolean

        Try


            _Transaccion.BeginTransaction()

            If Not Eliminar_Usuario_Huellas2(pUsuario_Id_Elimina) Then
                Throw New Exception(_MsgError)
            End If


            _Transaccion.Commit()
            Return True


        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clears both fingerprint columns of the user in _Cols.Usuario_Id and stamps the update and
    ''' removal dates. It then inserts a TSegBitacoraRolUsuario entry of type "U", change "HUELLA",
    ''' with Rol_Id 0 and pUsuario_Id_Elimina as the acting user. Errors are only stored in
    ''' _MsgError, and logging is left to the caller.
    ''' </summary>
    Public Function Eliminar_Usuario_Huellas2(ByVal pUsuario_Id_Elimina As Integer) As Boolean
        Try

            ' The UPDATE runs on a new SqlConnection opened from the connection string of
            ' _Transaccion.Conexion rather than through TUpdate. The Using block closes it.
            Using cn As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Dim gfhuella As Byte() = System.Text.Encoding.ASCII.GetBytes("")
                Dim cmu As New SqlClient.SqlCommand("UPDATE Seg_Usuario Set  Usuario_Huella1_Varbinary=@Huella1 , Usuario_Huella2_Varbinary=@Huella2 , " & _
                                                    "Usuario_Fec_Actualizacion=@Usuario_Fec_Actualizacion, " & _
                                                    "Usuario_Fec_Elimina_Huella=@Usuario_Fec_Elimina_Huella " & _
                                                    "WHERE Usuario_Id =@Usuario_Id", cn)


                cmu.Parameters.Add("@Huella1", SqlDbType.VarBinary).Value = gfhuella
                cmu.Parameters.Add("@Huella2", SqlDbType.VarBinary).Value = gfhuella
                cmu.Parameters.Add("@Usuario_Id", SqlDbType.SmallInt).Value = Convert.ToInt32(_Cols.Usuario_Id)
                cmu.Parameters.Add("@Usuario_Fec_Actualizacion", SqlDbType.DateTime).Value = Now
                cmu.Parameters.Add("@Usuario_Fec_Elimina_Huella", SqlDbType.DateTime).Value = Now
                cmu.Connection.Open()
                cmu.ExecuteNonQuery()
            End Using

            Dim _Accion As New TSegBitacoraRolUsuario(_Transaccion.Conexion)
            _Accion.Col.Bit_Usuario_Id = pUsuario_Id_Elimina
            _Accion.Col.Rol_Id = 0
            _Accion.Col.Bit_Tipo = "U"
            _Accion.Col.Usuario_Id = _Cols.Usuario_Id
            _Accion.Col.Bit_Tipo_Cambio = "HUELLA"
            _Accion.Col.Bit_Descripcion = "Eliminación de Huella"

            _Accion.Insert()


            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Grants access when any role linked to pUsuario_Id in Seg_Usuario_x_Rol has pMenu of pModulo
    ''' in Seg_Menu_x_Rol. The last Where joins the tables by comparing B.Rol_Id with the field
    ''' A.Rol_Id. For example, a user holding roles 2 and 5 passes if either role lists the menu. On
    ''' success _Cols.Mensaje is cleared; otherwise the reason goes to _MsgError and is logged under
    ''' "Usuario_Login".
    ''' </summary>
    Public Function Permiso_Modulo_Rol_Usuario(ByVal pModulo As Integer, ByVal pMenu As Integer, ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            With _Query
                .Selected(New TField("B", "Menu_Id"))
                .From(New TFrom("Seg_Usuario_x_Rol", "A", True))
                .From(New TFrom("Seg_Menu_x_Rol", "B", True))
                .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
                .Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo))
                .Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu))
                .Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TField("A", "Rol_Id"))
                If .Open() = True Then
                    If _Query.RowCount > 0 Then
                        _Cols.Mensaje = ""
                        Return True
                    End If
                    ' An empty result is raised as an exception so it takes the same logging path
                    ' as a query error.
                    Throw New Exception("El usuario no tiene permisos para ingresar al módulo")

                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Usuario_Login")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same check against the per-user grants in Seg_Menu_x_Usuario, requiring one row that matches
    ''' module, menu, pRol_Id and pUsuario_Id together.
    ''' </summary>
    Public Function Permiso_Modulo(ByVal pModulo As Integer, ByVal pMenu As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            With _Query
                .Selected(New TField("A", "Menu_Id"))
                .From(New TFrom("Seg_Menu_x_Usuario", "A", True))
                .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo))
                .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu))
                .Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
                If .Open() = True Then
                    If _Query.RowCount > 0 Then
                        _Cols.Mensaje = ""
                        Return True
                    End If
                    Throw New Exception("El usuario no tiene permisos para ingresar al módulo")

                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Usuario_Login")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks in Seg_Menu_x_Usuario for a row of _Cols.Usuario_Id on pModulo_Id and pMenu_Id whose
    ''' Rol_Id is not 0. No matching row returns False with "No hay datos" and is not logged. Only a
    ''' failed Open reaches Save_Msg.
    ''' </summary>
    Public Function Verifica_Permisos(ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer) As Boolean
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            With _Tabla
                .Selected(New TField("SMU", "Usuario_Id", "Usuario"))
                .From(New TFrom("Seg_Menu_x_Usuario", "SMU", True))
                .Where(New TField("SMU", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
                .Where(New TField("SMU", "Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu_Id))
                .Where(New TField("SMU", "Rol_Id"), OperadoresFiltros.Diferente, New TValue(0))
                .Where(New TField("SMU", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                If .Open = True Then
                    If _Tabla.RowCount = 0 Then
                        _MsgError = "No hay datos"
                        Return False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return True
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
End Namespace
