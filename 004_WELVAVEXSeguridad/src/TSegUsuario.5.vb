' Handles password changes for the current user, token checks in Seg_Conexiones, and loading
' company and branch hierarchies into the class's data set. The password methods work only after
' BuscarUsuarioEspecifico finds the user. They load the security parameters, archive the old
' password with GuardarClaveAnterior, and then update Seg_Usuario with an AES-encrypted password
' and a new expiry date. The token methods match a token against the Desde/Hasta window of the
' current time, and ValidarLlave can push that window forward through Actualizar_LlaveFechaHasta.
' Failures are logged with Save_Msg, copied into _MsgError and reported as a False return.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

#Region "Funciones sobre la tabla SEG_USUARIO"
Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits TManagerTable

#Region "Para la empresa que interactúan mucho usando el aplicativo, los cuales se logueán con frecuencia"

    ''' <summary>
    ''' Cambia password a un usuario, validando: Vigencia, Historia, y Complejidad de la clave
    ''' </summary>
    ''' <param name="pNuevoPassword">Nuevo Password</param>
    ''' <returns>Verdadero/Falso</returns>
    ''' <remarks></remarks>
    Public Function Cambiar_Password_Usuario_Especifico(ByVal pNuevoPassword As String) As Boolean

        ' Any exception raised during the lookup, the parameter load or the update is caught below
        ' and turns into a False return.
        Try
            Dim msg As String = ""

            ' The _Cols.Password and _Cols.Usuario_Id values used below are read only after this
            ' lookup returns True.
            If BuscarUsuarioEspecifico() Then

                Dim RegSeguridad As TRegParamSeguridad
                ' ListKey loads the security parameters and Col returns their record. Vigencia is
                ' a number of days, so a Vigencia of 30 applied at 10:00 on day N gives an expiry
                ' at 10:00 on day N+30. Historia is passed to GuardarClaveAnterior.
                Dim objSegu As New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion) : objSegu.ListKey() : RegSeguridad = objSegu.Col

                'Validar la complejidad de la nueva clave de acceso
                Dim FechaExp As DateTime = Now.AddDays(RegSeguridad.Vigencia)

                ' The complexity check runs before anything is written, so a rejected password
                ' leaves both the history and the user row unchanged.
                msg = VerificaComplejidad(objSegu, pNuevoPassword)
                If msg <> "" Then
                    ' The rejection text goes only to _MsgError and is not logged through
                    ' Save_Msg.
                    _MsgError = msg : Return False
                End If

                'Guardar la clave anterior en la tabla de históricos
                GuardarClaveAnterior(_Cols.Password, _Cols.Usuario_Id, RegSeguridad.Historia, True)

                'Grabar la nueva clave de acceso
                Dim objstd As New TUpdate(Me._Transaccion.Conexion)

                ' The old password has already been archived at this point, and this method does
                ' not undo that entry if the update below fails.
                objstd.Table = "Seg_Usuario"
                ' EncriptarAES encrypts the new password before it is stored, and the row also
                ' gets Usuario_Password_AES = 1 in the same update.
                objstd.SetValue("Usuario_Password", New TValue(EncriptarAES(pNuevoPassword)))
                objstd.SetValue("Usuario_Fec_Actualizacion", New TValue(Now))
                objstd.SetValue("Usuario_Password_AES", New TValue(1))
                objstd.SetValue("Usuario_Fecha_Exp_Pw", New TValue(FechaExp))

                ' The update is limited to the single user id found by BuscarUsuarioEspecifico.
                objstd.Where(New TField("Usuario_Id"), OperadoresFiltros.igual, New TValue(_Cols.Usuario_Id))

                If objstd.Execute Then
                    Return True
                Else
                    ' Database failures are logged under this method's name and their text is
                    ' copied into _MsgError.
                    Save_Msg(objstd.MSG_Error, "Cambiar_Password_Usuario_Especifico")
                    _MsgError = objstd.MSG_Error
                    Return False
                End If
            Else
                ' This message is returned when the lookup finds no user, and nothing is written.
                _MsgError = "El usuario no existe" : Return False
            End If

        Catch ex As Exception
            ' Unexpected exceptions are logged with their Source, not with the method name.
            Save_Msg(ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cambia el password a un usuario, validando: Verificación de la complijidad, guarda la clave anterior y graba la nueva clave
    ''' </summary>
    ''' <param name="pNuevoPassword">Nueva clave de acceso</param>
    ''' <returns>Verdadero/Flaso</returns>
    ''' <remarks>Creada: Febrero 21/2012</remarks>
    Public Function Cambiar_Password_Usuario_Especifico_Automatico(ByVal pNuevoPassword As String) As Boolean

        ' Follows the same flow as Cambiar_Password_Usuario_Especifico but skips
        ' VerificaComplejidad, so any password text is accepted.
        Try

            If BuscarUsuarioEspecifico() Then

                Dim RegSeguridad As TRegParamSeguridad
                Dim objSegu As New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion) : objSegu.ListKey() : RegSeguridad = objSegu.Col

                ' The expiry is computed the same way, as the current time plus Vigencia days.
                Dim FechaExp As DateTime = Now.AddDays(RegSeguridad.Vigencia)

                'Guardar la clave anterior en la tabla de históricos
                GuardarClaveAnterior(_Cols.Password, _Cols.Usuario_Id, RegSeguridad.Historia, True)

                'Grabar la nueva clave de acceso
                Dim objstd As New TUpdate(Me._Transaccion.Conexion)

                objstd.Table = "Seg_Usuario"
                objstd.SetValue("Usuario_Password", New TValue(EncriptarAES(pNuevoPassword)))
                objstd.SetValue("Usuario_Password_AES", New TValue(1))
                objstd.SetValue("Usuario_Fec_Actualizacion", New TValue(Now))
                objstd.SetValue("Usuario_Fecha_Exp_Pw", New TValue(FechaExp))
                ' This flag is set only on this path. The manual change above leaves the flag as
                ' it was.
                objstd.SetValue("Usuario_Cambiar_Pw_Siguiente_Ingreso", New TValue(1))

                objstd.Where(New TField("Usuario_Id"), OperadoresFiltros.igual, New TValue(_Cols.Usuario_Id))

                If objstd.Execute Then
                    Return True
                Else
                    ' Log entries from this path carry the label
                    ' Cambiar_Password_Usuario_Especifico, so both password methods appear under
                    ' one name in the log.
                    Save_Msg(objstd.MSG_Error, "Cambiar_Password_Usuario_Especifico")
                    _MsgError = objstd.MSG_Error
                    Return False
                End If
            Else
                _MsgError = "El usuario no existe" : Return False
            End If

        Catch ex As Exception
            Save_Msg(ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Valida que la llave esté vigente, y su fecha_hasta sea igual a la fecha actual
    ''' </summary>
    ''' <param name="pLlave">Llave generada</param>
    ''' <returns>Verdadero/Falso</returns>
    ''' <remarks></remarks>
    Public Function ValidarLlave(ByVal pLlave As String) As Boolean

        ' The result starts as True and changes only when an exception reaches the Catch block. A
        ' matching token therefore returns True even when its window is not extended.
        ValidarLlave = True
        ' Only the segment before the first "/" is used as the token, so "ABC/123" is looked up as
        ' "ABC". The split runs before the Try block.
        Dim Datos() As String = pLlave.Split("/")

        Try
            ' An empty token is turned into an exception, which the Catch block logs and answers
            ' with False.
            If pLlave = "" Then
                Throw New Exception("TOKEN=OFF. El token viene vacío") 'Se envió un string vacío para que NO tenga en cuenta la validación del token
            End If

            Dim objDB As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim Si_Existe As Boolean = 0

            With objDB
                .Selected(New TField("A", "Consecutivo"))
                .Selected(New TField("A", "Token"))
                ' getdate() takes the time from the database server clock. The Desde/Hasta filters
                ' below use Now from the application machine.
                .Selected(New TField("", "getdate()", "FechaActual"))
                .Selected(New TField("A", "Hasta", "FechaHasta"))

                .From(New TFrom("Seg_Conexiones", "A", True))

                ' A row qualifies only when the token matches and Now falls inside its Desde–Hasta
                ' window.
                .Where(New TField("Token"), OperadoresFiltros.igual, New TValue(Datos(0).ToString))
                .Where(New TField("Desde"), OperadoresFiltros.MenorOIgual, New TValue(Now))
                .Where(New TField("Hasta"), OperadoresFiltros.MayorOIgual, New TValue(Now))

                If Not .Open() Then
                    Throw New Exception(.MSG_Error)
                Else
                    ' When no active row exists, the method returns False through an exception,
                    ' and the token appears in the logged message.
                    If .RowCount = 0 Then
                        ValidarLlave = False
                        Throw New Exception("Ejecutado desde algún método donde la llave viene vacía: " & Datos(0).ToString)
                    Else
                        Dim Fecha_Actual As DateTime = CDate(objDB.Data.Rows(0).Item("FechaActual"))
                        ' Fecha_Registro is the server date with its time part removed.
                        Dim Fecha_Registro As DateTime = New DateTime(Fecha_Actual.Year, Fecha_Actual.Month, Fecha_Actual.Day)

                        ' The extension is considered only after 23:30 server time, so it happens
                        ' at 23:45 but not at 23:15.
                        If Fecha_Actual > New DateTime(Fecha_Actual.Year, Fecha_Actual.Month, Fecha_Actual.Day, 23, 30, 0) Then
                            Dim Fecha_Hasta As DateTime = CDate(objDB.Data.Rows(0).Item("FechaHasta"))
                            Dim Fecha_Hasta_OK As DateTime = New DateTime(Fecha_Hasta.Year, Fecha_Hasta.Month, Fecha_Hasta.Day)
                            ' When the Hasta date is today or earlier, the window is extended one
                            ' day. For example, a Hasta of 23:59 today checked at 23:40 moves to
                            ' 23:59 tomorrow, so the session survives midnight.
                            If Fecha_Registro >= Fecha_Hasta_OK Then
                                ' The result of Actualizar_LlaveFechaHasta is ignored, so a failed
                                ' extension does not change the True result of this method.
                                Actualizar_LlaveFechaHasta(CLng(objDB.Data.Rows(0).Item("Consecutivo")))
                            End If
                        End If
                    End If
                End If
            End With

        Catch ex As Exception
            Save_Msg(ex.Message, "ValidarLlave")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the token is already active. Otherwise it registers the token for the
    ''' current user, valid for the whole current day. It returns False only when the query or the
    ''' insert fails.
    ''' </summary>
    Public Function Validar_Llave_Fija(ByVal pLlave As String) As Boolean

        Try
            Dim objDB As New TQuery(Me._Transaccion.Conexion)
            ' The numeric 0 converts to False.
            Dim Si_Existe As Boolean = 0

            With objDB
                .Selected(New TField("A", "Token"))
                .From(New TFrom("Seg_Conexiones", "A", True))
                .Where(New TField("Token"), OperadoresFiltros.igual, New TValue(pLlave))
                .Where(New TField("Desde"), OperadoresFiltros.MenorOIgual, New TValue(Now))
                .Where(New TField("Hasta"), OperadoresFiltros.MayorOIgual, New TValue(Now))

                If Not .Open() Then
                    Throw New Exception(.MSG_Error)
                Else
                    ' An active row leaves Si_Existe True and skips the insert, so control reaches
                    ' the final Return.
                    If .RowCount > 0 Then
                        Si_Existe = True
                    Else
                        Dim objst As New TInsert(Me._Transaccion.Conexion)

                        objst.Table = "Seg_Conexiones"
                        objst.Into("Token", New TValue(pLlave))
                        ' The new row is tied to _Cols.Usuario_Id, so _Cols must already hold the
                        ' intended user.
                        objst.Into("Usuario_ID", New TValue(Me._Cols.Usuario_Id))
                        objst.Into("Ultimo_Acceso", New TValue(Now))
                        objst.Into("Desde", New TValue(New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)))
                        ' The window runs from 00:00 to 23:59 of today. A token registered at
                        ' 14:00 expires at 23:59 unless ValidarLlave extends it.
                        objst.Into("Hasta", New TValue(New Date(Now.Year, Now.Month, Now.Day, 23, 59, 0)))

                        If objst.Execute Then
                            Return True
                        Else
                            Save_Msg(objst.MSG_Error, "Validar_Llave_Fija")
                            _MsgError = objst.MSG_Error
                            Return False
                        End If
                    End If
                End If
            End With

            ' This line is reached only when an active row was found.
            Return (Si_Existe)
        Catch ex As Exception
            Save_Msg(ex.Message, "Validar_Llave_Fija")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Function Actualizar_LlaveFechaHasta(ByVal pConsecutivo As Long) As Boolean

        ' The result stays True unless the update fails and the Catch block runs.
        Actualizar_LlaveFechaHasta = True

        Try
            Dim objstd As New TUpdate(Me._Transaccion.Conexion)
            objstd.Table = "Seg_Conexiones"

            ' "Hasta + 1" is passed as a field, so the database evaluates it. In SQL Server,
            ' adding 1 to a datetime adds one day, turning 23:59 of day N into 23:59 of day N+1.
            objstd.SetValue("Hasta", New TField("Hasta + 1"))
            objstd.Where(New TField("Consecutivo"), OperadoresFiltros.igual, New TValue(pConsecutivo))

            ' A failed update is thrown so that the Catch block logs it and returns False.
            If Not objstd.Execute Then
                Throw New Exception(objstd.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(ex.Message, "Actualizar_LlaveFechaHasta")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the Empresa, Nivel1, Nivel2, Nivel3 and Sucursal hierarchy. Only companies granted to
    ''' the role through Seg_Empresa_x_Rol and branches granted through Seg_Sucursal_x_Rol are kept.
    ''' </summary>
    Public Function Obtener_Localizacion(ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim objDB As New TQuery(Me._Transaccion.Conexion)

            objDB.Selected(New TField("A", "Emp_Id"))
            objDB.Selected(New TField("A", "Emp_Nombre"))
            objDB.Selected(New TField("B", "Nivel1_Id"))
            objDB.Selected(New TField("B", "Nivel1_Nombre"))
            objDB.Selected(New TField("C", "Nivel2_Id"))
            objDB.Selected(New TField("C", "Nivel2_Nombre"))
            objDB.Selected(New TField("D", "Nivel3_Id"))
            objDB.Selected(New TField("D", "Nivel3_Nombre"))
            objDB.Selected(New TField("E", "Suc_Id"))
            objDB.Selected(New TField("E", "Suc_Nombre"))
            objDB.Selected(New TField("E", "Suc_CEDI"))
            ' Every row gets a constant 0 column named Asociado.
            objDB.Selected(New TValue(0, "Asociado"))

            ' The tables are listed without join clauses, and the Where conditions below link them
            ' level by level.
            objDB.From(New TFrom("Empresa", "A", True))
            objDB.From(New TFrom("Nivel1", "B", True))
            objDB.From(New TFrom("Nivel2", "C", True))
            objDB.From(New TFrom("Nivel3", "D", True))
            objDB.From(New TFrom("Sucursal", "E", True))
            objDB.From(New TFrom("Seg_Empresa_x_Rol", "F", True))
            objDB.From(New TFrom("Seg_Sucursal_x_Rol", "G", True))

            objDB.Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
            ' Rows whose id is 0 are excluded at every level (Nivel1, Nivel2, Nivel3 and
            ' Sucursal).
            objDB.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.diferente, New TValue(0))

            objDB.Where(New TField("C", "Emp_Id"), OperadoresFiltros.igual, New TField("B", "Emp_Id"))
            objDB.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.igual, New TField("B", "Nivel1_Id"))
            objDB.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.diferente, New TValue(0))

            objDB.Where(New TField("D", "Emp_Id"), OperadoresFiltros.igual, New TField("C", "Emp_Id"))
            objDB.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.igual, New TField("C", "Nivel1_Id"))
            objDB.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.igual, New TField("C", "Nivel2_Id"))
            objDB.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.diferente, New TValue(0))

            objDB.Where(New TField("E", "Emp_Id"), OperadoresFiltros.igual, New TField("D", "Emp_Id"))
            objDB.Where(New TField("E", "Suc_Id"), OperadoresFiltros.diferente, New TValue(0))
            ' A branch must match all three level ids of its Nivel3 row as well as the company, so
            ' it appears only under its exact position in the hierarchy.
            objDB.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.igual, New TField("D", "Nivel1_Id"))
            objDB.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.igual, New TField("D", "Nivel2_Id"))
            objDB.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.igual, New TField("D", "Nivel3_Id"))

            'Relacionar el usuario con la empresa y el rol
            objDB.Where(New TField("F", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
            ' The role filter on F limits the companies. Note that pUsuario_Id plays no part in
            ' this query.
            objDB.Where(New TField("F", "Rol_Id"), OperadoresFiltros.igual, New TValue(pRol_Id))
            'Amarrar la sucursal a seleccionar con la empresa y el rol asociado al usuario
            objDB.Where(New TField("G", "Emp_Id"), OperadoresFiltros.igual, New TField("F", "Emp_Id"))
            ' G requires the branch itself, not just its company, to be granted to the same role.
            objDB.Where(New TField("G", "Suc_Id"), OperadoresFiltros.igual, New TField("E", "Suc_Id"))
            objDB.Where(New TField("G", "Rol_Id"), OperadoresFiltros.igual, New TValue(pRol_Id))

            ' Rows are sorted by name from company down to branch.
            objDB.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
            objDB.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
            objDB.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
            objDB.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
            objDB.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

            ' Clear runs before the new table is added, so the previous contents of _Data are
            ' replaced. ObtenerLocalizacionesAsociadas runs only after the Localizaciones table is
            ' in place.
            If objDB.Open() Then
                ' _Eof is True when the query returned no rows.
                Me._Eof = objDB.RowCount <= 0
                Me.Clear() : objDB.Data.TableName = "Localizaciones"
                Me._Data.Tables.Add(objDB.Data)
                ObtenerLocalizacionesAsociadas(pUsuario_Id)
                _MsgError = ""
                ' _Cols is reset, so no record is current after loading.
                _Cols.Initialize() : Return True
            Else
                Save_Msg(objDB.MSG_Error, "Obtener_Localizacion") : _MsgError = objDB.MSG_Error : Return False
            End If

        Catch ex As Exception
            Save_Msg(ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Eliminar datos del usuario en la tabla Seg_Usuario
    ''' </summary>
    ''' <param name="pUsuario_Id"></param>
    ''' <returns>True/False</returns>
    ''' <remarks>Julio 16 de 2013</remarks>
    Public Function Eliminar_Usuario_Huellas(ByVal pUsuario_Id As Integer) As Boolean

        ' Both fingerprint fields are set to an empty string rather than NULL, and the two date
        ' columns are stamped in the same update.
        Try
            Dim objst As New TUpdate(Me._Transaccion.Conexion)

            objst.Table = "Seg_Usuario"
            objst.SetValue("Usuario_Huella1", New TValue(""))
            objst.SetValue("Usuario_Huella2", New TValue(""))
            ' GetDate() is evaluated on the database server, unlike the Now values used in the
            ' password methods.
            objst.SetValue("Usuario_Fec_Actualizacion", New TField("", "GetDate()"))
            objst.SetValue("Usuario_Fec_Elimina_Huella", New TField("", "GetDate()"))
            objst.Where(New TField("Usuario_Id"), OperadoresFiltros.igual, New TValue(pUsuario_Id))

            If objst.Execute Then
                Return True
            Else
                ' The error is prefixed with the method name and thrown to the Catch block, which
                ' logs it and returns False.
                Throw New Exception("Eliminar_Usuario_Huellas: " & objst.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Obtener_LocalizacionFAS(ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim objDB As New TQuery(Me._Transaccion.Conexion)

            objDB.Selected(New TField("A", "Emp_Id"))
            objDB.Selected(New TField("A", "Emp_Nombre"))
            objDB.Selected(New TField("A", "Cadena_Nombre"))
            objDB.Selected(New TField("A", "Cadena_Id"))
            ' The From clause is written inside the selected field's text, so the query reads from
            ' the function FN_Seg_EmpCad_x_Usuario with the user id embedded. pUsuario_Id is an
            ' Integer, so a value of 15 yields FN_Seg_EmpCad_x_Usuario(15).
            objDB.Selected(New TField("A", "Marcada " & String.Format("From FN_Seg_EmpCad_x_Usuario({0}) A", pUsuario_Id)))

            ' Loading works as in Obtener_Localizacion, but without the associated-location step.
            If objDB.Open() Then
                Me._Eof = objDB.RowCount <= 0
                Me.Clear() : objDB.Data.TableName = "Localizaciones"
                Me._Data.Tables.Add(objDB.Data)
                _MsgError = ""
                _Cols.Initialize() : Return True
            Else
                Save_Msg(objDB.MSG_Error, "Obtener_LocalizacionFAS") : _MsgError = objDB.MSG_Error : Return False
            End If

        Catch ex As Exception
            Save_Msg(ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
#End Region
