' Handles login with licence checks, fingerprint login, agent login, user lookup and loading of
' menus by role or by user. LoginLicencia first runs ValidaLicencia, which may claim a free
' licence row for the caller's address, and only then calls Login. Login and LoginHuella find the
' user, read _Cols.Mensaje to pick the next step, check company and branch access, and finally
' call InsertarConexion. Licence and login outcomes are reported through _Cols.Mensaje, while
' caught exceptions go to _MsgError. Every query runs on Me._Transaccion.Conexion, and only the
' licence update is wrapped in an explicit transaction.
Imports System.Threading.Thread
Imports System.Data.OleDb
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoDatos.TablasSgc
Imports Welvavex.Parametros
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoTablas.TParam
Imports System.Security.Cryptography
Imports WELVAVEX.MENSAJES
Imports TCompara = WELVAVEX.AccesoDatos.OperadoresFiltros
Imports TDato = WELVAVEX.AccesoTablas.TParam

Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True at once if this address is already registered for the branch. Otherwise it
    ''' finds the module's group and that group's station limits, counts the licences already
    ''' registered at the branch, and picks a licence type from that count. It then claims the first
    ''' matching licence row by writing the user, address, company, branch and timestamp into it.
    ''' Every failure path ends with False and a reason left in _Cols.Mensaje.
    ''' </summary>
    Private Function ValidaLicencia(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pModulo_Id As Integer, ByVal pMaskAddress As String) As Boolean
        Try
            ' Cleared first so that an empty message after a True result means no problem was
            ' recorded.
            _Cols.Mensaje = ""
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Query.Selected(New TField("A", "Lic_Direccion"))
            Query.From(New TFrom("Lic_Licencia_Usuario", "A"))
            ' The address and the branch must both match, so the same address registered at
            ' another branch does not count as licensed here.
            Query.Where(New TField("A", "Lic_Direccion"), TCompara.Igual, New TValue(pMaskAddress))
            Query.Where(New TField("A", "Suc_Id"), TCompara.Igual, New TValue(pSuc_id))
            If Query.Open() Then
                If Query.Data.Rows.Count > 0 Then
                    Return True
                End If
            End If

            'buscando el grupo para el modulo entrante 
            Dim QueryGrupo As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            QueryGrupo.Selected(New TField("A", "Grupo_Id"))
            QueryGrupo.Where(New TField("A", "Mod_Id"), TCompara.Igual, New TValue(pModulo_Id))
            QueryGrupo.From(New TFrom("Lic_Modulo", "A"))
            ' This exception, like the other throws below, is caught by the outer Catch. That
            ' Catch copies its text into _Cols.Mensaje and the method returns False.
            If Not QueryGrupo.Open Then
                Throw New Exception("Información Desactualizada. Debe actualizar la información de las licencias para poder hacer uso de este sistema. " + QueryGrupo.MSG_Error)
            End If
            If QueryGrupo.Data.Rows.Count > 0 Then
                ' Only the first row is used if the module maps to more than one group.
                Dim pGrupo_Id As Integer = QueryGrupo.Data.Rows(0)("Grupo_Id")


                Dim QueryClientexGrupo As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
                QueryClientexGrupo.Selected(New TField("A", "Grupo_Id"))
                QueryClientexGrupo.Selected(New TField("A", "CxG_Cantidad_Estaciones_x_Sucursal"))
                QueryClientexGrupo.Selected(New TField("A", "CxG_Cantidad_Estaciones_Independientes"))
                QueryClientexGrupo.Where(New TField("A", "Grupo_Id"), TCompara.Igual, New TValue(pGrupo_Id))
                QueryClientexGrupo.From(New TFrom("Lic_Cliente_x_Grupo", "A"))
                If Not QueryClientexGrupo.Open() Then
                    Throw New Exception("Información Desactualizada. Debe actualizar la información de las licencias para poder hacer uso de este sistema. " + QueryClientexGrupo.MSG_Error)
                End If
                If QueryClientexGrupo.Data.Rows.Count > 0 Then
                    Dim Cantidad_Estaciones_x_Sucursal As Integer = QueryClientexGrupo.Data.Rows(0)("CxG_Cantidad_Estaciones_x_Sucursal")
                    Dim Cantidad_Estaciones_Independientes As Integer = QueryClientexGrupo.Data.Rows(0)("CxG_Cantidad_Estaciones_Independientes")

                    Dim QueryCant_Lic As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
                    ' Counts every address registered at the branch, whatever its group. The
                    ' unnamed aggregate is read back below through the column name "Column1".
                    QueryCant_Lic.Selected(New TField("COUNT(Lic_Direccion)"))
                    QueryCant_Lic.From(New TFrom("Lic_Licencia_Usuario", "A"))
                    QueryCant_Lic.Where(New TField("A", "Suc_Id"), TCompara.Igual, New TValue(pSuc_id))
                    If Not QueryCant_Lic.Open() Then
                        Throw New Exception("Información Desactualizada. Debe actualizar la información de las licencias para poder hacer uso de este sistema. " + QueryCant_Lic.MSG_Error)
                    End If
                    If QueryCant_Lic.Data.Rows.Count > 0 Then
                        Dim Cantidad As Integer = QueryCant_Lic.Data.Rows(0)("Column1")
                        Dim pTipo_licencia As String
                        ' Example: with a per-branch limit of 3, a branch holding 2 licences gets
                        ' type "E", while one already holding 3 or more gets "EA".
                        If Cantidad < Cantidad_Estaciones_x_Sucursal Then
                            pTipo_licencia = "E"
                        Else
                            pTipo_licencia = "EA"
                        End If

                        Dim Query_Lic As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
                        Query_Lic.Selected(New TField("A", "Lic_Direccion"))
                        Query_Lic.Selected(New TField("A", "Cliente_Id"))
                        Query_Lic.Selected(New TField("A", "Grupo_Id"))
                        Query_Lic.Selected(New TField("A", "Lic_Llave"))
                        Query_Lic.Selected(New TField("A", "Lic_Id"))
                        Query_Lic.From(New TFrom("Lic_Licencia_Usuario", "A"))
                        ' Candidate rows must match this Lic_Direccion literal, the chosen type
                        ' and the module's group. Only the first row returned is claimed.
                        Query_Lic.Where(New TField("A", "Lic_Direccion"), TCompara.Igual, New TValue("''"))
                        Query_Lic.Where(New TField("A", "Lic_Tipo"), TCompara.Igual, New TValue(pTipo_licencia))
                        Query_Lic.Where(New TField("A", "Grupo_Id"), TCompara.Igual, New TValue(pGrupo_Id))

                        If Not Query_Lic.Open Then
                            Throw New Exception(Query_Lic.MSG_Error)
                        End If

                        If Query_Lic.Data.Rows.Count > 0 Then
                            Try
                                ' The transaction covers only the update. The lookups above have
                                ' already run outside it, so the row picked is not locked between
                                ' the select and this write.
                                Me._Transaccion.BeginTransaction()

                                Dim UpdateUsuario As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
                                UpdateUsuario.SetValue("Lic_Usuario", New TValue(Me._Cols.Login))
                                UpdateUsuario.SetValue("Lic_Direccion", New TValue(pMaskAddress))
                                UpdateUsuario.SetValue("Emp_Id", New TValue(pEmp_id))
                                UpdateUsuario.SetValue("Suc_Id", New TValue(pSuc_id))
                                UpdateUsuario.SetValue("Lic_Fec_Actualizacion", New TValue(Now))

                                UpdateUsuario.Table = "Lic_Licencia_Usuario"
                                ' The filter uses the Lic_Id, Cliente_Id, group and Lic_Llave of
                                ' the selected row, so only that one row is updated.
                                UpdateUsuario.Where(New WELVAVEX.AccesoDatos.TField("Lic_Id"), TCompara.Igual, New TValue(Query_Lic.Data.Rows(0)("Lic_Id")))
                                UpdateUsuario.Where(New WELVAVEX.AccesoDatos.TField("Cliente_Id"), TCompara.Igual, New TValue(Query_Lic.Data.Rows(0)("Cliente_Id")))
                                UpdateUsuario.Where(New WELVAVEX.AccesoDatos.TField("Grupo_Id"), TCompara.Igual, New TValue(pGrupo_Id))
                                UpdateUsuario.Where(New WELVAVEX.AccesoDatos.TField("Lic_Llave"), TCompara.Igual, New TValue(Query_Lic.Data.Rows(0)("Lic_Llave")))
                                ' A failed Execute is turned into an exception so that the Catch
                                ' below rolls back and prefixes the reason.
                                If Not UpdateUsuario.Execute() Then
                                    Throw New Exception(UpdateUsuario.MSG_Error)
                                End If
                                Me._Transaccion.Commit()
                                Return True
                            Catch ex As Exception
                                ' After the rollback, control falls through to the final Return
                                ' False with the message set.
                                Me._Transaccion.RollBack()
                                _Cols.Mensaje = "Problemas al actualizar la licencia. " + ex.Message
                            End Try
                        Else
                            _Cols.Mensaje = "No cuenta con licencias disponibles para hacer uso de este sistema."
                        End If
                    Else
                        _Cols.Mensaje = "Información Desactualizada. Debe actualizar la información de las licencias para poder hacer uso de este sistema."
                    End If
                Else
                    _Cols.Mensaje = "Verifique si ha comprado licencias para poder hacer uso de este sistema. De ser asi, actualice la información de las licencias."
                End If
            Else
                _Cols.Mensaje = "Información Desactualizada. Debe actualizar la información de las licencias para poder hacer uso de este sistema."
            End If

        Catch ex As Exception
            ' The outer Catch catches the thrown "Información Desactualizada" errors and any other
            ' failure. It keeps the exception text as the user-facing reason.
            _Cols.Mensaje = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Login runs only when a licence is already held or was just claimed. If the licence check
    ''' fails, the result is False and the reason stays in _Cols.Mensaje. Exceptions raised by
    ''' either step are stored in _MsgError.
    ''' </summary>
    Public Function LoginLicencia(ByVal pModulo_Id As Integer, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pMaskAddress As String) As Boolean
        LoginLicencia = False
        Try
            LoginLicencia = ValidaLicencia(pEmp_id, pSuc_id, pModulo_Id, pMaskAddress)
            If LoginLicencia Then
                LoginLicencia = Login(pModulo_Id, pEmp_id, pSuc_id)
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False only when BuscarUsuario fails, InsertarConexion fails, or an exception occurs.
    ''' Other outcomes return True, so callers must also inspect _Cols.Mensaje to tell a full login
    ''' from a warning.
    ''' </summary>
    Public Function Login(ByVal pModulo_Id As Integer, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer) As Boolean
        Try
            If Me.BuscarUsuario(True, False) Then
                ' An empty message means the user lookup raised nothing, so branch access is
                ' checked and the connection is recorded.
                If _Cols.Mensaje = "" Then
                    If Verificar_Empresa_Sucursal(pEmp_id, pSuc_id) Then
                        If InsertarConexion() Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        ' Returns True with this message set, and no connection is inserted. The
                        ' caller sees the denial only through the message.
                        _Cols.Mensaje = "El usuario no tiene permisos para esta sucursal."
                        Return True
                    End If
                ElseIf _Cols.Mensaje = "cambiar" Then
                    Return InsertarConexion()
                End If
                ' Any other non-empty message also returns True without recording a connection.
                Return True
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as Login, but the user is identified from the fingerprint bytes by
    ''' Valida_Usuario_Login_Huella. It has no "cambiar" case, so any non-empty message returns True
    ''' without a connection.
    ''' </summary>
    Public Function LoginHuella(ByVal pModulo_Id As Integer, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pHuella() As Byte) As Boolean
        Try


            If Me.Valida_Usuario_Login_Huella(pHuella) Then
                If _Cols.Mensaje = "" Then
                    If Verificar_Empresa_Sucursal(pEmp_id, pSuc_id) Then
                        If InsertarConexion() Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        _Cols.Mensaje = "El usuario no tiene permisos para esta sucursal."
                        Return True
                    End If
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Agent login skips the company, branch and message checks. The result is True only when both
    ''' BuscarUsuarioAgente and InsertarConexion succeed, and exceptions are logged through
    ''' Metodos.Save_Msg as well as stored in _MsgError.
    ''' </summary>
    Public Function Login_Agente(ByVal pModulo_Id As Integer) As Boolean
        Try
            If Me.BuscarUsuarioAgente() Then
                If Me.InsertarConexion() Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a query on Seg_Usuario that returns only id and name. It returns an empty list when
    ''' nothing matches and Nothing when the query fails or throws, so callers must test for Nothing
    ''' before using the result.
    ''' </summary>
    Public Function List_Usuarios(ByVal Param As ParamFilter) As List(Of TRegSegUsuario)
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Dim Usuarios As New List(Of TRegSegUsuario)
            Query.Selected(New TField("A", "Usuario_Id"))
            Query.Selected(New TField("A", "Usuario_Nombre"))
            Query.From(New TFrom("Seg_Usuario", "A"))
            ' A role value of 0 means no role filter.
            If Param.Rol <> 0 Then
                Query.Where(New TField("Rol_Id"), TCompara.Igual, New TValue(Param.Rol))
            End If

            ' Codigo filters on an exact Usuario_Id and Nombre does a Parecido match on the name.
            ' Any other TipoFiltro adds no condition, so every user, possibly limited by role, is
            ' returned.
            If Param.TipoFiltro = TDato.Codigo Then
                Query.Where(New TField("Usuario_Id"), TCompara.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TDato.Nombre Then
                Query.Where(New TField("Usuario_Nombre"), TCompara.Parecido, New TConjunto(Param.Nombre))
            End If
            If Query.Open Then
                ' Each DataRow is projected into a new TRegSegUsuario that holds only the id and
                ' the name.
                Usuarios = (From A In Query.Data.Rows Select New TRegSegUsuario With {.Usuario_Id = A("Usuario_Id"), .Nombre = A("Usuario_Nombre")}).ToList
            Else
                Throw New Exception(Query.MSG_Error)
            End If

            Return Usuarios
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the module's menu entries granted to any role the user holds. The roles come from the
    ''' user's rows in Seg_Usuario_x_Rol. On success the result table is added to _Data.Tables, and
    ''' on failure the error is logged and kept in _MsgError.
    ''' </summary>
    Public Function Genera_Menu_Usuario(ByVal pModuloId As Integer, ByVal pRolId As Integer, ByVal pUsuarioId As Integer) As Boolean
        Try

            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            ' Distinct is needed because a menu granted through several of the user's roles would
            ' otherwise appear once per role.
            Query.Distinct = True
            Query.Selected(New TField("A", "Modulo_Id", "Modulo_Id"))
            Query.Selected(New TField("A", "Menu_Id", "Menu_Id"))
            Query.Selected(New TField("A", "Menu_Padre", "Menu_Padre"))
            Query.Selected(New TField("A", "Menu_Posicion", "Menu_Posicion"))
            Query.Selected(New TField("A", "Menu_Nombre", "Menu_Nombre"))
            Query.Selected(New TField("A", "Menu_Nombre_Corto", "Menu_Nombre_Corto"))
            Query.Selected(New TField("A", "Menu_Url", "Menu_Url"))
            Query.Selected(New TField("A", "Menu_Url_Busqueda", "Menu_Url_Busqueda"))
            Query.Selected(New TField("A", "Menu_Imagen", "Menu_Imagen"))
            Query.Selected(New TField("A", "Menu_Orden", "Menu_Orden"))
            Query.Selected(New TField("A", "Menu_Busqueda"))
            Query.Selected(New TField("A", "Menu_Filtro"))
            Query.Selected(New TField("A", "Tabla_Id"))
            Query.Selected(New TField("A", "Menu_Imagen_Grupo"))
            Query.Selected(New TField("A", "Menu_CSS"))
            Query.From(New TFrom("Seg_Menu", "A"))
            Query.From(New TFrom("Seg_Menu_x_Rol", "B"))
            Query.From(New TFrom("Seg_Usuario_x_Rol", "C"))
            ' The three tables are joined through Where conditions that compare columns. The
            ' module and the user are the only literal filters.
            Query.Where(New TField("A", "Modulo_Id"), TCompara.Igual, New TValue(pModuloId))
            Query.Where(New TField("C", "Usuario_Id"), TCompara.Igual, New TValue(pUsuarioId))
            Query.Where(New TField("B", "Modulo_Id"), TCompara.Igual, New TField("A", "Modulo_Id"))
            Query.Where(New TField("B", "Menu_Id"), TCompara.Igual, New TField("A", "Menu_Id"))
            Query.Where(New TField("B", "Rol_Id"), TCompara.Igual, New TField("C", "Rol_Id"))

            ' Rows are sorted by position, then parent, then order, so siblings under each parent
            ' come out in display order. Menu_Id breaks ties.
            Query.OrdenBy("A", "Menu_Posicion")
            Query.OrdenBy("A", "Menu_Padre")
            Query.OrdenBy("A", "Menu_Orden")
            Query.OrdenBy("A", "Menu_Id")

            If Query.Open() Then
                ' The result is appended to _Data.Tables, where callers read it after a True
                ' return.
                _Data.Tables.Add(Query.Data)
                Return True
            Else
                Metodos.Save_Msg(Me, Query.MSG_Error, "Genera_Menu_Usuario")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads menus from per-user assignments in Seg_Menu_x_Usuario instead of role grants. The rows
    ''' are filtered by both the role and the user given, with no Distinct and without the search,
    ''' filter, table, group-image and CSS columns.
    ''' </summary>
    Public Function Genera_Menu_Usuario_Web(ByVal pModuloId As Integer, ByVal pRolId As Integer, ByVal pUsuarioId As Integer) As Boolean
        Try

            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Query.Selected(New TField("A", "Modulo_Id", "Modulo_Id"))
            Query.Selected(New TField("A", "Menu_Id", "Menu_Id"))
            Query.Selected(New TField("A", "Menu_Padre", "Menu_Padre"))
            Query.Selected(New TField("A", "Menu_Posicion", "Menu_Posicion"))
            Query.Selected(New TField("A", "Menu_Nombre", "Menu_Nombre"))
            Query.Selected(New TField("A", "Menu_Nombre_Corto", "Menu_Nombre_Corto"))
            Query.Selected(New TField("A", "Menu_Url", "Menu_Url"))
            Query.Selected(New TField("A", "Menu_Url_Busqueda", "Menu_Url_Busqueda"))
            Query.Selected(New TField("A", "Menu_Imagen", "Menu_Imagen"))
            Query.Selected(New TField("A", "Menu_Orden", "Menu_Orden"))
            Query.From(New TFrom("Seg_Menu", "A"))
            Query.From(New TFrom("Seg_Menu_x_Usuario", "B"))
            Query.Where(New TField("A", "Modulo_Id"), TCompara.Igual, New TValue(pModuloId))
            ' The role and the user must both match a Seg_Menu_x_Usuario row, so a menu assigned
            ' to the user under a different role is not returned.
            Query.Where(New TField("B", "Rol_Id"), TCompara.Igual, New TValue(pRolId))
            Query.Where(New TField("B", "Usuario_Id"), TCompara.Igual, New TValue(pUsuarioId))
            Query.Where(New TField("B", "Modulo_Id"), TCompara.Igual, New TField("A", "Modulo_Id"))
            Query.Where(New TField("B", "Menu_Id"), TCompara.Igual, New TField("A", "Menu_Id"))


            Query.OrdenBy("A", "Menu_Posicion")
            Query.OrdenBy("A", "Menu_Padre")
            Query.OrdenBy("A", "Menu_Orden")
            Query.OrdenBy("A", "Menu_Id")

            If Query.Open() Then
                ' As in the role-based version, the table is appended to _Data.Tables, and a
                ' failure is logged and kept in _MsgError.
                _Data.Tables.Add(Query.Data)
                Return True
            Else
                Metodos.Save_Msg(Me, Query.MSG_Error, "Genera_Menu_Usuario")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class


End Namespace
