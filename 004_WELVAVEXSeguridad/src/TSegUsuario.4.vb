' Reads and updates security records for users: roles with their users, the users of one role, a
' user's name, permission checks on menu options, and password changes. Every method works on the
' connection of the shared _Transaccion and takes the current user from the shared _Cols record,
' so _Cols.Usuario_Id must be loaded before the name lookup and the permission checks can match
' anything. The permission checks call BuscarUsuario first, then look for a matching row in
' Seg_Menu_Opciones_x_Usuario. When a check passes, they write a log entry through
' TSegBitacoraValidacionOpcion. Public methods report failure as False or Nothing, with the text
' left in Save_Msg and/or _MsgError, rather than by throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Collections.Generic
Imports System.Linq
Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits WELVAVEX.AccesoTablas.TManagerTable



    ''' <summary>
    ''' Returns only a success flag; the rows themselves are appended to _Data.Tables for the caller
    ''' to read. Roles come from Seg_Rol (A), and their users are attached by a LEFT join to
    ''' Seg_Usuario (B), so a role with no users still yields one row whose Usuario_Id and
    ''' Usuario_Nombre are null.
    ''' </summary>
    Public Function Lista_Con_Roles(ByVal pNivel_Padre As Integer) As Boolean
        Try
            Dim _join As New TJoin(TTipoJoin.LEFT, "Seg_Usuario", "B", True)
            ' The join's Where builds its ON condition (B.Rol_Id = A.Rol_Id), not a filter on the
            ' whole result, which is what keeps roles without users in the result.
            _join.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TField("A", "Rol_Id"))

            Dim _Select As New TQuery(Me._Transaccion.Conexion)
            _Select.Selected(New TField("A", "Rol_Id"))
            _Select.Selected(New TField("A", "Rol_Nombre"))
            _Select.Selected(New TField("B", "Usuario_Id"))
            _Select.Selected(New TField("B", "Usuario_Nombre"))
            _Select.Selected(New TField("A", "Rol_Padre"))
            _Select.From(New TFrom("Seg_Rol", "A", True))
            _Select.From(_join)
            ' The comparison is strict: with pNivel_Padre = 1, roles of level 1 are excluded and
            ' levels 2 and up are returned.
            _Select.Where(New TField("A", "Rol_Nivel"), OperadoresFiltros.Mayor, New TValue(pNivel_Padre))
            ' Sorting by parent, then role, then user puts each role's users in consecutive rows,
            ' and puts sibling roles under the same parent next to each other.
            _Select.OrdenBy("A", "Rol_Padre", TipoOrden.Ascendente)
            _Select.OrdenBy("A", "Rol_Id", TipoOrden.Ascendente)
            _Select.OrdenBy("B", "Usuario_Id", TipoOrden.Ascendente)


            If _Select.Open() Then
                Me._Data.Tables.Add(_Select.Data)
                Return True
            Else
                ' A failed Open is only logged through Save_Msg; unlike the Catch branch,
                ' _MsgError is left as it was.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Select.MSG_Error, "Lista_Con_Roles")
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty list when nothing matches and Nothing on any failure, so callers must check
    ''' for Nothing before iterating. The INNER join to Seg_Usuario_x_Rol keeps only users that have
    ''' a row whose Rol_Id equals the argument.
    ''' </summary>
    Public Function Lista_Con_Roles_x_Padre(ByVal pNivel_Padre As Integer) As List(Of TRegSegUsuario)
        Dim lista As New List(Of TRegSegUsuario)

        Try
            Dim _join As New TJoin(TTipoJoin.INNER, "Seg_Usuario_x_Rol", "B", True)
            _join.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))
            ' Comparing the role to a constant inside the ON clause of an inner join filters the
            ' same way a WHERE condition would.
            _join.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pNivel_Padre))

            Dim _Select As New TQuery(Me._Transaccion.Conexion)
            _Select.Selected(New TField("A", "Usuario_Id"))
            _Select.Selected(New TField("A", "Usuario_Nombre"))
            _Select.Selected(New TField("A", "Usuario_Email"))
            _Select.Selected(New TField("A", "Usuario_Login"))
            _Select.Selected(New TField("A", "Usuario_Corporativo"))
            _Select.Selected(New TField("A", "Usuario_Expira"))
            _Select.Selected(New TField("A", "Usuario_Cuenta_Bloqueada"))
            _Select.Selected(New TField("A", "Usuario_Forzar_Politica_Pw"))
            _Select.Selected(New TField("A", "Usuario_Puede_Cambiar_Pw"))
            _Select.Selected(New TField("A", "Usuario_Cambiar_Pw_Siguiente_Ingreso"))
            _Select.Selected(New TField("A", "Usuario_Cuenta_Deshabilitada"))
            _Select.From(New TFrom("Seg_Usuario", "A", True))
            _Select.From(_join)
            _Select.OrdenBy("A", "Usuario_Id", TipoOrden.Ascendente)
            ' Users flagged as deleted (Usuario_Eliminado other than 0) are left out.
            _Select.Where(New TField("A", "Usuario_Eliminado"), OperadoresFiltros.Igual, New TValue(0))

            If _Select.Open() Then
                For Each fila As System.Data.DataRow In _Select.Data.Rows
                    Dim _reg As New TRegSegUsuario
                    ' A row with a null Usuario_Id is skipped instead of producing an empty
                    ' record.
                    If IsDBNull(fila("Usuario_Id")) Then
                        Continue For
                    End If

                    ' Each column is assigned straight from the row object; an exception thrown
                    ' while filling any record lands in the Catch below, and the whole call then
                    ' returns Nothing, dropping the records already built.
                    _reg.Usuario_Id = fila("Usuario_Id")
                    _reg.Nombre = fila("Usuario_Nombre")
                    _reg.Email = fila("Usuario_Email")
                    _reg.Login = fila("Usuario_Login")
                    _reg.Corporativo = fila("Usuario_Corporativo")
                    _reg.Expira = fila("Usuario_Expira")
                    _reg.Cuenta_Bloqueada = fila("Usuario_Cuenta_Bloqueada")
                    _reg.Forzar_Politica_Pw = fila("Usuario_Forzar_Politica_Pw")
                    _reg.Puede_Cambiar_Pw = fila("Usuario_Puede_Cambiar_Pw")
                    _reg.Cambiar_Pw_Siguiente_Ingreso = fila("Usuario_Cambiar_Pw_Siguiente_Ingreso")
                    _reg.Cuenta_Deshabilitada = fila("Usuario_Cuenta_Deshabilitada")

                    lista.Add(_reg)
                Next
            Else
                ' This failure path sets both Save_Msg and _MsgError; the Catch path sets only
                ' _MsgError.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Select.MSG_Error, "List")
                Me._MsgError = _Select.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return Nothing
        End Try
        Return lista
    End Function
    ''' <summary>
    ''' Fills _Cols.Nombre for the user whose Usuario_Id is already in _Cols. An unknown id is not
    ''' an error: the name becomes an empty string and the call still returns True. False means only
    ''' that the query failed or threw.
    ''' </summary>
    Public Function Obtener_Nombre() As Boolean
        Try
            Dim _select As New TQuery(Me._Transaccion.Conexion)
            _select.Selected(New TField("A", "Usuario_Nombre"))
            _select.From(New TFrom("Seg_Usuario", "A", True))
            _select.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Usuario_Id))

            If _select.Open Then
                If _select.RowCount > 0 Then
                    _Cols.Nombre = _select.Data.Rows(0)("Usuario_Nombre")
                Else
                    _Cols.Nombre = ""
                End If
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _select.MSG_Error, "Obtener_Nombre")
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Passes only when three checks succeed in order: BuscarUsuario, BuscarSucursal for the
    ''' company, branch and login in pOpcion, and a row in Seg_Menu_Opciones_x_Usuario for the
    ''' module, menu, option and user. If any check fails, the method returns False without setting
    ''' a message. The only message is written when the option query itself fails.
    ''' </summary>
    Public Function Validar_OpcionSucursal(ByVal pOpcion As TRegSegBitacoraValidacionOpcion) As Boolean
        Try

            'este metodo busca si el usuario tiene permiso a la sucursal a la que trata de acceder
            If Me.BuscarUsuario() = True Then

                If Me.BuscarSucursal(pOpcion.Emp_id, pOpcion.Suc_id, pOpcion.Usuario_Login) = True Then

                    ' The option query filters on _Cols.Usuario_Id, so it depends on the user data
                    ' left in _Cols by the BuscarUsuario call above.
                    Dim _Select As New TQuery(Me._Transaccion.Conexion)
                    Dim oMenuOpc As New WELVAVEX.AccesoTablas.TRegSegMenuOpciones
                    With _Select
                        .Selected(New TField("A", "Opcion_Id"))
                        .From(New TFrom("Seg_Menu_Opciones_x_Usuario", "A"))
                        .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pOpcion.Modulo_Id))
                        .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pOpcion.Menu_Id))
                        .Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(pOpcion.Opcion_Id))
                        .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Usuario_Id))
                        If .Open Then
                            If .RowCount > 0 Then
                                Dim oBit As New WELVAVEX.Seguridad.TSegBitacoraValidacionOpcion(Me._Transaccion.Conexion)
                                ' The log entry reuses the caller's pOpcion and overwrites only
                                ' Usuario_Id, so the logged user is the one held in _Cols,
                                ' whatever id pOpcion carried.
                                oBit.Col = pOpcion
                                oBit.Col.Usuario_Id = Me._Cols.Usuario_Id
                                ' True is returned once the permission row has been found; the
                                ' result of Insert is not consulted.
                                oBit.Insert()
                                Return True
                            Else
                                Return False
                            End If

                        Else
                            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Select.MSG_Error, "Validar_Opcion")
                            Return False
                        End If


                    End With
                Else
                    Return False
                End If

            Else
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as Validar_OpcionSucursal, except that the second check is Buscar_Cadena,
    ''' using the company, the Cadena_id and the login from pOpcion instead of the branch.
    ''' </summary>
    Public Function Validar_Opcion_Cadena(ByVal pOpcion As TRegSegBitacoraValidacionOpcion) As Boolean
        Try

            'este metodo busca si el usuario tiene permiso a la cadena a la que trata de acceder 

            If Me.BuscarUsuario() = True Then

                If Me.Buscar_Cadena(pOpcion.Emp_id, pOpcion.Cadena_id, pOpcion.Usuario_Login) = True Then

                    ' As in the branch check, a permission row exists only when module, menu,
                    ' option and the Usuario_Id now in _Cols all match.
                    Dim _Select As New TQuery(Me._Transaccion.Conexion)
                    Dim oMenuOpc As New WELVAVEX.AccesoTablas.TRegSegMenuOpciones
                    With _Select
                        .Selected(New TField("A", "Opcion_Id"))
                        .From(New TFrom("Seg_Menu_Opciones_x_Usuario", "A"))
                        .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pOpcion.Modulo_Id))
                        .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pOpcion.Menu_Id))
                        .Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(pOpcion.Opcion_Id))
                        .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Usuario_Id))
                        If .Open Then
                            If .RowCount > 0 Then
                                Dim oBit As New WELVAVEX.Seguridad.TSegBitacoraValidacionOpcion(Me._Transaccion.Conexion)
                                oBit.Col = pOpcion
                                oBit.Col.Usuario_Id = Me._Cols.Usuario_Id
                                oBit.Insert()
                                Return True
                            Else
                                Return False
                            End If

                        Else
                            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Select.MSG_Error, "Validar_Opcion_Cadena")
                            Return False
                        End If


                    End With
                Else
                    Return False
                End If

            Else
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the user and the option only, with no branch or chain check. The log record is built
    ''' here from the three ids, because no caller record is passed in.
    ''' </summary>
    Public Function Validar_Opcion(ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer) As Boolean
        Try
            If Me.BuscarUsuario() = True Then

                Dim _Select As New TQuery(Me._Transaccion.Conexion)
                Dim oMenuOpc As New WELVAVEX.AccesoTablas.TRegSegMenuOpciones
                With _Select
                    .Selected(New TField("A", "Opcion_Id"))
                    .From(New TFrom("Seg_Menu_Opciones_x_Usuario", "A"))
                    .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
                    .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu_Id))
                    .Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(pOpcion_Id))
                    .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Usuario_Id))
                    If .Open Then
                        If .RowCount > 0 Then
                            Dim oBit As New WELVAVEX.Seguridad.TSegBitacoraValidacionOpcion(Me._Transaccion.Conexion)
                            With oBit
                                ' Only the ids and the user come from real data. The timestamp is
                                ' taken from Now, Documento is fixed at 1, and the text fields get
                                ' fixed empty or single-space strings.
                                .Col.Modulo_Id = pModulo_Id
                                .Col.Menu_Id = pMenu_Id
                                .Col.Opcion_Id = pOpcion_Id
                                .Col.Usuario_Id = Me._Cols.Usuario_Id
                                .Col.Fecha_Validacion = Now
                                .Col.Comentario = ""
                                .Col.Descripcion = " "
                                .Col.Documento = 1
                                .Col.Pantalla = ""
                                .Col.Tipo_Documento = " "
                                .Insert()
                            End With
                            Return True
                        Else

                            Return False
                        End If

                    Else
                        ' A query failure is logged under the name "Validar_Opcion", the same tag
                        ' used by the other overload.
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Select.MSG_Error, "Validar_Opcion")
                        Return False
                    End If


                End With
            Else
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Does the same user and option check as the overload above but logs the caller's pOpcion,
    ''' with Usuario_Id replaced by the one held in _Cols.
    ''' </summary>
    Public Function Validar_Opcion(ByVal pOpcion As TRegSegBitacoraValidacionOpcion) As Boolean
        Try
            If Me.BuscarUsuario() = True Then

                Dim _Select As New TQuery(Me._Transaccion.Conexion)
                Dim oMenuOpc As New WELVAVEX.AccesoTablas.TRegSegMenuOpciones
                With _Select
                    .Selected(New TField("A", "Opcion_Id"))
                    .From(New TFrom("Seg_Menu_Opciones_x_Usuario", "A"))
                    .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pOpcion.Modulo_Id))
                    .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pOpcion.Menu_Id))
                    .Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(pOpcion.Opcion_Id))
                    .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Usuario_Id))
                    If .Open Then
                        If .RowCount > 0 Then
                            Dim oBit As New WELVAVEX.Seguridad.TSegBitacoraValidacionOpcion(Me._Transaccion.Conexion)
                            oBit.Col = pOpcion
                            oBit.Col.Usuario_Id = Me._Cols.Usuario_Id
                            oBit.Insert()
                            Return True
                        Else
                            Return False
                        End If

                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Select.MSG_Error, "Validar_Opcion")
                        Return False
                    End If


                End With
            Else
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns an empty string when the password is acceptable and the first failure message
    ''' otherwise. Internally it throws and catches its own exceptions, so callers only ever see a
    ''' string. Length is always checked against pParam.Col.Longitud; the character-class checks run
    ''' only when _Cols.Forzar_Politica_Pw is set.
    ''' </summary>
    Private Function VerificaComplejidad(ByVal pParam As Welvavex.Parametros.TParametrosSeguridad, _
                                         ByVal pNuevoPassword As String) As String
        Try
            ' Example: with Longitud = 8, "Abc1234" (7 characters) fails here, while "Abc12345"
            ' reaches the class checks.
            If pNuevoPassword.Length < pParam.Col.Longitud Then
                Throw New Exception("La longitud de password debe ser mayor o igual a " & pParam.Col.Longitud)
            End If

            If _Cols.Forzar_Politica_Pw Then
                Dim _Numeros As Boolean = False
                Dim _Letras As Boolean = False
                Dim _Mayusculas As Boolean = False
                ' Scans every character and raises one flag per class found. Symbols and
                ' characters outside these ranges count toward the length but satisfy no class.
                For T As Integer = 0 To pNuevoPassword.Length - 1
                    Dim iascii As Integer = Asc(pNuevoPassword.Substring(T, 1))

                    If (iascii >= 65 And iascii <= 90) Then
                        _Mayusculas = True 'es mayuscula
                    End If


                    If (iascii >= 48 And iascii <= 57) Then
                        _Numeros = True 'es numero
                    End If

                    If (iascii >= 97 And iascii <= 122) Then
                        _Letras = True 'es minuscula
                    End If
                Next

                ' The checks run in a fixed order (uppercase, digits, lowercase), so only the
                ' first missing class is reported. For example, "abc12345" returns the uppercase
                ' message even though it also has digits.
                If Not _Mayusculas Then
                    Throw New Exception("El password debe contener letras mayúsculas.")
                End If

                If Not _Numeros Then
                    Throw New Exception("El password debe contener números.")
                End If

                If Not _Letras Then
                    Throw New Exception("El password debe contener letras minúsculas.")
                End If

            End If

            Return ""
        Catch ex As Exception
            ' Any exception, including one caused by a null password, comes back as its message
            ' text instead of propagating to the caller.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Applies a chain of checks in order: user lookup, account message, difference from the
    ''' current password, permission to change, history, and complexity. Only then does it update
    ''' Seg_Usuario. Every rejection returns False with the reason in _MsgError.
    ''' </summary>
    Public Function Cambiar_Password(ByVal pNuevoPassword As String) As Boolean
        Try

            ' If this lookup fails, the method reports that the user does not exist or that the
            ' current password is wrong; it does not tell the two cases apart.
            If Me.BuscarUsuario(False, False) = True Then
                ' An empty account message or "cambiar" lets the change go ahead; any other
                ' message stops it, and that message becomes the error text.
                If Me._Cols.Mensaje <> "" And Me._Cols.Mensaje <> "cambiar" Then
                    Me._MsgError = _Cols.Mensaje
                    Return False
                Else
                    ' Compares the new password with the Password value that BuscarUsuario loaded
                    ' into _Cols.
                    If Me._Cols.Password = pNuevoPassword Then
                        Me._MsgError = "La nueva contraseña debe ser diferente a la actual"
                        Return False
                    End If
                    Dim _ValidarParam As New Welvavex.Parametros.TParametrosSeguridad(Me._Transaccion.Conexion)

                    Dim _Param As TRegParamSeguridad

                    Dim _MSG_Validacion As String = ""
                    ' ListKey loads the security parameters into Col. Historia sets how many past
                    ' passwords the history check and the history save use, and Vigencia sets how
                    ' many days the new password stays valid.
                    _ValidarParam.ListKey()
                    _Param = _ValidarParam.Col

                    ' Either flag is enough: a user who may normally change the password, or one
                    ' forced to change it at next login, can go ahead.
                    If _Cols.Puede_Cambiar_Pw Or _Cols.Cambiar_Pw_Siguiente_Ingreso Then

                        ' The history is checked with the encrypted form, and that same encrypted
                        ' value is what the update stores. Complexity, by contrast, is checked on
                        ' the plain text.
                        Dim PasswordAES As String = EncriptarAES(pNuevoPassword)
                        If Not Esta_Clave_En_Historico(PasswordAES, _Param.Historia) Then

                            _MSG_Validacion = Me.VerificaComplejidad(_ValidarParam, pNuevoPassword)
                            If _MSG_Validacion = "" Then
                                ' Example: with Vigencia = 90, the new password expires 90 days
                                ' from now. The next step saves the current password to the
                                ' history before the update, so that entry remains even if the
                                ' update then fails.
                                Dim _FechaExpiraPW As Date = Now.AddDays(_Param.Vigencia)

                                'si las validaciones son correctas se hace el update del password
                                Me.GuardarClaveAnterior(Me._Cols.Password, Me._Cols.Usuario_Id, _Param.Historia, False)

                                ' The update clears the forced-change flag, stores the encrypted
                                ' password and sets Usuario_Password_AES to 1 to mark the stored
                                ' value as AES. It affects only the row of the current Usuario_Id.
                                Dim _Update As New TUpdate(Me._Transaccion.Conexion)
                                _Update.Table = "Seg_Usuario"
                                _Update.SetValue("Usuario_Cambiar_Pw_Siguiente_Ingreso", New TValue(0))
                                _Update.SetValue("Usuario_Password", New TValue(PasswordAES))
                                _Update.SetValue("Usuario_Fec_Actualizacion", New TValue(Now))
                                _Update.SetValue("Usuario_Fecha_Exp_Pw", New TValue(_FechaExpiraPW)) 'se le actualiza la fecha de expiracion de la nueva clave
                                _Update.SetValue("Usuario_Password_AES", New TValue(1))
                                _Update.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Usuario_Id))
                                If _Update.Execute Then

                                    Return True


                                Else

                                    ' A failed update is both logged and copied into _MsgError so
                                    ' that the caller can show the reason.
                                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Update.MSG_Error, "Cambiar_Password")
                                    Me._MsgError = _Update.MSG_Error
                                    Return False

                                End If
                            Else
                                'NO pasa las validaciones de complejidad
                                Me._MsgError = _MSG_Validacion
                                Return False
                            End If
                        Else
                            'la contraseña se encuentra en historico
                            Me._MsgError = "La contraseña fue utilizada recientemente"
                            Return False
                        End If
                    Else
                        'no puede modificar
                        Me._MsgError = "El usuario no puede modificar la contraseña. Comuníquese con el administrador del sistema"
                        Return False
                    End If

                End If
            Else
                ' Exceptions thrown during any of these steps are caught below and reported the
                ' same way, as False with _MsgError set.
                Me._MsgError = "El usuario no existe o la contraseña actual es incorrecta"
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
End Namespace
