' Maintains user security data for the Seg_Usuario table and its related tables. It saves a user's
' company and chain assignments in one transaction, checks login credentials, writes the
' failed-attempt and lockout columns, lists users for fingerprint and billing-permission screens,
' and stores fingerprint data for users and employees. Most methods build statements with the
' query-builder classes on the shared _Transaccion connection and report failure by returning
' False with text in _MsgError. Read methods call Clear, add the result table to _Data and set
' _Eof from the row count. The three lockout helpers filter on _Cols.Usuario_Id, which
' Usuario_Valido fills, so that id must belong to the intended user before they run.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits TManagerTable

    ''' <summary>
    ''' Rewrites a user's company and chain assignments as a whole set: both association tables are
    ''' emptied for pUsuario_Id, then rows are inserted from the "Empresas" and "Cadenas" tables of
    ''' pDatos. Any failed step throws, and the Catch rolls everything back and returns False.
    ''' </summary>
    Public Function SalvarLocalizacionesFAS(ByVal pDatos As DataSet, ByVal pUsuario_Id As Integer) As Boolean
        Dim Borrar As TDelete
        Dim Filas As DataRow
        Dim Item_Insert As TInsert

        Try
            ' The transaction opens before the deletes so deletes and inserts commit together; if
            ' an insert fails, the rollback also restores the deleted rows.
            _Transaccion.BeginTransaction()
            Borrar = New TDelete(_Transaccion.Conexion)

            Borrar.Table = "Seg_Cadena_x_Usuario"
            Borrar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            If Not Borrar.Execute() Then Throw New Exception(Borrar.MSG_Error)

            ' The same delete object is reused for the second table, so Clear is called before its
            ' table and filter are set again.
            Borrar.Clear()
            Borrar.Table = "Seg_Empresa_x_Usuario"
            Borrar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            If Not Borrar.Execute() Then Throw New Exception(Borrar.MSG_Error)

            ' When pDatos is Nothing, or a table is missing or has zero rows, its inserts are
            ' skipped but the commit still runs. For example, passing Nothing leaves the user with
            ' no companies and no chains.
            If Not IsNothing(pDatos) Then
                If Not IsNothing(pDatos.Tables("Empresas")) Then
                    If pDatos.Tables("Empresas").Rows.Count > 0 Then
                        Item_Insert = New TInsert(_Transaccion.Conexion)
                        For Each Filas In pDatos.Tables("Empresas").Rows
                            Item_Insert.Table = "Seg_Empresa_x_Usuario"
                            ' Each Empresas row must have an Emp_Id column; DataRow indexing
                            ' throws for a missing column, which leads to rollback.
                            Item_Insert.Into("Emp_Id", New TValue(Filas("Emp_Id")))
                            Item_Insert.Into("Usuario_Id", New TValue(pUsuario_Id))
                            ' Now is evaluated per row, so rows inserted in one call can carry
                            ' slightly different timestamps.
                            Item_Insert.Into("ExU_Fec_Actualizacion", New TValue(Now))

                            If Not Item_Insert.Execute() Then Throw New Exception(Item_Insert.MSG_Error)
                            Item_Insert.Clear()
                        Next
                    End If
                End If

                If Not IsNothing(pDatos.Tables("Cadenas")) Then
                    If pDatos.Tables("Cadenas").Rows.Count > 0 Then
                        Item_Insert = New TInsert(_Transaccion.Conexion)
                        ' Cadenas rows need both Emp_Id and Cadena_Id; the user id always comes
                        ' from the parameter, never from the row.
                        For Each Filas In pDatos.Tables("Cadenas").Rows
                            Item_Insert.Table = "Seg_Cadena_x_Usuario"
                            Item_Insert.Into("Emp_Id", New TValue(Filas("Emp_Id")))
                            Item_Insert.Into("Cadena_Id", New TValue(Filas("Cadena_Id")))
                            Item_Insert.Into("Usuario_Id", New TValue(pUsuario_Id))
                            Item_Insert.Into("CxU_Fec_Actualizacion", New TValue(Now))

                            If Not Item_Insert.Execute() Then Throw New Exception(Item_Insert.MSG_Error)
                            Item_Insert.Clear()
                        Next
                    End If
                End If
            End If
            ' The commit is reached only after every delete and insert has succeeded.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' The message is logged with ex.Source and kept in _MsgError before the rollback.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes pIntento as given and neither reads nor adds to the stored count, so the caller
    ''' supplies the new attempt number. The target row is _Cols.Usuario_Id. A failure returns False
    ''' with the builder's message in _MsgError.
    ''' </summary>
    Private Function AumentaIntento(ByVal pIntento As Integer) As Boolean
        Dim Update As New TUpdate(_Transaccion.Conexion)

        Update.Table = "Seg_Usuario"
        Update.SetValue("Usuario_Intento", New TValue(pIntento))

        Update.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
        If Update.Execute Then
            Return True
        Else
            _MsgError = Update.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Locks the account and resets Usuario_Intento to 0, so counting starts again after the lock.
    ''' The lock end is now plus pTiempoBloqueo minutes: 15 at 10:00 gives 10:15, and 0 gives the
    ''' current time.
    ''' </summary>
    Private Function BloqueoCuentaXIntenoFallido(ByVal pTiempoBloqueo As Integer) As Boolean
        Dim Update As New TUpdate(_Transaccion.Conexion)
        Dim Fecha As DateTime = Now.AddMinutes(pTiempoBloqueo)

        Update.Table = "Seg_Usuario"
        Update.SetValue("Usuario_Cuenta_Bloqueada", New TValue(1))
        Update.SetValue("Usuario_Intento", New TValue(0))
        Update.SetValue("Usuario_Cuenta_Bloqueada_Hasta", New TValue(Fecha))

        Update.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
        If Update.Execute Then
            Return True
        Else
            _MsgError = Update.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Clears the lock flag and writes 1900-01-01 as the lock end. Usuario_Intento is left
    ''' unchanged here.
    ''' </summary>
    Private Function DesBloqueoCuentaXIntenoFallido() As Boolean
        Dim Update As New TUpdate(_Transaccion.Conexion)

        Update.Table = "Seg_Usuario"
        Update.SetValue("Usuario_Cuenta_Bloqueada", New TValue(0))
        Update.SetValue("Usuario_Cuenta_Bloqueada_Hasta", New TValue(CDate("1900-01-01")))

        Update.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
        If Update.Execute Then
            Return True
        Else
            _MsgError = Update.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Both login and AES-encrypted password are in the WHERE clause, so a returned row means both
    ''' matched, and its Usuario_Id is stored in _Cols. When no row matches, the method still
    ''' returns True and sets _Cols.Mensaje instead. False is returned only when the query itself
    ''' fails, so callers must check Mensaje to tell a match from a miss.
    ''' </summary>
    Public Function Usuario_Valido(ByVal pLogin As String, ByVal pPassword As String) As Boolean
        Dim Q1 As New TQuery(_Transaccion.Conexion)

        ' Mensaje is cleared first so a message left by an earlier call is not read as this call's
        ' result.
        _Cols.Mensaje = ""
        With Q1
            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Usuario_Password"))
            .Selected(New TField("A", "Usuario_Cuenta_Deshabilitada"))
            .Selected(New TField("A", "Usuario_Cuenta_Bloqueada"))
            .Selected(New TField("A", "Usuario_Intento"))
            .From(New TFrom("Seg_Usuario", "A", True))
            .Where(New TField("Usuario_Login"), OperadoresFiltros.Igual, New TValue(pLogin))
            ' Always compares with EncriptarAES, unlike Valida_Usuario and Usuario_Valido_Huella,
            ' which choose the encryption from an AES flag.
            .Where(New TField("Usuario_Password"), OperadoresFiltros.Igual, New TValue(EncriptarAES(pPassword)))
        End With

        If Q1.Open Then
            If Q1.Data.Rows.Count > 0 Then
                _Cols.Usuario_Id = Q1.Data.Rows(0).Item("Usuario_Id")
                Return True
            Else
                _Cols.Mensaje = ""
                _Cols.Mensaje = "Usuario NO Existe"
                Return True
            End If
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Usuario_Valido")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Unites two user lists with aliased columns Id and Nombre. The first holds users with a
    ''' direct menu row where Modulo_Id is 4. The second holds users whose role has a menu row with
    ''' Modulo_Id 2 and Menu_Id 4. Both branches select the same two aliases so the union columns
    ''' line up.
    ''' </summary>
    Public Function Seleccionar_Usuario_Permisos_Facturacion() As Boolean

        Try

            Dim uni As New TUnion(_Transaccion.Conexion)
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Dim Q2 As New TQuery(_Transaccion.Conexion)

            'Construido de sentencias...
            With Q1
                ' The alias argument carries the distinct keyword ahead of U, so each branch
                ' returns a user only once.
                .Selected(New TField("distinct U", "Usuario_Id", "Id"))
                .Selected(New TField("U", "Usuario_Nombre", "Nombre"))
                .From(New TFrom("Seg_Usuario", "U", True))
                .From(New TFrom("Seg_Menu_x_Usuario", "M", True))
                .Where(New TField("M", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(4))
                ' The join is expressed as a field-to-field equality in the filter rather than a
                ' join clause.
                .Where(New TField("M", "Usuario_Id"), OperadoresFiltros.Igual, New TField("U", "Usuario_Id"))
            End With

            With Q2
                .Selected(New TField("distinct U", "Usuario_Id", "Id"))
                .Selected(New TField("U", "Usuario_Nombre", "Nombre"))
                .From(New TFrom("Seg_Usuario", "U", True))
                .From(New TFrom("Seg_Usuario_x_Rol", "R", True))
                .From(New TFrom("Seg_Menu_x_Rol", "M", True))
                .Where(New TField("M", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(2))
                .Where(New TField("M", "Menu_Id"), OperadoresFiltros.Igual, New TValue(4))
                .Where(New TField("M", "Rol_Id"), OperadoresFiltros.Igual, New TField("R", "Rol_Id"))
                .Where(New TField("R", "Usuario_Id"), OperadoresFiltros.Igual, New TField("U", "Usuario_Id"))
                .OrdenBy(New TField("U", "Usuario_Nombre"))
            End With

            uni.Aplicar_Union_All = False
            uni.AddSql(Q1)
            uni.AddSql(Q2)

            If uni.Open Then
                ' An empty result still returns True, with _Eof set.
                _Eof = uni.RowCount <= 0
                Clear()
                _Data.Tables.Add(uni.Data)
                _MsgError = ""
                Return True
            Else
                Throw New Exception(uni.MSG_Error)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Seleccionar_Usuario_Permisos_Facturacion")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads every user, with no filter, as Id, Nombre, Login and both text fingerprint columns,
    ''' ordered by name. After loading, _Cols.Initialize is called.
    ''' </summary>
    Public Function Lista_Usuarios_Huella() As Boolean

        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)

            With Q1
                .Selected(New TField("A", "Usuario_Id", "Id"))
                .Selected(New TField("A", "Usuario_Nombre", "Nombre"))
                .Selected(New TField("A", "Usuario_Login", "Login"))
                .Selected(New TField("A", "Usuario_Huella1", "Huella1"))
                .Selected(New TField("A", "Usuario_Huella2", "Huella2"))
                .From(New TFrom("Seg_Usuario", "A", True))
                .OrdenBy(New TField("A", "Usuario_Nombre"))
            End With

            If Q1.Open Then
                _Eof = Q1.RowCount <= 0
                Clear()
                _Data.Tables.Add(Q1.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If
            ' Reached only when Open returns False; exceptions go to the Catch instead.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Lista_Usuarios_Huella")
            _MsgError = Q1.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista_Usuarios_Huella")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' When ExisteLogin is True, nothing is written and False is returned with a message. Otherwise
    ''' both text fingerprint columns and the update date are set for pUsuario_id. Failures here are
    ''' not passed to Save_Msg.
    ''' </summary>
    Public Function Actualizar_Usuario_Huellas(ByVal pUsuario_id As Integer, ByVal pHuella1 As String, ByVal pHuella2 As String) As Boolean
        Try
            If Me.ExisteLogin = True Then
                _MsgError = "El login ya existe, indique un nuevo login"
                Return False
            Else
                Dim Q1 As New TUpdate(_Transaccion.Conexion)

                With Q1
                    .Table = "Seg_Usuario"
                    .SetValue("Usuario_Huella1", New TValue(pHuella1))
                    .SetValue("Usuario_Huella2", New TValue(pHuella2))
                    .SetValue("Usuario_Fec_Actualizacion", New TValue(Now))
                    .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_id))
                End With

                If Q1.Execute Then
                    Return True
                Else
                    _MsgError = Q1.MSG_Error
                    Return False
                End If
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the row for _Cols.Login with constant columns Rol_Nombre "" and Horario_Id 1 and a
    ''' computed ValidacionPassword of 1 or 0. The password is not in the filter, so a row comes
    ''' back whenever the login exists, and callers must read ValidacionPassword to know if it
    ''' matched.
    ''' </summary>
    Public Function Valida_Usuario() As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)

            With Q1
                .Selected(New TField("SU", "Usuario_Id"))
                .Selected(New TField("SU", "Rol_Id"))
                .Selected(New TValue("", "Rol_Nombre"))
                .Selected(New TField("SU", "Usuario_Nombre"))
                .Selected(New TField("SU", "Usuario_Login"))
                .Selected(New TField("SU", "Usuario_Password"))
                .Selected(New TField("SU", "Usuario_Fecha_Exp_Pw"))
                .Selected(New TField("SU", "Usuario_Corporativo"))
                .Selected(New TField("SU", "Usuario_Email"))
                .Selected(New TField("SU", "Usuario_Expira"))
                .Selected(New TField("SU", "Usuario_Forzar_Politica_Pw"))
                .Selected(New TField("SU", "Usuario_Cambiar_Pw_Siguiente_Ingreso"))
                .Selected(New TField("SU", "Usuario_Puede_Cambiar_Pw"))
                .Selected(New TField("SU", "Usuario_Cuenta_Deshabilitada"))
                .Selected(New TField("SU", "Usuario_Cuenta_Bloqueada"))
                .Selected(New TField("SU", "Usuario_Cuenta_Bloqueada_Hasta"))
                .Selected(New TValue(1, "Horario_Id"))
                ' The stored flag Usuario_Password_AES chooses the comparison: 1 compares against
                ' EncriptarAES, anything else against Encriptar. Single quotes in the encrypted
                ' text are doubled so it stays inside the SQL literal; for example, a'b becomes
                ' a''b.
                .Selected(New TField("", "case Usuario_Password_AES when 1 then case when '" & Replace(EncriptarAES(_Cols.Password), "'", "''") & "' = SU.Usuario_Password then 1 else 0 end else case when '" & Replace(Encriptar(_Cols.Password), "'", "''") & "' = SU.Usuario_Password then 1 else 0 end end", "ValidacionPassword"))
                .From(New TFrom("Seg_Usuario", "SU", True))
                .Where(New TField("SU", "Usuario_Login"), OperadoresFiltros.Igual, New TValue(_Cols.Login))
            End With

            If Q1.Open() Then
                If Q1.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Q1.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Query failure is rethrown with a prefix so the Catch logs it and returns False.
                Throw New Exception("Valida_Usuario: " & Q1.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Valida_Usuario")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches login and password in the filter and loads the matching row into _Data, returning
    ''' False with "No hay datos" when nothing matches. The encryption is chosen from
    ''' Col.Password_AES in the object's current state, not from the row being looked up.
    ''' </summary>
    Public Function Usuario_Valido_Huella(ByVal pLogin As String, ByVal pPassword As String) As Boolean
        Dim Q1 As New TQuery(_Transaccion.Conexion)

        _Cols.Mensaje = ""
        With Q1
            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Usuario_Password"))
            .Selected(New TField("A", "Usuario_Cuenta_Deshabilitada"))
            .Selected(New TField("A", "Usuario_Cuenta_Bloqueada"))
            .Selected(New TField("A", "Usuario_Intento"))
            .Selected(New TField("A", "Usuario_Nombre"))
            .From(New TFrom("Seg_Usuario", "A", True))
            .Where(New TField("Usuario_Login"), OperadoresFiltros.Igual, New TValue(pLogin))

            If Col.Password_AES Then
                .Where(New TField("Usuario_Password"), OperadoresFiltros.Igual, New TValue(EncriptarAES(pPassword)))
            Else
                .Where(New TField("Usuario_Password"), OperadoresFiltros.Igual, New TValue(Encriptar(pPassword)))
            End If
        End With

        If Q1.Open Then
            If Q1.RowCount > 0 Then
                _Eof = False
                Clear()
                _Data.Tables.Add(Q1.Data)
                Return True
            Else
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If

        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Valida_Usuario")
            _MsgError = Q1.MSG_Error
            Return False
        End If

    End Function

    ''' <summary>
    ''' Runs on its own SqlConnection built from the connection string, so the update is outside
    ''' _Transaccion. The Using block closes that connection. The row id comes from
    ''' pHuellaD.UsuarioLogin converted with Convert.ToInt32; a value that cannot be converted
    ''' throws and returns False. When ExisteLogin is True, the If body is skipped and the function
    ''' ends with the Boolean default False, leaving _MsgError unset.
    ''' </summary>
    Public Function Actualizar_Usuario_Huellas(ByVal pHuellaD As TRegHuellaDigital) As Boolean

        Try
            If Not Me.ExisteLogin Then
                Using SqlConn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                    Dim SQLComm As New SqlCommand("UPDATE Seg_Usuario " &
                                  "Set  Usuario_Huella1_Varbinary=@Huella1 " &
                                  ", Usuario_Huella2_Varbinary=@Huella2 " &
                                  ", Usuario_Fec_Actualizacion=@Usuario_Fec_Actualizacion " &
                                  "WHERE Usuario_Id =@Usuario_Id", SqlConn)
                    SQLComm.Parameters.Add("@Huella1", SqlDbType.VarBinary).Value = pHuellaD.Huella1_Varbinary
                    SQLComm.Parameters.Add("@Huella2", SqlDbType.VarBinary).Value = pHuellaD.Huella2_Varbinary
                    SQLComm.Parameters.Add("@Usuario_Id", SqlDbType.SmallInt).Value = Convert.ToInt32(pHuellaD.UsuarioLogin)
                    SQLComm.Parameters.Add("@Usuario_Fec_Actualizacion", SqlDbType.DateTime).Value = Now
                    SQLComm.Connection.Open()
                    ' The affected-row count is not checked, so True is returned even when no row
                    ' has that id.
                    SQLComm.ExecuteNonQuery()
                End Using
                Return True
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same flow as the varbinary user overload, but it writes the Empleado table keyed by
    ''' Empleado_Id, still gated by ExisteLogin and taking the id from UsuarioLogin.
    ''' </summary>
    Public Function Actualizar_Empleado_Huellas(ByVal pHuellaD As TRegHuellaDigital) As Boolean

        Try
            If Not Me.ExisteLogin Then
                Using SqlConn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                    Dim SQLComm As New SqlCommand("UPDATE Empleado " &
                                  "Set Empleado_Huella1_Varbinary=@Huella1 " &
                                  ", Empleado_Huella2_Varbinary=@Huella2 " &
                                  ", Emp_Fecha_Actualizacion=@Emp_Fecha_Actualizacion " &
                                  "WHERE Empleado_Id =@Empleado_Id", SqlConn)
                    SQLComm.Parameters.Add("@Huella1", SqlDbType.VarBinary).Value = pHuellaD.Huella1_Varbinary
                    SQLComm.Parameters.Add("@Huella2", SqlDbType.VarBinary).Value = pHuellaD.Huella2_Varbinary
                    SQLComm.Parameters.Add("@Empleado_Id", SqlDbType.SmallInt).Value = Convert.ToInt32(pHuellaD.UsuarioLogin)
                    SQLComm.Parameters.Add("@Emp_Fecha_Actualizacion", SqlDbType.DateTime).Value = Now
                    SQLComm.Connection.Open()
                    SQLComm.ExecuteNonQuery()
                End Using
                Return True
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function


End Class
End Namespace
