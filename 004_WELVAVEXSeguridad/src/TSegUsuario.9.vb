Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports System.Security.Cryptography
Imports WELVAVEX.Parametros
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas


Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits TManagerTable



#Region "Select"

    ''' <summary>
    ''' Lists users who have a row for module 2 or 4 in Seg_Menu_x_Usuario and are linked to one of
    ''' the given branches of pParam.Empresa. The result replaces the contents of _Data; returns
    ''' False with _MsgError set on failure.
    ''' </summary>
    Public Function Seleccionar_Usuario_Permisos_Facturacion_Sucursal(ByVal pParam As ParamFilter) As Boolean
        Try
            Dim Qs As New TQuery(_Transaccion.Conexion)
            ' DISTINCT is carried in the alias text of the first column. Without it a user repeats
            ' once per matching module row and per matching branch row.
            Qs.Selected(New TField(" distinct U", "Usuario_Id", "Id"))
            Qs.Selected(New TField("U", "Usuario_Nombre", "Nombre"))
            Qs.From(New TFrom("Seg_Usuario", "U", True))
            Qs.From(New TFrom("Seg_Menu_x_Usuario", "M", True))
            Qs.From(New TFrom("Seg_Sucursal_x_Usuario", "S", True))

            'Where Conditions
            Qs.Where(New TField("M", "Modulo_Id"), OperadoresFiltros.En, New TConjunto("2,4"))
            ' The three tables are listed in FROM with no JOIN, so this condition and the one on
            ' S.Usuario_Id are the join. Dropping either one multiplies the rows.
            Qs.Where(New TField("M", "Usuario_Id"), OperadoresFiltros.Igual, New TField("U", "Usuario_Id"))
            Qs.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            Qs.Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(pParam.Sucursales))
            Qs.Where(New TField("S", "Usuario_Id"), OperadoresFiltros.Igual, New TField("U", "Usuario_Id"))
            Qs.OrdenBy(New TField("U", "Usuario_Nombre"), TipoOrden.Ascendente)


            If Qs.Open Then
                _Eof = (Qs.RowCount <= 0)
                ' Clear before adding, so _Data holds only this result.
                Clear()
                _Data.Tables.Add(Qs.Data)
                _MsgError = ""
                Return True
            End If
            _MsgError = Qs.MSG_Error

            Save_Msg(Me, Qs.MSG_Error, "Seleccionar_Usuario_Permisos_Facturacion_Sucursal")
            Return (False)
        Catch ex As Exception
            _MsgError = ex.Message
            Save_Msg(Me, ex.Message, "Seleccionar_Usuario_Permisos_Facturacion_Sucursal")
            Return (False)
        End Try
    End Function


    ''' <summary>
    ''' Loads one user into _Cols. A missing user still returns True and only sets _Cols.Mensaje,
    ''' leaving the other _Cols fields as they were. Callers must check Mensaje; False means the
    ''' query failed.
    ''' </summary>
    Public Function Usuario_Id(ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim Qs As New TQuery(_Transaccion.Conexion)
            Qs.Selected(New TField("U", "Usuario_Id", "Id"))
            Qs.Selected(New TField("U", "Usuario_Nombre", "Nombre"))
            Qs.Selected(New TField("U", "Usuario_Email", "Correo"))
            Qs.From(New TFrom("Seg_Usuario", "U", True))
            Qs.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            If Qs.Open Then
                If Qs.Data.Rows.Count > 0 Then
                    _Cols.Usuario_Id = Qs.Data.Rows(0)("Id")
                    _Cols.Nombre = Qs.Data.Rows(0)("Nombre")
                    _Cols.Email = Qs.Data.Rows(0)("Correo")
                    _Cols.Mensaje = ""
                    Return True
                Else
                    _Cols.Mensaje = ""
                    _Cols.Mensaje = "Usuario NO Existe"
                    Return True
                End If
            Else
                _MsgError = Qs.MSG_Error
                Save_Msg(Me, Qs.MSG_Error, "Usuario_Login")
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Save_Msg(Me, ex.Message, "Usuario_Login")
            Return (False)
        End Try
    End Function


    ''' <summary>
    ''' Lists users of the roles whose parent is not pRolPadre and whose level is at least
    ''' pNivel_Padre, ordered by parent role, role and user. Because of the inner joins, a user with
    ''' no Seg_Horario_x_Usuario row is left out. A user with several schedule rows appears once per
    ''' row. Returns an empty list when nothing matches and Nothing on failure.
    ''' </summary>
    Public Function Lista(ByVal pNivel_Padre As Integer, ByVal pRolPadre As Integer) As List(Of TRegSegUsuario)
        Dim Lista_Client As New List(Of TRegSegUsuario)()
        Try
            Dim J1 As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "B", True)
            Dim J2 As New TJoin(TTipoJoin.Inner, "Seg_Horario_x_Usuario", "C", True)
            J1.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TField("A", "Rol_Id"))
            J2.Where(New TField("C", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))

            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("A", "Rol_Id"))
            _Query.Selected(New TField("A", "Rol_Nombre"))

            _Query.Selected(New TField("B", "Usuario_Id"))
            _Query.Selected(New TField("B", "Usuario_Nombre"))
            _Query.Selected(New TField("B", "Usuario_Email"))
            _Query.Selected(New TField("B", "Usuario_Login"))
            _Query.Selected(New TField("B", "Usuario_Corporativo"))
            _Query.Selected(New TField("C", "Horario_Id"))
            _Query.Selected(New TField("B", "Usuario_Expira"))
            _Query.Selected(New TField("B", "Usuario_Cuenta_Bloqueada"))
            _Query.Selected(New TField("B", "Usuario_Forzar_Politica_Pw"))
            _Query.Selected(New TField("B", "Usuario_Puede_Cambiar_Pw"))
            _Query.Selected(New TField("B", "Usuario_Cambiar_Pw_Siguiente_Ingreso"))
            _Query.Selected(New TField("B", "Usuario_Cuenta_Deshabilitada"))

            _Query.From(New TFrom("Seg_Rol", "A", True))
            _Query.From(J1)
            _Query.From(J2)
            _Query.Where(New TField("A", "Rol_Padre"), OperadoresFiltros.Diferente, New TValue(pRolPadre))
            _Query.Where(New TField("A", "Rol_Nivel"), OperadoresFiltros.MayorOIgual, New TValue(pNivel_Padre))

            _Query.OrdenBy("A", "Rol_Padre", TipoOrden.Ascendente)
            _Query.OrdenBy("A", "Rol_Id", TipoOrden.Ascendente)
            _Query.OrdenBy("B", "Usuario_Id", TipoOrden.Ascendente)
            If _Query.Open Then
                For Each Row As DataRow In _Query.Data.Rows
                    Dim Rc_Client As New TRegSegUsuario()
                    ' A row without a user id is skipped instead of being mapped.
                    If IsDBNull(Row("Usuario_Id")) Then
                        Continue For
                    End If
                    Rc_Client.Usuario_Id = Row("Usuario_Id")
                    Rc_Client.Nombre = Row("Usuario_Nombre")
                    Rc_Client.Rol_Nombre = Row("Rol_Nombre")
                    Rc_Client.Rol_Id = Row("Rol_Id")
                    Rc_Client.Email = Row("Usuario_Email")
                    Rc_Client.Login = Row("Usuario_Login")
                    Rc_Client.Corporativo = Row("Usuario_Corporativo")
                    Rc_Client.Horario = Row("Horario_Id")
                    Rc_Client.Expira = Row("Usuario_Expira")
                    Rc_Client.Cuenta_Bloqueada = Row("Usuario_Cuenta_Bloqueada")
                    Rc_Client.Forzar_Politica_Pw = Row("Usuario_Forzar_Politica_Pw")
                    Rc_Client.Puede_Cambiar_Pw = Row("Usuario_Puede_Cambiar_Pw")
                    Rc_Client.Cambiar_Pw_Siguiente_Ingreso = Row("Usuario_Cambiar_Pw_Siguiente_Ingreso")
                    Rc_Client.Cuenta_Deshabilitada = Row("Usuario_Cuenta_Deshabilitada")
                    Lista_Client.Add(Rc_Client)
                Next


            Else
                Save_Msg(Me, _Query.MSG_Error, "List")
                _MsgError = _Query.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
        Return Lista_Client
    End Function

#End Region

    '//----------------------------------Select_x_Otro---------------------------- //

    Public Function Lista_x_Nombre(ByVal pNombre As String) As Boolean
        ' Results go into _Data, not into a list. False is returned both when no user matches and
        ' when the query fails; only in the no-match case are _Cols reset and _MsgError cleared.
        Dim Lista_Client As New List(Of TRegSegUsuario)()
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)


            _Query.Selected(New TField("B", "Usuario_Id"))
            _Query.Selected(New TField("B", "Usuario_Nombre"))
            _Query.Selected(New TField("B", "Usuario_Email"))
            _Query.Selected(New TField("B", "Usuario_Login"))
            _Query.Selected(New TField("B", "Usuario_Corporativo"))
            _Query.Selected(New TField("B", "Usuario_Expira"))
            _Query.Selected(New TField("B", "Usuario_Cuenta_Bloqueada"))
            _Query.Selected(New TField("B", "Usuario_Forzar_Politica_Pw"))
            _Query.Selected(New TField("B", "Usuario_Puede_Cambiar_Pw"))
            _Query.Selected(New TField("B", "Usuario_Cambiar_Pw_Siguiente_Ingreso"))
            _Query.Selected(New TField("B", "Usuario_Cuenta_Deshabilitada"))

            _Query.From(New TFrom("Seg_Usuario", "B", True))
            ' Restricts usuario_id to the set "1,3" as well as the name match.
            _Query.Where(New TField("B", "usuario_id"), OperadoresFiltros.En, New TConjunto("1,3"))
            _Query.Where(New TField("B", "usuario_nombre"), OperadoresFiltros.Parecido, New TConjunto(pNombre))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Query.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = ""
                    ' Clears _Cols so an earlier match is not read as the result of this search.
                    _Cols.Initialize()
                    Return False
                End If

            Else
                Save_Msg(Me, _Query.MSG_Error, "ListXNombreEmpresa")
                _MsgError = _Query.MSG_Error
                Return False

            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same row mapping as Lista, but read from the stored procedure Lista_Usuario_x_Rol_Multiple.
    ''' _Data is cleared before the table is added, so it holds only this call's result.
    ''' </summary>
    Public Function Lista_x_Roles(ByVal pNivel_Padre As Integer, ByVal pRolPadre As Integer) As List(Of WELVAVEX.AccesoTablas.TRegSegUsuario)
        Try
            Dim Lista_Client As New List(Of TRegSegUsuario)()

            Dim Q1 As Boolean = False
            Dim SP As New TStoreProcedure(_Transaccion.Conexion)

            SP.ResultData = True
            ' Role parent goes first and level second, the reverse of this method's parameter
            ' order.
            SP.Param(New TValue(pRolPadre), TTipoParamSP.Input)
            SP.Param(New TValue(pNivel_Padre), TTipoParamSP.Input)
            SP.SpName = "Lista_Usuario_x_Rol_Multiple"
            If SP.Execute = False Then Throw New Exception(SP.MSG_Error)
            ' DataSet table names must be unique, so an earlier "Lista" is cleared before the Add.
            SP.Data.TableName = "Lista"
            Clear()
            _Data.Tables.Add(SP.Data)

            For Each Row As DataRow In SP.Data.Rows
                Dim Rc_Client As New TRegSegUsuario()
                If IsDBNull(Row("Usuario_Id")) Then
                    Continue For
                End If
                Rc_Client.Usuario_Id = Row("Usuario_Id")
                Rc_Client.Nombre = Row("Usuario_Nombre")
                Rc_Client.Rol_Nombre = Row("Rol_Nombre")
                Rc_Client.Rol_Id = Row("Rol_Id")
                Rc_Client.Email = Row("Usuario_Email")
                Rc_Client.Login = Row("Usuario_Login")
                Rc_Client.Corporativo = Row("Usuario_Corporativo")
                Rc_Client.Horario = Row("Horario_Id")
                Rc_Client.Expira = Row("Usuario_Expira")
                Rc_Client.Cuenta_Bloqueada = Row("Usuario_Cuenta_Bloqueada")
                Rc_Client.Forzar_Politica_Pw = Row("Usuario_Forzar_Politica_Pw")
                Rc_Client.Puede_Cambiar_Pw = Row("Usuario_Puede_Cambiar_Pw")
                Rc_Client.Cambiar_Pw_Siguiente_Ingreso = Row("Usuario_Cambiar_Pw_Siguiente_Ingreso")
                Rc_Client.Cuenta_Deshabilitada = Row("Usuario_Cuenta_Deshabilitada")
                Lista_Client.Add(Rc_Client)
            Next
            Return Lista_Client

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes the user whose id is in _Cols, so _Cols must be loaded first. The log entry and all
    ''' five deletes share one transaction: either every change commits, or none does.
    ''' </summary>
    Public Function Remove_Usiario_Seguridad_Licencias() As Boolean
        Try
            _Transaccion.BeginTransaction()

            ' The log is written first, inside the transaction. A failed delete then also rolls
            ' back the log entry.
            If GuardarBitacoraBorrar() = False Then Throw New Exception(_MsgError)

            Dim Qx As New TDelete(_Transaccion.Conexion)

            Qx.Table = "Seg_Menu_Opciones_x_Usuario"
            Qx.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Qx.Execute = False Then
                _MsgError = Qx.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            ' The same TDelete is reused. It is cleared before each table so that the previous
            ' table and condition do not carry over.
            Qx.Clear()
            Qx.Table = "Seg_Menu_x_Usuario"
            Qx.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Qx.Execute = False Then
                _MsgError = Qx.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            Qx.Clear()
            Qx.Table = "Seg_Horario_x_Usuario"
            Qx.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Qx.Execute = False Then
                _MsgError = Qx.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            Qx.Clear()
            Qx.Table = "Seg_Password_Historico"
            Qx.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Qx.Execute = False Then
                _MsgError = Qx.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            ' Seg_Usuario goes last, so any row in the tables above that refers to this user is
            ' gone before the user row is deleted.
            Qx.Clear()
            Qx.Table = "Seg_Usuario"
            Qx.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Qx.Execute = False Then
                _MsgError = Qx.MSG_Error
                Throw New Exception(MSG_Error)
            End If

            ' Commit is reached only after every delete succeeded. Any failure above throws into
            ' the catch, which rolls back.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function


End Class
End Namespace
