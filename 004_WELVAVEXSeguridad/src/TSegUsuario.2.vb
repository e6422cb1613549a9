' Reads user records from Seg_Usuario and handles login and token lookups for them, using TQuery's
' select/from/where calls on the transaction's connection. ListKey loads one user by
' _Cols.Usuario_Id into the manager's data set and fills in the role name through a TSegRol
' lookup. List replaces the data set with an id/name result, while the Lista_* functions return
' detached lists of TRegSegUsuario and leave _Data alone. Login depends on BuscarUsuario and
' InsertarConexion and logs the attempt through TSegBitacoraIngresoModulo; Llave maps a
' Seg_Conexiones token back to its user and stores that user in _Cols. Most failures are logged
' with MENSAJES.Save_Msg, copied to _MsgError and reported as False or Nothing rather than thrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits TManagerTable

#Region "Declaraciones"
#End Region

#Region "Consulta"
    ''' <summary>
    ''' Loads the single user whose id is already in _Cols.Usuario_Id, so the caller must set that
    ''' id first; on success the result becomes the only table in _Data.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim ssql As New TQuery(_Transaccion.Conexion)
            ' A left join keeps users that have no schedule row; for them every B column comes
            ' back null.
            Dim HorariosJoin As New TJoin(TTipoJoin.Left, "Seg_Horario_X_Usuario", "B", True)
            HorariosJoin.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))

            Dim Query As TExpresion
            ' A null Horario_Id becomes 0 under the alias Horario_id, so a user without a schedule
            ' reads Horario_id = 0 instead of DBNull.
            Query = New TIsNull(New TField("B", "Horario_Id"), New TValue(0), "Horario_id")

            ssql.Selected(New TField("A", "Usuario_Id"))
            ssql.Selected(New TField("A", "Rol_Id"))
            ' The empty literal reserves a Rol_Nombre column in the result so that row 0 can be
            ' written after the query, once the role has been resolved.
            ssql.Selected(New TValue("", "Rol_Nombre"))
            ssql.Selected(New TField("A", "Usuario_Nombre"))
            ssql.Selected(New TField("A", "Usuario_Login"))
            ssql.Selected(New TField("A", "Usuario_Password"))
            ssql.Selected(New TField("A", "Usuario_Fecha_Exp_Pw"))
            ssql.Selected(New TField("A", "Usuario_Corporativo"))
            ssql.Selected(New TField("A", "Usuario_Email"))
            ssql.Selected(New TField("A", "Usuario_Expira"))
            ssql.Selected(New TField("A", "Usuario_Forzar_Politica_Pw"))
            ssql.Selected(New TField("A", "Usuario_Cambiar_Pw_Siguiente_Ingreso"))
            ssql.Selected(New TField("A", "Usuario_Puede_Cambiar_Pw"))
            ssql.Selected(New TField("A", "Usuario_Cuenta_Deshabilitada"))
            ssql.Selected(New TField("A", "Usuario_Cuenta_Bloqueada"))
            ssql.Selected(New TField("A", "Usuario_Cuenta_Bloqueada_Hasta"))
            ssql.Selected(New TField("A", "Usuario_Muestra_Costos"))
            ssql.Selected(New TField("A", "Usuario_Id_Crea"))
            ssql.Selected(New TField("A", "Usuario_Id_Actualiza"))
            ssql.Selected(New TField("A", "Usuario_Id_Inhabilita"))
            ssql.Selected(New TField("A", "Usuario_Fec_Creacion"))
            ssql.Selected(New TField("A", "Usuario_Fec_Deshabilitado"))
            ssql.Selected(New TField("A", "Usuario_Fec_Actualizacion"))
            ssql.Selected(New TField("A", "Usuario_Fec_Elimina_Huella"))
            ' The alias means readers of this result must use Huella_Obligatorio, not the column's
            ' own name.
            ssql.Selected(New TField("A", "Usuario_Registro_Huella_Obligatorio", "Huella_Obligatorio"))
            ssql.Selected(Query)
            ssql.From(New TFrom("Seg_Usuario", "A", True))
            ssql.From(HorariosJoin)
            ssql.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            If ssql.Open Then
                If ssql.RowCount > 0 Then

                    ' The role is looked up with the Rol_Id of the queried row. A value of 0 means
                    ' no role is associated.
                    If CInt(ssql.Data.Rows(0)("Rol_Id")) <> 0 Then
                        ' The role is looked up with a second query on the same connection; only
                        ' the first row's Rol_Id is used, even if the schedule join returned
                        ' several rows.
                        Dim RolNegocio = New TSegRol(_Transaccion.Conexion)
                        RolNegocio.Col.Rol_Id = CInt(ssql.Data.Rows(0)("Rol_Id"))
                        If RolNegocio.ListKey() Then
                            ' If the role lookup fails, Rol_Nombre keeps the empty string from the
                            ' placeholder column.
                            ssql.Data.Rows(0)("Rol_Nombre") = RolNegocio.Col.Nombre
                        End If
                    Else
                        ssql.Data.Rows(0)("Rol_Nombre") = "ROL NO ASOCIADO"
                    End If


                    ' Clear runs before the query table is attached, then Record_Load is called
                    ' once the table is in _Data.
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(ssql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' An empty result resets _Cols so that values from an earlier record do not
                    ' stay behind while _Eof reports no data.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' On a query failure _Cols and _Data are left as they were; only the error is
                ' logged and stored.
                MENSAJES.Save_Msg(Me, ssql.MSG_Error, "ListKey")
                _MsgError = ssql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The Rol filter is always applied here, so Param.Rol = 0 matches only users whose Rol_Id is
    ''' 0. A TipoFiltro other than Id or Nombre adds no further filter.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim ssql As New TQuery(_Transaccion.Conexion)
            ssql.Selected(New TField("A", "Usuario_Id"))
            ssql.Selected(New TField("A", "Usuario_Nombre"))
            ssql.From(New TFrom("Seg_Usuario", "A", True))
            ssql.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(Param.Rol))
            If Param.TipoFiltro = TParam.Id Then
                ssql.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ssql.Where(New TField("Usuario_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If ssql.Open Then
                ' An empty result still counts as success; _Eof signals it. _Cols is reset because
                ' no current record is loaded.
                _Eof = ssql.RowCount <= 0
                Clear()
                _Data.Tables.Add(ssql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Save_Msg(Me, ssql.MSG_Error, "List")
                _MsgError = ssql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the same query as Lista_Usuarios: a Rol of 0 skips the role filter. Returns an empty
    ''' list when nothing matches and Nothing when the query or the mapping fails.
    ''' </summary>
    Function Lista_Usuarios_Entrada(ByVal Param As ParamFilter) As List(Of TRegSegUsuario)
        Try
            Dim ssql As New TQuery(_Transaccion.Conexion)
            Dim Lista As List(Of TRegSegUsuario) = New List(Of TRegSegUsuario)

            ssql.Selected(New TField("A", "Usuario_Id"))
            ssql.Selected(New TField("A", "Usuario_Nombre"))
            ssql.From(New TFrom("Seg_Usuario", "A", True))
            If Param.Rol <> 0 Then
                ssql.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(Param.Rol))
            End If
            If Param.TipoFiltro = TParam.Id Then
                ssql.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ssql.Where(New TField("Usuario_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If ssql.Open Then
                ' Each row is mapped to a record with only the id and the name; the other fields
                ' keep their defaults.
                Lista = (From A In ssql.Data.Rows
                         Select New TRegSegUsuario With {.Usuario_Id = A("Usuario_Id"),
                                                        .Nombre = A("Usuario_Nombre")}).ToList()
            Else
                ' Throwing sends the query error into the shared catch, which logs it and returns
                ' Nothing.
                Throw New Exception(ssql.MSG_Error)
            End If

            Lista_Usuarios_Entrada = Lista
        Catch Ex As Exception
            MENSAJES.Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Lista_Usuarios_Entrada = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters users by module and menu permissions through Seg_Menu_x_Usuario when a module is
    ''' given, plus the same role and id/name filters as the other lists.
    ''' </summary>
    Function Lista_Usuarios_x_Modulo(ByVal Param As ParamFilter) As List(Of TRegSegUsuario)
        Try

            Dim MenuxUsuarioJoin As TJoin

            ' An inner join yields one row per matching Seg_Menu_x_Usuario row, so a user with
            ' several menus in the module can appear several times.
            MenuxUsuarioJoin = New TJoin(TTipoJoin.Inner, "Seg_Menu_x_Usuario", "MU", True)
            MenuxUsuarioJoin.Where(New TField("MU", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))

            Dim ssql As New TQuery(_Transaccion.Conexion)
            Dim Lista As List(Of TRegSegUsuario) = New List(Of TRegSegUsuario)

            ssql.Selected(New TField("A", "Usuario_Id"))
            ssql.Selected(New TField("A", "Usuario_Nombre"))
            ssql.From(New TFrom("Seg_Usuario", "A", True))
            If Param.Modulo <> 0 Then
                ssql.From(MenuxUsuarioJoin)
                ' The menu filter is checked only inside the module branch. For example, Modulo =
                ' 0 and Menu = 5 adds neither the join nor any menu condition.
                ssql.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Modulo))
                If Param.Menu <> 0 Then
                    ssql.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(Param.Menu))
                End If
            End If
            If Param.Rol <> 0 Then
                ssql.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(Param.Rol))
            End If
            If Param.TipoFiltro = TParam.Id Then
                ' Qualified with A because Usuario_Id exists in both tables once the join is
                ' added.
                ssql.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ssql.Where(New TField("Usuario_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If ssql.Open Then
                Lista = (From A In ssql.Data.Rows
                         Select New TRegSegUsuario With {.Usuario_Id = A("Usuario_Id"),
                                                        .Nombre = A("Usuario_Nombre")}).ToList()
            Else
                Throw New Exception(ssql.MSG_Error)
            End If

            Lista_Usuarios_x_Modulo = Lista
        Catch Ex As Exception
            MENSAJES.Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Lista_Usuarios_x_Modulo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same query and return conventions as Lista_Usuarios_Entrada: a Rol of 0 means all roles, and
    ''' Nothing is returned on failure.
    ''' </summary>
    Function Lista_Usuarios(ByVal Param As ParamFilter) As List(Of TRegSegUsuario)
        Try
            Dim ssql As New TQuery(_Transaccion.Conexion)
            Dim Lista As List(Of TRegSegUsuario) = New List(Of TRegSegUsuario)

            ssql.Selected(New TField("A", "Usuario_Id"))
            ssql.Selected(New TField("A", "Usuario_Nombre"))
            ssql.From(New TFrom("Seg_Usuario", "A", True))
            If Param.Rol <> 0 Then
                ssql.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(Param.Rol))
            End If
            If Param.TipoFiltro = TParam.Id Then
                ssql.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ssql.Where(New TField("Usuario_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If ssql.Open Then
                Lista = (From A In ssql.Data.Rows
                         Select New TRegSegUsuario With {.Usuario_Id = A("Usuario_Id"),
                                                        .Nombre = A("Usuario_Nombre")}).ToList()
            Else
                Throw New Exception(ssql.MSG_Error)
            End If

            Lista_Usuarios = Lista
        Catch Ex As Exception
            MENSAJES.Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Lista_Usuarios = Nothing
        End Try
    End Function
#End Region

#Region "Proceso"

    ''' <summary>
    ''' Returns True when the user is found and the connection is recorded. Callers must also check
    ''' _Cols.Mensaje, because a branch denial also returns True.
    ''' </summary>
    Function Login(ByVal pModulo As Integer, Optional ByVal pBitacoraIngreso As TRegBitacoraIngresoModulo = Nothing) As Boolean
        Try

            ' Si el proceso de ingreso al modulo, tienen todos los datos, y aparte se adjunta el login, la logica no funcionaria para ese login
            ' Por lo tanto para saber si es un ingreso al modulo, se debe enviar un parametro con los datos de las validaciones y parametros de 
            ' entrada, en el cual si el destino es un modulo y no el login, en el login se debe enviar vacio "Nothing" 

            Dim Col As New TSegBitacoraIngresoModulo(_Transaccion.Conexion)
            Dim oEmpresa As Integer = 0
            Dim oSucursal As Integer = 0
            Dim oEsModuloWeb As Boolean = False

            ' A record passed by the caller supplies the company, branch and web flag. Without
            ' one, the module and validation type come from the arguments and _Cols, no branch
            ' check is possible, and the web flag is True.
            If Not IsNothing(pBitacoraIngreso) Then
                Col.Col = pBitacoraIngreso
                oSucursal = pBitacoraIngreso.Sucursal
                oEmpresa = pBitacoraIngreso.Empresa
                oEsModuloWeb = pBitacoraIngreso.EsModuloWeb
            Else
                Col.Col.Modulo = pModulo
                Col.Col.Tipo_Validacion = _Cols.TipoValidacion
                oSucursal = 0
                oEmpresa = 0
                oEsModuloWeb = True
            End If


            If BuscarUsuario(True, oEsModuloWeb) Then
                ' The branch check runs only when both ids are positive; Empresa = 3 with Sucursal
                ' = 0 skips it.
                If oSucursal > 0 And oEmpresa > 0 Then
                    If Not Verificar_Empresa_Sucursal(oEmpresa, oSucursal) Then
                        _Cols.Mensaje = "El usuario no tiene permisos para esta sucursal."
                        ' On a denied branch the method returns early, so no connection is
                        ' inserted and no log entry is written.
                        Return True
                    End If
                End If
                ' The attempt counts as an entry only when the user search left no message in
                ' _Cols.Mensaje.
                Col.Col.Ingreso = (_Cols.Mensaje = "")
                ' Stores the fingerprint-required flag as 1 or 0.
                Col.Col.Param_Usuario = IIf(_Cols.Registro_Huella_Obligatorio, 1, 0)

                ' Log entries are written only when EsLogin is set; the result of Col.Insert is
                ' not checked on any path.
                If Me.InsertarConexion() Then
                    If Col.Col.EsLogin Then
                        Col.Insert()
                    End If
                    Return True
                Else
                    ' A failed connection insert overrides the earlier Ingreso value, so the log
                    ' shows a failed entry.
                    Col.Col.Ingreso = False
                    If Col.Col.EsLogin Then
                        Col.Insert()
                    End If
                    Return False
                End If
            Else
                ' A failed user search is logged as a failed entry when EsLogin is set.
                Col.Col.Ingreso = False
                If Col.Col.EsLogin Then
                    Col.Insert()
                End If
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves a connection token to its user and replaces _Cols with that user; returns False
    ''' when no connection matches the token.
    ''' </summary>
    Function Llave(ByVal pLlave As String) As Boolean
        Try
            Dim mUsuario As New TRegSegUsuario
            Dim ssql As New TQuery(_Transaccion.Conexion)

            With ssql
                .Selected(New TField("B", "Usuario_Id"))
                .Selected(New TField("B", "Rol_Id"))
                .Selected(New TField("B", "Usuario_Nombre"))
                .Selected(New TField("B", "Usuario_Login"))
                ' The two tables are joined by the Usuario_Id equality in the first Where,
                ' combined with the token match.
                .From(New TFrom("Seg_Conexiones", "A", True))
                .From(New TFrom("Seg_Usuario", "B", True))
                .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))
                .Where(New TField("A", "Token"), OperadoresFiltros.Igual, New TValue(pLlave))

                If ssql.Open Then
                    ' When no connection has this token, _Cols is reset and the method returns
                    ' False.
                    If ssql.RowCount > 0 Then
                        ' If several connections share the token, FirstOrDefault keeps the first
                        ' row returned.
                        mUsuario = (From A In ssql.Data.Rows
                                    Select New TRegSegUsuario With {.Usuario_Id = A("Usuario_Id"),
                                                                    .Nombre = A("Usuario_Nombre"),
                                                                    .Login = A("Usuario_Login"),
                                                                    .Rol_Id = A("Rol_Id")}).FirstOrDefault()

                        ' _Cols is replaced by a new record that carries only id, name, login and
                        ' role; every other field takes the record's default.
                        _Cols = mUsuario
                    Else
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If

                Else
                    ' On a query failure only the log is written; _MsgError and _Cols are left
                    ' unchanged.
                    MENSAJES.Save_Msg(Me, ssql.MSG_Error, "Llave")
                    Return False
                End If

            End With

            Return True

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


#End Region


End Class
End Namespace
